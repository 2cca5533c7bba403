/*
 * A lazily created singleton exposing two flags for ribbon bindings, recomputed each time a
 * selection prompt ends in the active AutoCAD document. The constructor subscribes to the active
 * editor's PromptForSelectionEnding and to document switches, and each switch moves that
 * subscription from the outgoing editor to the incoming one. IsEnabled becomes true when exactly
 * one viewport is selected, and IsLayerAvailable when that viewport has an associated map
 * viewport; any other selection clears both. The setters raise PropertyChanged only when a value
 * really changes. An active document must exist when Instance is first read.
 */
using System;
using System.ComponentModel;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Gis.Map.Platform.Internal;

namespace Autodesk.Map.Ribbon 
{
    public class SelectViewportViewModel : INotifyPropertyChanged
    {
        
        #region Singleton
        private static SelectViewportViewModel _instance;

        public static SelectViewportViewModel Instance
        {
            get
            {
                // Created on the first read of Instance and reused afterwards.
                if (_instance == null)
                {
                    _instance = new SelectViewportViewModel();
                }
 
                return _instance;
            }
        }
        #endregion

        private bool _isEnabled;
        public bool IsEnabled
        {
            get{return _isEnabled;}
            set
            {
                if (_isEnabled != value)
                {
                    _isEnabled = value;
                    OnPropertyChanged("IsEnabled");
                }
            }
        }

        private bool _isLayerAvailable;
        public bool IsLayerAvailable
        {
            get { return _isLayerAvailable; }
            set
            {
                if (_isLayerAvailable != value)
                {
                    _isLayerAvailable = value;
                    OnPropertyChanged("IsLayerAvailable");
                }
            }
        }

        #region Construct
        private SelectViewportViewModel()
        {
            // Reads MdiActiveDocument, so this fails if no document is open when the singleton is
            // created.
            var ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            ed.PromptForSelectionEnding += new PromptForSelectionEndingEventHandler(editor_PromptForSelectionEnding);
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentActivated += new DocumentCollectionEventHandler(DocumentManager_DocumentActivated);
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.DocumentToBeDeactivated += new DocumentCollectionEventHandler(DocumentManager_DocumentToBeDeactivated);
            
            OnPropertyChanged("IsEnabled");
            OnPropertyChanged("IsLayerAvailable");
        }

        void editor_PromptForSelectionEnding(object sender, PromptForSelectionEndingEventArgs e)
        {
            // Both flags start false, so an empty selection or one with several objects clears
            // them.
            bool viewPort = false;
            bool layerAvailable = false;
            if (e.Selection.Count == 1)
            { 
                try
                {
                    var reObj = e.Selection[0];

                    // IsDerivedFrom also accepts classes derived from Viewport.
                    if ((reObj.ObjectId).ObjectClass.IsDerivedFrom(Autodesk.AutoCAD.Runtime.RXObject.GetClass(typeof(Autodesk.AutoCAD.DatabaseServices.Viewport))))
                    {
                        viewPort = true;
                        // A null result or a viewport with no association leaves layerAvailable
                        // false.
                        var vp = AcMapMapViewport.GetInstance(reObj.ObjectId);
                        if (null != vp && vp.IsAssociated)
                            layerAvailable = true;
                    }


                }
                catch (System.Exception)
                {
                }
            }
            // Example: if GetInstance throws after viewPort was set, the exception is swallowed
            // and IsEnabled becomes true while IsLayerAvailable becomes false.
            IsLayerAvailable = layerAvailable;
            IsEnabled = viewPort;


        }

        /// <summary>
        /// Runs before the switch, so the editor read here belongs to the document being left;
        /// removing a new delegate works because delegates compare equal by target and method.
        /// </summary>
        private void DocumentManager_DocumentToBeDeactivated(object sender, DocumentCollectionEventArgs e)
        {
            var ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            ed.PromptForSelectionEnding -= new PromptForSelectionEndingEventHandler(editor_PromptForSelectionEnding);
        }

        /// <summary>
        /// Pairs with the handler above so the selection event is watched on the editor of
        /// whichever document is active.
        /// </summary>
        void DocumentManager_DocumentActivated(object sender, DocumentCollectionEventArgs e)
        {
            var ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            ed.PromptForSelectionEnding += new PromptForSelectionEndingEventHandler(editor_PromptForSelectionEnding);
        }
        #endregion
        /// <summary>
        /// Does nothing while no handler is subscribed.
        /// </summary>
        private void OnPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }
}
