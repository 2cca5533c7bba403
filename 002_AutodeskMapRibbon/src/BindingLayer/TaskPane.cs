/*
 * Exposes the task pane's visibility and facts about the Display Manager selection as WPF-bindable
 * properties on one shared instance. The static constructor builds that instance, registers the
 * IsVisible dependency property and hooks two TaskPaneManager events. Visibility syncs both ways:
 * setting IsVisible shows or hides the pane through the property callback, and visibility changes
 * reported by the manager are written back into IsVisible. The selection flags hold no state of
 * their own. They query the manager on every get, and a selection change raises PropertyChanged
 * for each of them so bindings re-read.
 */
using System;
using System.ComponentModel;
using AcMapRibbonWrapper;
using Autodesk.AutoCAD.ApplicationServices;
using System.Windows;

namespace Autodesk.Map.Ribbon.BindingLayer
{
    public class TaskPane : DependencyObject, INotifyPropertyChanged
    {
        public static DependencyProperty VisibilityProperty;
        public static TaskPane _panel;

        static TaskPane()
        {
            _panel = new TaskPane();
            TaskPaneManager tpManager =TaskPaneManager.Instance();
            tpManager.OnVisibilityChange += _panel.OnTaskPaneVisibilityChanged;

            // The default of true treats the pane as shown until something sets IsVisible. WPF
            // calls OnVisibilityChanged only when the value actually changes, so writing the value
            // IsVisible already holds does not call Show or Hide again.
            VisibilityProperty =  DependencyProperty.Register("IsVisible", typeof(bool), typeof(TaskPane), new PropertyMetadata((Object)true, OnVisibilityChanged));
            tpManager.OnDisplayManagerSelectionChanged += _panel.OnDisplayManagerSelectionChange;
        }
        public  static TaskPane Instance
        {
            get { return _panel; }
        }

        public bool IsVisible
        {
            get { return (bool)GetValue(VisibilityProperty); }
            set { SetValue(VisibilityProperty, value); }
        }

        public bool DMSelectedLayerCanGenerateContour
        {
            get
            {
                return TaskPaneManager.Instance().DMSelectedLayerCanGenerateContour;
            }
        }

        public bool DisplayManagerSelectionIsWMSLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsWMSLayer; }
        }
        public bool DisplayManagerSelectionIsPointLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsPointLayer; }
        }
        public bool DisplayManagerSelectionIsMultipointLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsMultipointLayer; }
        }
        public bool DisplayManagerSelectionIsLineLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsLineLayer; }
        }
        public bool DisplayManagerSelectionIsMultilineLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsMultilineLayer; }
        }
        public bool DisplayManagerSelectionIsPolygonLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsPolygonLayer; }
        }

        public bool DisplayManagerSelectionIsMultipolygonLayer
        {
            get { return TaskPaneManager.Instance().DisplayManagerSelectionIsMultipolygonLayer; }
        }

        /// <summary>
        /// Raises one notification for each of the eight selection-derived properties. Their
        /// getters query TaskPaneManager directly, so these notifications are what make bound
        /// controls pick up the new selection. Nothing is raised when there are no subscribers.
        /// </summary>
        public void OnDisplayManagerSelectionChange()
        {
            PropertyChangedEventHandler evt = PropertyChanged;
            if (evt != null)
            {
                evt(this, new PropertyChangedEventArgs("DMSelectedLayerCanGenerateContour"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsWMSLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsPointLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsMultipointLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsLineLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsMultilineLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsPolygonLayer"));
                evt(this, new PropertyChangedEventArgs("DisplayManagerSelectionIsMultipolygonLayer"));
            }
        }

        /// <summary>
        /// Static callback shared by every TaskPane object; it drives the global TaskPaneManager
        /// whichever instance d is.
        /// </summary>
        static private void OnVisibilityChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            bool newValue = (bool)e.NewValue;
            if (newValue)
            {
                TaskPaneManager.Instance().Show();
            }
            else
            {
                TaskPaneManager.Instance().Hide();
            }

        }

        /// <summary>
        /// Called by TaskPaneManager. Going through the IsVisible setter keeps bindings current,
        /// and when the value differs the callback then calls Show or Hide to match the state the
        /// manager just reported.
        /// </summary>
        private void OnTaskPaneVisibilityChanged(bool visibility)
        {
            IsVisible = visibility;
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
