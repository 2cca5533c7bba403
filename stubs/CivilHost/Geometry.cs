// Stand-in for the host program's API: an immutable 3D point.
namespace Autodesk.AutoCAD.Geometry
{
    public readonly struct Point3d
    {
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public override string ToString() => $"({X}, {Y}, {Z})";
    }
}
