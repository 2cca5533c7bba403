/*
 * A ribbon item type whose only member is an empty public constructor.
 */
using Autodesk.Gis.Map.Platform;
using Autodesk.Windows;
using Autodesk.AutoCAD.Windows;

namespace Autodesk.Map.Ribbon
{
    public class AcMapAssociationButton: RibbonItem
    {
        public AcMapAssociationButton()
        {

        }
    }
}
