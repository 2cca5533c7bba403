using System;
using System.Windows.Controls;
using System.Windows;

namespace Autodesk.Map.Ribbon
{
    /// <summary>
    /// Container that aligns the image to the nearest pixel
    /// This is because we accept bitmap images that don't have 
    /// DPI details embedded within them.
    /// </summary>
    internal class ImageAligner : ContentControl
    {
        public ImageAligner()
        {
            Focusable = false;
            // LayoutUpdated fires after any layout pass, not only this control's, so the shift is
            // worked out often.
            LayoutUpdated += ImageAligner_LayoutUpdated;
        }

        void ImageAligner_LayoutUpdated(object sender, EventArgs e)
        {
            if (HasContent && Content is System.Windows.Controls.Image)
            {
                // The offset moves the image to whole units from the root. For example, at X 10.4,
                // dx is -0.4 and the image is arranged at 10.0.
                Point location = this.TranslatePoint(new Point(), null);
                double dx = Math.Round(location.X) - location.X;
                double dy = Math.Round(location.Y, MidpointRounding.AwayFromZero) - location.Y;
                Point shift = new Point(dx, dy);

                Image image = (Image)Content;
                // The image keeps its DesiredSize. Only its position inside this container moves.
                image.Arrange(new Rect(shift, image.DesiredSize));
            }
        }
    }
}
