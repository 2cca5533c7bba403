/*
 * Mirrors whether the current layer is selectable as one bindable flag for the ribbon. A single
 * instance is created when the type is first used, and it listens for AutoCAD system variable
 * changes. When LAYERSELECTABLE changes, it re-reads the state through Utilities and raises
 * PropertyChanged for IsLayerSelectable. Writing the property stores nothing; it asks AutoCAD to
 * run the toggle command, and the resulting variable change comes back through the same listener.
 */
using System.ComponentModel;
using AcMapRibbonWrapper;

using Autodesk.AutoCAD.ApplicationServices;
using System.Windows;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Map.Ribbon.BindingLayer
{
    public class LayerSelectable : DependencyObject, INotifyPropertyChanged
    {
        static LayerSelectable m_singleton = new LayerSelectable();
        /// <summary>
        /// Cached result of the last CheckLayerSelectable call; it stays false until the first
        /// refresh runs.
        /// </summary>
        bool m_bIsLayerSelectable;

        private LayerSelectable()
        {
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SystemVariableChanged
                += new SystemVariableChangedEventHandler(Application_SystemVariableChanged);
        }

        void Application_SystemVariableChanged(object sender, SystemVariableChangedEventArgs e)
        {
            if (e.Name == "LAYERSELECTABLE")
                CheckLayerSelectable();
        }
        
        /// <summary>
        /// Singleton pattern
        /// </summary>
        public static LayerSelectable Instance
        {
            get
            {
                return m_singleton;
            }
        }



        public bool IsLayerSelectable
        {
            // The assigned value is ignored. Each assignment queues the toggle command on the
            // active document, so the flag flips only after the command changes LAYERSELECTABLE
            // and the handler refreshes it.
            set {
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("_DMCommand ID_CMD_DM_GIS_TOGGLESELECTABLE\n",true,false,false);
            }
            get
            {
                return m_bIsLayerSelectable;
            }
        }

        private void OnLayerSelectableChanged()
        {
            PropertyChangedEventHandler evt = PropertyChanged;
            if (evt != null)
            {
                evt(this, new PropertyChangedEventArgs("IsLayerSelectable"));
            }
        }

        /// <summary>
        /// Always returns true; callers learn the new state from IsLayerSelectable and the
        /// PropertyChanged event raised here.
        /// </summary>
        public bool CheckLayerSelectable()
        {
            m_bIsLayerSelectable = Utilities.IsCurrentLayerSelectable();
            OnLayerSelectableChanged();
            return true;
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
