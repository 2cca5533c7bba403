// Stand-in for the host program's API: documents, editor, system variables and the runtime's
// extension-application entry point.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>What the host calls when it loads and unloads an extension assembly.</summary>
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    /// <summary>Names the class the host creates when it loads the assembly.</summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class ExtensionApplicationAttribute : Attribute
    {
        public ExtensionApplicationAttribute(Type type) { Type = type; }
        public Type Type { get; }
    }

    /// <summary>The runtime class of a drawing object.</summary>
    public class RXClass
    {
        internal RXClass(Type type) { Type = type; }
        internal Type Type { get; }
        public bool IsDerivedFrom(RXClass other) => other.Type.IsAssignableFrom(Type);
    }

    public static class RXObject
    {
        /// <summary>
        /// Each call makes a new RXClass, so two calls for the same type are not the same object,
        /// unlike AutoCAD's shared class descriptors. IsDerivedFrom still works because it compares
        /// the wrapped types.
        /// </summary>
        public static RXClass GetClass(Type type) => new RXClass(type);
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public struct ObjectId
    {
        public ObjectId(long handle, Type objectType) { Handle = handle; ObjectClass = new Autodesk.AutoCAD.Runtime.RXClass(objectType); }
        public long Handle { get; }
        public Autodesk.AutoCAD.Runtime.RXClass ObjectClass { get; }
    }

    public class Viewport { }
}

namespace Autodesk.AutoCAD.EditorInput
{
    using Autodesk.AutoCAD.DatabaseServices;

    public class SelectedObject
    {
        public SelectedObject(ObjectId id) { ObjectId = id; }
        public ObjectId ObjectId { get; }
    }

    public class SelectionSet : List<SelectedObject> { }

    public class PromptForSelectionEndingEventArgs : EventArgs
    {
        public PromptForSelectionEndingEventArgs(SelectionSet selection) { Selection = selection; }
        public SelectionSet Selection { get; }
    }

    public delegate void PromptForSelectionEndingEventHandler(object sender, PromptForSelectionEndingEventArgs e);

    public class Editor
    {
        internal Editor(Autodesk.AutoCAD.ApplicationServices.Document document) { Document = document; }
        public Autodesk.AutoCAD.ApplicationServices.Document Document { get; }
        public event PromptForSelectionEndingEventHandler PromptForSelectionEnding;

        /// <summary>Ends a selection prompt with the objects picked.</summary>
        public void EndSelection(SelectionSet selection) => PromptForSelectionEnding?.Invoke(this, new PromptForSelectionEndingEventArgs(selection));
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public class Document
    {
        public Document() { Editor = new Autodesk.AutoCAD.EditorInput.Editor(this); }
        public Autodesk.AutoCAD.EditorInput.Editor Editor { get; }
        public string CommandInProgress { get; set; } = string.Empty;
        /// <summary>The command strings queued to run in this document, in order.</summary>
        public List<string> QueuedCommands { get; } = new List<string>();

        /// <summary>
        /// AutoCAD runs the string on the command line once the document is idle. This stub only
        /// records it, and it ignores the activate, wrap-up and echo flags.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => QueuedCommands.Add(command);
    }

    public class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document document) { Document = document; }
        public Document Document { get; }
    }

    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public class DocumentCollection
    {
        private Document active;
        public Document MdiActiveDocument => active;
        public event DocumentCollectionEventHandler DocumentToBeDeactivated;
        public event DocumentCollectionEventHandler DocumentActivated;
        public event DocumentCollectionEventHandler DocumentBecameCurrent;

        /// <summary>Makes a document the active one, raising the events around the switch.</summary>
        public void Activate(Document document)
        {
            if (active != null) DocumentToBeDeactivated?.Invoke(this, new DocumentCollectionEventArgs(active));
            active = document;
            DocumentActivated?.Invoke(this, new DocumentCollectionEventArgs(document));
            DocumentBecameCurrent?.Invoke(this, new DocumentCollectionEventArgs(document));
        }
    }

    public class SystemVariableChangedEventArgs : EventArgs
    {
        public SystemVariableChangedEventArgs(string name) { Name = name; }
        public string Name { get; }
    }

    public delegate void SystemVariableChangedEventHandler(object sender, SystemVariableChangedEventArgs e);
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    public static class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
        public static event SystemVariableChangedEventHandler SystemVariableChanged;

        public static void OnSystemVariableChanged(string name) => SystemVariableChanged?.Invoke(null, new SystemVariableChangedEventArgs(name));
    }
}
