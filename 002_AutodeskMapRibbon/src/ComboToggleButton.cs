/*
 * Toggle button used inside a WorkflowComboBox template. Once its template is applied it stores
 * the templated parent as WorkflowComboControl, which is null when the parent is some other
 * control. It marks right-button-up events handled so they do not bubble further. Its left-button
 * and click overrides only call ToggleButton.
 */
using System.Windows.Controls.Primitives;
using System.Windows;
using System.Windows.Input;

namespace Autodesk.Map.Ribbon
{
    internal class ComboToggleButton : ToggleButton
    {
        private WorkflowComboBox mWFComboControl;
        public WorkflowComboBox WorkflowComboControl
        {
            get
            {
                return mWFComboControl;
            }
            set
            {
                if (object.ReferenceEquals(mWFComboControl, value))
                {
                    return;
                }
                mWFComboControl = value;
            }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            WorkflowComboControl = TemplatedParent as WorkflowComboBox;
        }

        protected override void OnMouseRightButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonUp(e);
            // Handled stops the right-button release from reaching the ribbon elements above this
            // button.
            e.Handled = true;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
        }

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
        }

        protected override void OnClick()
        {
            base.OnClick();
        }
    }
}
