/*
 * Button in the workflow combo template. It stores its templated WorkflowComboBox and, on a left
 * mouse press, sends a workflow-open command to the active AutoCAD document.
 */
using System.Windows.Controls;
using System.Windows;
using Autodesk.AutoCAD.ApplicationServices.Core;
using System.Windows.Input;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Button of the WorkFlow combo control that opens the workflow browser
    /// </summary>
    internal class WorkflowBrowserButton : Button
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

        /// <summary>
        /// The base handler is not called, so the Button does not enter its pressed state or start
        /// its Click handling. With no active document the press does nothing.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            if (null != Application.DocumentManager.MdiActiveDocument)
            {
                // The trailing newline ends the command. The flags ask AutoCAD to activate the
                // document, not to wrap up an inactive document, and to echo the command.
                Application.DocumentManager.MdiActiveDocument.SendStringToExecute("MapWorkflowOpen\n", true, false, true);
            }
        }
    }
}
