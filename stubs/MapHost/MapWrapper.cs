// Stand-in for the host program's API: the map's task pane, editing options, workflow storage,
// resource service and usage waypoints, holding their state in memory.
using System;
using System.Collections;

namespace AcMapRibbonWrapper
{
    public class TaskPaneManager
    {
        private static readonly TaskPaneManager instance = new TaskPaneManager();
        public static TaskPaneManager Instance() => instance;

        public bool IsVisible { get; private set; } = true;
        public event Action<bool> OnVisibilityChange;
        public event Action OnDisplayManagerSelectionChanged;

        public void Show() => SetVisible(true);
        public void Hide() => SetVisible(false);

        /// <summary>The pane is shown or hidden by the user.</summary>
        public void SetVisible(bool visible)
        {
            if (IsVisible == visible) return;
            IsVisible = visible;
            OnVisibilityChange?.Invoke(visible);
        }

        public bool MapExplorerSelectionDatabaseInstanceIsAutoCommit { get; set; }

        public bool DMSelectedLayerCanGenerateContour { get; private set; }
        public bool DisplayManagerSelectionIsWMSLayer { get; private set; }
        public bool DisplayManagerSelectionIsPointLayer { get; private set; }
        public bool DisplayManagerSelectionIsMultipointLayer { get; private set; }
        public bool DisplayManagerSelectionIsLineLayer { get; private set; }
        public bool DisplayManagerSelectionIsMultilineLayer { get; private set; }
        public bool DisplayManagerSelectionIsPolygonLayer { get; private set; }
        public bool DisplayManagerSelectionIsMultipolygonLayer { get; private set; }

        /// <summary>The Display Manager selection moves to a layer of the given kind ("Point", "Line", "Polygon", "WMS" or none).</summary>
        public void SelectLayer(string kind, bool multi, bool canGenerateContour)
        {
            DisplayManagerSelectionIsWMSLayer = kind == "WMS";
            DisplayManagerSelectionIsPointLayer = kind == "Point" && !multi;
            DisplayManagerSelectionIsMultipointLayer = kind == "Point" && multi;
            DisplayManagerSelectionIsLineLayer = kind == "Line" && !multi;
            DisplayManagerSelectionIsMultilineLayer = kind == "Line" && multi;
            DisplayManagerSelectionIsPolygonLayer = kind == "Polygon" && !multi;
            DisplayManagerSelectionIsMultipolygonLayer = kind == "Polygon" && multi;
            DMSelectedLayerCanGenerateContour = canGenerateContour;
            OnDisplayManagerSelectionChanged?.Invoke();
        }
    }

    /// <summary>The host's editing options; each change, from either side, raises its event.</summary>
    public class RuleEventOption
    {
        public delegate void IgnoreRuleOptionChangedHandler(bool ignore);
        public delegate void AutoCheckOutOptionChangedHandler(bool enabled);
        public delegate void AutoUpdateEditsOptionChangedHandler(bool isChecked);
        public delegate void AutoUpdateEditsOptionEnableChangedHandler(bool enabled);
        public delegate void ArcTessellationOptionChangedHandler(bool enabled);

        private static bool ignoreRules, autoCheckOut, autoUpdateEditsChecked, autoUpdateEditsEnabled = true, arcTessellation;

        public event IgnoreRuleOptionChangedHandler OnIgnoreRuleOptionChanged;
        public event AutoCheckOutOptionChangedHandler OnAutoCheckOutOptionChanged;
        public event AutoUpdateEditsOptionChangedHandler OnAutoUpdateEditsOptionChanged;
        public event AutoUpdateEditsOptionEnableChangedHandler OnAutoUpdateEditsOptionEnableChanged;
        public event ArcTessellationOptionChangedHandler OnArcTessellationOptionChanged;

        public bool GetIgnoreRuleOptionChanged() => ignoreRules;
        public void SetIgnoreRuleOptionChanged(bool value) { if (ignoreRules != value) { ignoreRules = value; OnIgnoreRuleOptionChanged?.Invoke(value); } }
        public bool GetAutoCheckOutEnabled() => autoCheckOut;
        public void SetAutoCheckOutEnabled(bool value) { if (autoCheckOut != value) { autoCheckOut = value; OnAutoCheckOutOptionChanged?.Invoke(value); } }
        public bool GetArcTessellationEnabled() => arcTessellation;
        public void SetArcTessellationEnabled(bool value) { if (arcTessellation != value) { arcTessellation = value; OnArcTessellationOptionChanged?.Invoke(value); } }
        public bool GetAutoUpdateEditsChecked() => autoUpdateEditsChecked;
        public bool GetAutoUpdateEditsEnabled() => autoUpdateEditsEnabled;

        /// <summary>The host's auto-update edit set command toggles the checked state.</summary>
        public void ToggleAutoUpdateEdits() { autoUpdateEditsChecked = !autoUpdateEditsChecked; OnAutoUpdateEditsOptionChanged?.Invoke(autoUpdateEditsChecked); }
        public void SetAutoUpdateEditsEnabled(bool value) { autoUpdateEditsEnabled = value; OnAutoUpdateEditsOptionEnableChanged?.Invoke(value); }
    }

    public static class Utilities
    {
        /// <summary>The LAYERSELECTABLE state of the current layer.</summary>
        public static bool LayerSelectable { get; set; } = true;
        public static bool IsCurrentLayerSelectable() => LayerSelectable;
    }

    public enum WorkflowChangedType { None, Create, Modify, SwitchSaveAs, SwitchOpen }

    public class WorkflowChangedEventArgs : EventArgs
    {
        public WorkflowChangedEventArgs(string newValue, WorkflowChangedType changedType) { NewValue = newValue; ChangedType = changedType; }
        public string NewValue { get; }
        public WorkflowChangedType ChangedType { get; }
    }

    public delegate void OnCurrentWorkflowChanged(object sender, WorkflowChangedEventArgs args);

    /// <summary>The current workflow file and the recently used list.</summary>
    public static class WorkflowCmdStorage
    {
        public const int MaxOfMRU = 8;
        public static event OnCurrentWorkflowChanged CurrentWorkflowChanged;
        public static bool SuppressedCurrentWorkflowChanged { get; set; }
        public static string CurrentWorkflow { get; private set; }
        public static ArrayList MRUList { get; set; } = new ArrayList();

        public static void UpdateCurrent(string fileName, WorkflowChangedType changedType)
        {
            CurrentWorkflow = fileName;
            if (!SuppressedCurrentWorkflowChanged)
                CurrentWorkflowChanged?.Invoke(null, new WorkflowChangedEventArgs(fileName, changedType));
        }
    }
}

namespace MC3DotNetWrapper
{
    public class mgMLAttribute
    {
        public mgMLAttribute(string name, bool value) { Name = name; Value = value; }
        public string Name { get; }
        public bool Value { get; }
    }

    public class mgMLState
    {
        public mgMLState(string name) { Name = name; }
        public string Name { get; }
        public System.Collections.Generic.List<mgMLAttribute> Attributes { get; } = new System.Collections.Generic.List<mgMLAttribute>();
        public void AddAttribute(mgMLAttribute attribute) => Attributes.Add(attribute);
    }

    public class mgMLWaypoint
    {
        public mgMLWaypoint(string name) { Name = name; }
        public string Name { get; private set; }
        public System.Collections.Generic.List<mgMLState> States { get; } = new System.Collections.Generic.List<mgMLState>();
        public void SetName(string name) => Name = name;
        public void AddState(mgMLState state) => States.Add(state);
    }
}

namespace Autodesk.Gis.Map.Shared
{
    /// <summary>Records usage waypoints; recording is off unless the user joined the program.</summary>
    public class WrapperWP
    {
        protected MC3DotNetWrapper.mgMLWaypoint mWaypoint;
        protected bool mbMC3Enabled;
        protected void WpReached() { }
    }
}

namespace OSGeo.MapGuide
{
    public class MgResourceIdentifier
    {
        /// <summary>A resource id such as Library://Folder/Name.LayerDefinition.</summary>
        public MgResourceIdentifier(string id)
        {
            this.id = id;
            var last = id.Substring(id.LastIndexOf('/') + 1);
            var dot = last.LastIndexOf('.');
            Name = dot < 0 ? last : last.Substring(0, dot);
            ResourceType = dot < 0 ? string.Empty : last.Substring(dot + 1);
        }
        public string Name { get; }
        public string ResourceType { get; }
        private readonly string id;
        /// <summary>The whole resource id.</summary>
        public override string ToString() => id;
    }

    public class MgByteReader : IDisposable
    {
        private readonly string content;
        public MgByteReader(string content) { this.content = content; }
        public override string ToString() => content;
        public void Dispose() { }
    }
}

namespace Autodesk.Gis.Map.Platform
{
    using OSGeo.MapGuide;

    public enum AcMapServiceName { ResourceService }

    public class AcMapResourceEventArgs : EventArgs
    {
        public AcMapResourceEventArgs(MgResourceIdentifier id) { ResourceIdentifier = id; }
        public MgResourceIdentifier ResourceIdentifier { get; }
    }

    public delegate void ResourceModifiedHandler(object sender, AcMapResourceEventArgs args);
    public delegate void ResourceAddedHandler(object sender, AcMapResourceEventArgs args);

    /// <summary>The map's resources, held as XML text by resource id.</summary>
    public class AcMapResourceService
    {
        private readonly System.Collections.Generic.Dictionary<string, string> contents = new System.Collections.Generic.Dictionary<string, string>();
        public event ResourceModifiedHandler ResourceModified;
        public event ResourceAddedHandler ResourceAdded;

        public void SetResource(string id, string content)
        {
            bool added = !contents.ContainsKey(id);
            contents[id] = content;
            if (added) ResourceAdded?.Invoke(this, new AcMapResourceEventArgs(new MgResourceIdentifier(id)));
            else ResourceModified?.Invoke(this, new AcMapResourceEventArgs(new MgResourceIdentifier(id)));
        }

        public MgByteReader GetResourceContent(MgResourceIdentifier id) => Find(id);
        public MgByteReader GetLatestResourceContent(MgResourceIdentifier id, string version) => Find(id);

        public MgByteReader EnumerateResources(MgResourceIdentifier folder, int depth, string type)
        {
            // MapGuide limits the listing to the given folder and depth and reports more about
            // each resource. Here folder and depth are ignored, and every stored id ending in a
            // dot plus the type is listed, whatever its folder.
            var list = new System.Text.StringBuilder("<ResourceList>");
            foreach (var id in contents.Keys)
                if (id.EndsWith("." + type)) list.Append("<ResourceDocument><ResourceId>").Append(System.Security.SecurityElement.Escape(id)).Append("</ResourceId></ResourceDocument>");
            return new MgByteReader(list.Append("</ResourceList>").ToString());
        }

        private MgByteReader Find(MgResourceIdentifier id)
        {
            // Matching uses only name and type, so ids in different folders with the same name and
            // type collide, and whichever the enumeration reaches first is returned. A miss
            // returns null, whereas MapGuide looks up by the full id and throws a
            // resource-not-found exception.
            foreach (var pair in contents)
            {
                var key = new MgResourceIdentifier(pair.Key);
                if (key.Name == id.Name && key.ResourceType == id.ResourceType) return new MgByteReader(pair.Value);
            }
            return null;
        }
    }

    public static class AcMapServiceFactory
    {
        private static readonly AcMapResourceService resourceService = new AcMapResourceService();
        public static object GetService(AcMapServiceName name) => resourceService;
    }
}

namespace Autodesk.Gis.Map.Platform.Internal
{
    public class AcMapMapViewport
    {
        private static readonly System.Collections.Generic.HashSet<long> associated = new System.Collections.Generic.HashSet<long>();
        public bool IsAssociated { get; private set; }

        /// <summary>Associates a viewport with map layers.</summary>
        public static void Associate(Autodesk.AutoCAD.DatabaseServices.ObjectId id) => associated.Add(id.Handle);

        public static AcMapMapViewport GetInstance(Autodesk.AutoCAD.DatabaseServices.ObjectId id) => new AcMapMapViewport { IsAssociated = associated.Contains(id.Handle) };
    }
}
