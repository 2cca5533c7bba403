/*
 * A ribbon toggle whose IsChecked is two-way bound to the task pane's VisibilityProperty, so
 * checking the button and changing that property elsewhere stay in step.
 */
using System.IO;
using System.Windows;
using System.Windows.Data;
using Autodesk.Windows;

namespace Autodesk.Map.Ribbon
{
    public class AcMapTaskPaneToggleButton : RibbonToggleButton
    {
        public AcMapTaskPaneToggleButton()
        {
            Binding visibilityBinding = new Binding();
            visibilityBinding.Source = this;            
            visibilityBinding.Path = new PropertyPath("IsChecked");
            visibilityBinding.Mode = BindingMode.TwoWay;

            // Set before the binding is attached, so the pane's property takes the checked value
            // first.
            this.IsChecked = true;
            BindingOperations.SetBinding(BindingLayer.TaskPane.Instance,BindingLayer.TaskPane.VisibilityProperty, visibilityBinding);
        }
    }
}
