/*
 * A grid that turns left-button mouse events on its child elements into ResizeControl commands. A
 * single click captures the mouse and starts a resize, moves update the size, and a button release
 * or lost capture ends it. The element under the mouse is the command target, so each command
 * routes up to the enclosing ResizeControl, and mouse capture keeps move events arriving after the
 * pointer leaves the element.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Autodesk.Map.Ribbon
{
    class ResizeControlGrid : Grid
    {
        public ResizeControlGrid()
            : base()
        {
        }
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // Double clicks and later clicks in a sequence do not start a resize.
            if (e.ClickCount == 1)
            {
                FrameworkElement source = e.Source as FrameworkElement;
                if (source != null)
                {
                    source.CaptureMouse();
                    // The element is both the parameter, used as the coordinate reference, and the
                    // target the command routes from.
                    ResizeControl.StartResize.Execute(source, source);
                    e.Handled = true;
                }
            }
        }
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            FrameworkElement source = e.Source as FrameworkElement;
            if (source != null && source.IsMouseCaptured)
            {
                // ReleaseMouseCapture then raises LostMouseCapture, so EndResize runs a second
                // time through the handler below and finds nothing left to clear.
                ResizeControl.EndResize.Execute(null, source);
                source.ReleaseMouseCapture();
                e.Handled = true;
            }
        }
        protected override void OnLostMouseCapture(MouseEventArgs e)
        {
            base.OnLostMouseCapture(e);
            FrameworkElement source = e.Source as FrameworkElement;
            // Capture lost before the release, as when the window is deactivated, ends the drag too.
            if (source != null)
            {
                ResizeControl.EndResize.Execute(null, source);
            }
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            FrameworkElement source = e.Source as FrameworkElement;
            if (source != null)
            {
                // Runs on every move, even with no drag active; OnUpdateSize then changes nothing
                // because no element was recorded.
                ResizeControl.UpdateSize.Execute(null, source);
                e.Handled = true;
            }
        }
    }
}
