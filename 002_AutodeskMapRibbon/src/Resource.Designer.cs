namespace Autodesk.Map.Ribbon {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class Resource {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal Resource() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Autodesk.Map.Ribbon.Resource", typeof(Resource).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string Available_Workflows {
            get {
                return ResourceManager.GetString("Available_Workflows", resourceCulture);
            }
        }
        
        internal static string Centimeters {
            get {
                return ResourceManager.GetString("Centimeters", resourceCulture);
            }
        }
        
        internal static string Degrees {
            get {
                return ResourceManager.GetString("Degrees", resourceCulture);
            }
        }
        
        internal static string Feet {
            get {
                return ResourceManager.GetString("Feet", resourceCulture);
            }
        }
        
        internal static string Inches {
            get {
                return ResourceManager.GetString("Inches", resourceCulture);
            }
        }
        
        internal static string Kilometers {
            get {
                return ResourceManager.GetString("Kilometers", resourceCulture);
            }
        }
        
        internal static string Meters {
            get {
                return ResourceManager.GetString("Meters", resourceCulture);
            }
        }
        
        internal static string Miles {
            get {
                return ResourceManager.GetString("Miles", resourceCulture);
            }
        }
        
        internal static string Radians {
            get {
                return ResourceManager.GetString("Radians", resourceCulture);
            }
        }
        
        internal static string StaticWorkSpace1_Name {
            get {
                return ResourceManager.GetString("StaticWorkSpace1_Name", resourceCulture);
            }
        }
        
        internal static string StaticWorkSpace1_Text {
            get {
                return ResourceManager.GetString("StaticWorkSpace1_Text", resourceCulture);
            }
        }
        
        internal static string StaticWorkSpace2_Name {
            get {
                return ResourceManager.GetString("StaticWorkSpace2_Name", resourceCulture);
            }
        }
        
        internal static string StaticWorkSpace2_Text {
            get {
                return ResourceManager.GetString("StaticWorkSpace2_Text", resourceCulture);
            }
        }

        internal static string StaticWorkSpace3_Name {
            get {
                return ResourceManager.GetString("StaticWorkSpace3_Name", resourceCulture);
            }
        }
        
        internal static string StaticWorkSpace3_Text {
            get {
                return ResourceManager.GetString("StaticWorkSpace3_Text", resourceCulture);
            }
        }

        internal static string Unknown {
            get {
                return ResourceManager.GetString("Unknown", resourceCulture);
            }
        }
    }
}
