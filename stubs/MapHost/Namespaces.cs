// Stand-in for the host program's API: namespaces the project's using directives name, whose
// types the project's code does not use.
namespace Autodesk.AutoCAD.Windows { public static class NamespaceMarker { } }
namespace Autodesk.AutoCAD.GraphicsInterface { public static class NamespaceMarker { } }
namespace Autodesk.Gis.Map.ObjectData { public static class NamespaceMarker { } }
namespace Autodesk.Gis.UI.EnhancedStyleEditor { public static class NamespaceMarker { } }
namespace Autodesk.Gis.UI.EnhancedStyleEditor.TreeNode { public static class NamespaceMarker { } }
namespace Autodesk.Spatial.Studio.UI.ObjectModels { public static class NamespaceMarker { } }
namespace Autodesk.Spatial.Studio.UI.Style { public static class NamespaceMarker { } }
namespace Autodesk.Spatial.Studio.UI.StyleEditor { public static class NamespaceMarker { } }
