// Stand-in for the host program's API: a reference surface, here a plane z = Z0 + GradeX*x + GradeY*y.
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Land.DatabaseServices
{
    public class Surface : DBObject
    {
        public double Z0 { get; set; }
        public double GradeX { get; set; }
        public double GradeY { get; set; }
        public double FindElevationAtXY(double x, double y) => Z0 + GradeX * x + GradeY * y;
    }
}
