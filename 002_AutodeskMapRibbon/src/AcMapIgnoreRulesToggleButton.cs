/*
 * Ties this ribbon toggle's checked state two-way to IsIgnoreRules on the shared EditSetOptions
 * instance, so clicking the button sets the option and changes to the option update the button.
 */
using System.Windows.Data;

namespace Autodesk.Map.Ribbon
{
    public class AcMapIgnoreRulesToggleButton : Autodesk.Windows.RibbonToggleButton
    {
        public AcMapIgnoreRulesToggleButton()
        {
            Binding binding = new Binding();
            binding.Source = BindingLayer.EditSetOptions.Instance;
            binding.Path = new System.Windows.PropertyPath("IsIgnoreRules");
            binding.Mode = System.Windows.Data.BindingMode.TwoWay;
            this.IsCheckedBinding = binding;
        }
    }
}
