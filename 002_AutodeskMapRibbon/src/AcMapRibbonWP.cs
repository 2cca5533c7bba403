/*
 * Records a named waypoint carrying one arc segmentation state for the ribbon, through the
 * inherited wrapper. The constructor creates an unnamed waypoint, and SetArcSegmentationState
 * names it, adds one state with one attribute, then calls WpReached.
 */
namespace Autodesk.Map.Ribbon
{
    class AcMapRibbonWP : Autodesk.Gis.Map.Shared.WrapperWP
    {
        public AcMapRibbonWP() : base()
        {
            mWaypoint = new MC3DotNetWrapper.mgMLWaypoint("");       
        }

        /// <summary>
        ///  Set Arc Segmentation State.
        /// </summary>
        public void SetArcSegmentationState()
        {
            try
            {
                // When the inherited flag is false, the waypoint is left unchanged and WpReached
                // is not called.
                if (!mbMC3Enabled)
                {
                    return;
                }

                mWaypoint.SetName("Map.Ribbon");

                MC3DotNetWrapper.mgMLState state = new MC3DotNetWrapper.mgMLState("Map.Ribbon.ArcSegmentation");
                mWaypoint.AddState(state);

                MC3DotNetWrapper.mgMLAttribute attr = new MC3DotNetWrapper.mgMLAttribute("Map.Ribbon.ArcSegmentation.ArcChordDistance", true);
                state.AddAttribute(attr);

                //reached
                WpReached();
            }
            catch
            {
                // Any exception in the steps above is swallowed here, and the waypoint field is
                // left null.
                mWaypoint = null;
            }
        }
    }
}
