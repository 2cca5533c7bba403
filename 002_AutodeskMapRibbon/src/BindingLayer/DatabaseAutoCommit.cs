/*
 * Exposes the auto-commit flag of the database currently selected in Map Explorer as one shared
 * instance that WPF controls can bind to. Reads and writes go straight through to TaskPaneManager,
 * and nothing is cached here.
 */
using AcMapRibbonWrapper;
using System.Windows;
using System.ComponentModel;

namespace Autodesk.Map.Ribbon.BindingLayer
{
    public class DatabaseAutoCommit : DependencyObject, INotifyPropertyChanged
    {
        private static DatabaseAutoCommit m_pSingleton = new DatabaseAutoCommit();

        public static DatabaseAutoCommit Instance
        {
            get
            {
                return m_pSingleton;
            }
        }

        public bool IsAutoCommit
        {
            get { return TaskPaneManager.Instance().MapExplorerSelectionDatabaseInstanceIsAutoCommit; }
            set 
            { 
                TaskPaneManager.Instance().MapExplorerSelectionDatabaseInstanceIsAutoCommit = value; 
                // The event is raised after every set, even when the value has not changed, so
                // bound controls re-read the getter and show whatever TaskPaneManager now reports.
                OnAutoCommitChanged();
            }
        }

        private void OnAutoCommitChanged()
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs("IsAutoCommit"));
            }
        }

        #region notify property change event
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion notify property change event
    }
}
