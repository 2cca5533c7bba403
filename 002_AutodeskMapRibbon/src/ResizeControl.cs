/*
 * A content control that is resized by dragging, driven by three routed commands registered as
 * class bindings in the static constructor. StartResize takes a FrameworkElement parameter and
 * records the mouse position in screen coordinates along with the control's current actual size.
 * UpdateSize sets Width and Height to that size plus the mouse offset, clamped at zero. EndResize
 * forgets the element, which stops further updates. ResizeControlGrid executes these commands in
 * the order start, move, end from its mouse events. InteriorHeight adds up the sizes of two
 * optional template parts.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shapes;


namespace Autodesk.Map.Ribbon
{
    [TemplatePart(Name = "PART_RectStrip", Type = typeof(Rectangle))]
    [TemplatePart(Name = "PART_ResizeBorder", Type = typeof(Border))]
    class ResizeControl : ContentControl
    {
        /// <summary>
        /// Not null only between StartResize and EndResize, so it also marks whether a drag is in
        /// progress.
        /// </summary>
        private FrameworkElement mFrameworkElement;
        /// <summary>
        /// Kept in screen coordinates so deltas stay correct even if the element moves while the
        /// control resizes.
        /// </summary>
        private Point mResizeOrigin;
        /// <summary>
        /// The ActualWidth when the drag started; each update adds the mouse offset to this value,
        /// not to the current width.
        /// </summary>
        private double mOriginalWidth;
        private double mOriginalHeight;
        private Border mBorder;
        private Rectangle mRectStrip;
        /// <summary>
        /// Class bindings make every ResizeControl handle these commands when they are routed up to
        /// it from a descendant target.
        /// </summary>
        static ResizeControl()
        {
            StartResizeCommand = new RoutedCommand("StartResize", typeof(ResizeControl));
            CommandManager.RegisterClassCommandBinding(typeof(ResizeControl), new CommandBinding(StartResizeCommand, OnStartResize));
            UpdateSizeCommand = new RoutedCommand("UpdateSize", typeof(ResizeControl));
            CommandManager.RegisterClassCommandBinding(typeof(ResizeControl), new CommandBinding(UpdateSizeCommand, OnUpdateSize));
            EndResizeCommand = new RoutedCommand("EndResize", typeof(ResizeControl));
            CommandManager.RegisterClassCommandBinding(typeof(ResizeControl), new CommandBinding(EndResizeCommand, OnEndResize));
        }

        #region Commands

        private static RoutedCommand StartResizeCommand;
        private static RoutedCommand UpdateSizeCommand;
        private static RoutedCommand EndResizeCommand;

        public static RoutedCommand StartResize
        {
            get { return StartResizeCommand; }
        }

        public static RoutedCommand UpdateSize
        {
            get { return UpdateSizeCommand; }
        }

        public static RoutedCommand EndResize
        {
            get { return EndResizeCommand; }
        }

        #endregion

        #region Command Handlers

        /// <summary>
        /// The handler receives the ResizeControl whose class binding caught the command, and
        /// args.Parameter is the element the mouse went down on.
        /// </summary>
        private static void OnStartResize(object sender, ExecutedRoutedEventArgs args)
        {
            ResizeControl resizeControl = sender as ResizeControl;
            resizeControl.mFrameworkElement = args.Parameter as FrameworkElement;
            if (resizeControl.mFrameworkElement == null)
            {
                // The field has already been set to null at this point, so later UpdateSize calls
                // do nothing.
                throw new ArgumentException("Parameter must be a Framework Element");
            }
            // Lifts any height cap so the heights set during the drag are not limited.
            resizeControl.MaxHeight = Double.PositiveInfinity;
            resizeControl.mResizeOrigin = resizeControl.mFrameworkElement.PointToScreen(Mouse.GetPosition(resizeControl.mFrameworkElement));
            resizeControl.mOriginalWidth = resizeControl.ActualWidth;
            resizeControl.mOriginalHeight = resizeControl.ActualHeight;
            args.Handled = true;
        }

        private static void OnUpdateSize(object sender, ExecutedRoutedEventArgs args)
        {
            ResizeControl resizeControl = sender as ResizeControl;
            if (resizeControl.mFrameworkElement != null)
            {
                Point CurrentResizePoint = resizeControl.mFrameworkElement.PointToScreen(Mouse.GetPosition(resizeControl.mFrameworkElement));
                double xDelta = 0;
                double yDelta = 0;
                // Example: with width 200 at start, origin X 500 and the mouse now at 450, xDelta
                // is -50 and Width becomes 150; at X 250 the sum is -50 and is clamped to 0.
                xDelta = CurrentResizePoint.X - resizeControl.mResizeOrigin.X;
                yDelta = CurrentResizePoint.Y - resizeControl.mResizeOrigin.Y;

                resizeControl.Width = Math.Max(0, resizeControl.mOriginalWidth + xDelta);
                resizeControl.Height = Math.Max(0, resizeControl.mOriginalHeight + yDelta);
            }
            // Marked handled even when no drag is active, so the command stops here.
            args.Handled = true;
        }

        private static void OnEndResize(object sender, ExecutedRoutedEventArgs args)
        {
            ResizeControl resizeControl = sender as ResizeControl;
            if (resizeControl.mFrameworkElement != null)
            {
                // Clearing the element ends the drag; a second EndResize finds it null and changes
                // nothing.
                resizeControl.mFrameworkElement = null;
            }
            args.Handled = true;
        }
        #endregion
        /// <summary>
        /// Looks up the named template parts; a missing part stays null and InteriorHeight skips
        /// it.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            mBorder = this.Template.FindName("PART_ResizeBorder", this) as Border;
            mRectStrip = this.Template.FindName("PART_RectStrip", this) as Rectangle;
        }

        /// <summary>
        /// Example: border thickness 1 at top and 1 at bottom with a strip 6 high gives 8; before
        /// the template is applied the result is 0.
        /// </summary>
        internal double InteriorHeight
        {
            get
            {
                double retValue = 0;
                if (mBorder != null)
                {
                    retValue += mBorder.BorderThickness.Top;
                    retValue += mBorder.BorderThickness.Bottom;
                }
                if (mRectStrip != null)
                {
                    retValue += mRectStrip.ActualHeight;
                }
                return retValue;
            }
        }
    }
}
