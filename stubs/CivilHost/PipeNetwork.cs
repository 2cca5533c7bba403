// Stand-in for the host program's API: pipes and structures of a pipe network, whose lengths,
// slope, sizes, cover and flow are computed from their geometry.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.Land.DatabaseServices;
using Autodesk.Civil.Runtime;

namespace Autodesk.Civil.PipeNetwork.DatabaseServices
{
    public enum PartType { Structure, JunctionStructure }

    public enum FlowDirectionType { StartToEnd = 0, EndToStart = 1, Forward = StartToEnd, Reverse = EndToStart }

    public enum StructureControlSumpType { Elevation, Depth }

    public class Pipe : DBObject
    {
        private const int Samples = 10;

        /// <summary>Centreline points of the pipe's ends.</summary>
        public Point3d StartPoint { get; set; }
        public Point3d EndPoint { get; set; }
        public ObjectId StartStructureId { get; set; }
        public ObjectId EndStructureId { get; set; }
        public ObjectId RefSurfaceId { get; set; }
        public double OuterDiameterOrWidth { get; set; }
        public double WallThickness { get; set; }
        public FlowDirectionType FlowDirection { get; set; }

        public double InnerDiameterOrWidth => OuterDiameterOrWidth - 2.0 * WallThickness;
        public double Length2DCenterToCenter => Math.Sqrt(Sq(EndPoint.X - StartPoint.X) + Sq(EndPoint.Y - StartPoint.Y));
        public double Length3DCenterToCenter => Math.Sqrt(Sq(Length2DCenterToCenter) + Sq(EndPoint.Z - StartPoint.Z));
        /// <summary>Fall from start to end over the 2D length (positive when the pipe falls toward its end).</summary>
        public double Slope => (StartPoint.Z - EndPoint.Z) / Length2DCenterToCenter;
        public double MinimumCover => Covers().Select(c => c.cover).DefaultIfEmpty(0.0).Min();
        public double MaximumCover => Covers().Select(c => c.cover).DefaultIfEmpty(0.0).Max();

        public bool IsMinCoverViolated(double minimum, out Point3d[] path, out double[] distances, out double[] differences)
            => Violations(c => c < minimum, c => minimum - c, out path, out distances, out differences);

        public bool IsMaxCoverViolated(double maximum, out Point3d[] path, out double[] distances, out double[] differences)
            => Violations(c => c > maximum, c => c - maximum, out path, out distances, out differences);

        private bool Violations(Func<double, bool> violated, Func<double, double> difference,
            out Point3d[] path, out double[] distances, out double[] differences)
        {
            var found = Covers().Where(c => violated(c.cover)).ToList();
            path = found.Select(c => c.point).ToArray();
            distances = found.Select(c => c.distance).ToArray();
            differences = found.Select(c => difference(c.cover)).ToArray();
            return found.Count > 0;
        }

        /// <summary>Cover above the pipe's outside top, sampled along the pipe against the reference surface.</summary>
        private IEnumerable<(Point3d point, double distance, double cover)> Covers()
        {
            if (!(RefSurfaceId.GetObject(OpenMode.ForRead) is Surface surface)) yield break;
            for (int i = 0; i <= Samples; i++)
            {
                double t = (double)i / Samples;
                var p = new Point3d(StartPoint.X + t * (EndPoint.X - StartPoint.X), StartPoint.Y + t * (EndPoint.Y - StartPoint.Y),
                    StartPoint.Z + t * (EndPoint.Z - StartPoint.Z));
                yield return (p, t * Length3DCenterToCenter, surface.FindElevationAtXY(p.X, p.Y) - (p.Z + OuterDiameterOrWidth / 2.0));
            }
        }

        private static double Sq(double v) => v * v;
    }

    public class Structure : DBObject
    {
        public PartType PartType { get; set; }
        public ParamDoubleCollection ParamsDouble { get; } = new ParamDoubleCollection();
        public ParamLongCollection ParamsLong { get; } = new ParamLongCollection();
        public StructureControlSumpType ControlSumpBy { get; set; }
        public double SumpDepth { get; set; }
        public double SumpElevation { get; set; }

        private List<Pipe> Pipes => ObjectId.Database.Objects.Values.OfType<Pipe>()
            .Where(p => p.StartStructureId == ObjectId || p.EndStructureId == ObjectId).ToList();

        public int ConnectedPipesCount => Pipes.Count;
        public ObjectId ConnectedPipe(int index) => Pipes[index].ObjectId;

        public bool IsConnectedPipeFlowingIn(int index) => FlowsTo(Pipes[index], ObjectId);
        public bool IsConnectedPipeFlowingOut(int index) => !FlowsTo(Pipes[index], ObjectId);

        private static bool FlowsTo(Pipe pipe, ObjectId id) =>
            pipe.FlowDirection == FlowDirectionType.StartToEnd ? pipe.EndStructureId == id : pipe.StartStructureId == id;

        /// <summary>Sets the sump from the lowest invert of the connected pipes: its elevation from the
        /// depth, or its depth from the elevation, by ControlSumpBy. The structure must be open for write.</summary>
        public void ResizeByPipeDepths()
        {
            // AutoCAD reports a part that is not open for write with its own runtime exception
            // (eNotOpenForWrite). This stub throws InvalidOperationException instead. No shown
            // code ever clears write access, so any earlier ForWrite open lets this pass.
            if (!IsWriteEnabled) throw new InvalidOperationException("The structure is not open for write.");
            var inverts = Pipes.Select(p => (p.StartStructureId == ObjectId ? p.StartPoint.Z : p.EndPoint.Z) - p.InnerDiameterOrWidth / 2.0).ToList();
            if (inverts.Count == 0) return;
            if (ControlSumpBy == StructureControlSumpType.Depth) SumpElevation = inverts.Min() - SumpDepth;
            else SumpDepth = inverts.Min() - SumpElevation;
        }
    }
}
