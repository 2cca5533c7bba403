// Stand-in for the host program's API: the corridor state handed to a subassembly, its
// parameters, targets and the points, links and shapes it draws, and a straight alignment.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

namespace Autodesk.Civil
{
    public enum AlignmentSide { Right, Left }

    public enum SuperelevationCrossSegmentType
    {
        LeftOutLaneCrossSlope, RightOutLaneCrossSlope, LeftOutShoulderCrossSlope, RightOutShoulderCrossSlope
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>A straight alignment from (StartX, StartY) at StartStation, Length long, in the
    /// Direction (radians from the X axis); offsets are positive to the right.</summary>
    public class Alignment : DBObject
    {
        private readonly Dictionary<SuperelevationCrossSegmentType, SortedList<double, double>> crossSlopes =
            new Dictionary<SuperelevationCrossSegmentType, SortedList<double, double>>();

        public double StartX { get; set; }
        public double StartY { get; set; }
        public double Direction { get; set; }
        public double StartStation { get; set; }
        public double Length { get; set; }

        public void SetCrossSlope(SuperelevationCrossSegmentType type, double station, double slope)
        {
            if (!crossSlopes.ContainsKey(type)) crossSlopes[type] = new SortedList<double, double>();
            crossSlopes[type][station] = slope;
        }

        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            CheckStation(station);
            double along = station - StartStation;
            // This stub computes the position as if the whole alignment were one straight line,
            // unlike Civil 3D, whose alignments can also contain arcs and spirals that
            // PointLocation follows.
            easting = StartX + along * Math.Cos(Direction) + offset * Math.Sin(Direction);
            northing = StartY + along * Math.Sin(Direction) - offset * Math.Cos(Direction);
        }

        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            double dx = easting - StartX, dy = northing - StartY;
            // The station comes from projecting onto that single straight line, unlike Civil 3D,
            // where StationOffset measures along the alignment's full geometry, arcs and spirals
            // included.
            double found = StartStation + dx * Math.Cos(Direction) + dy * Math.Sin(Direction);
            CheckStation(found);
            station = found;
            offset = dx * Math.Sin(Direction) - dy * Math.Cos(Direction);
        }

        /// <summary>The superelevation cross slope of that segment, interpolated between the given stations.</summary>
        public double GetCrossSlopeAtStation(double station, SuperelevationCrossSegmentType type, bool interpolate)
        {
            if (!crossSlopes.TryGetValue(type, out var table)) throw new InvalidOperationException("No superelevation for " + type);
            return Interpolation.At(table, station, clamp: true);
        }

        private void CheckStation(double station)
        {
            if (station < StartStation - 1e-9 || station > StartStation + Length + 1e-9)
                throw new ArgumentOutOfRangeException(nameof(station), "The station is off the alignment.");
        }
    }

    public class CodeCollection
    {
        private readonly List<string> codes = new List<string>();
        public bool TryAdd(string code)
        {
            if (string.IsNullOrEmpty(code) || codes.Contains(code)) return false;
            codes.Add(code);
            return true;
        }
        public override string ToString() => string.Join(",", codes);
    }

    public class Point
    {
        public double Offset { get; internal set; }
        public double Elevation { get; internal set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    public class Link
    {
        public Point[] Points { get; internal set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    public class Shape
    {
        public Link[] Links { get; internal set; }
        public CodeCollection Codes { get; } = new CodeCollection();
    }

    public class PointCollection : List<Point>
    {
        public Point Add(double offset, double elevation, string code)
        {
            var point = new Point { Offset = offset, Elevation = elevation };
            point.Codes.TryAdd(code);
            Add(point);
            return point;
        }
    }

    public class LinkCollection : List<Link>
    {
        public Link Add(Point[] points, string code)
        {
            var link = new Link { Points = (Point[])points.Clone() };
            link.Codes.TryAdd(code);
            Add(link);
            return link;
        }
    }

    public class ShapeCollection : List<Shape>
    {
        /// <summary>Empty slots of the links array are left out.</summary>
        public Shape Add(Link[] links, string code)
        {
            var shape = new Shape { Links = links.Where(l => l != null).ToArray() };
            shape.Codes.TryAdd(code);
            Add(shape);
            return shape;
        }
    }

    internal static class Interpolation
    {
        public static double At(SortedList<double, double> table, double station, bool clamp)
        {
            var keys = table.Keys;
            if (table.Count == 0 || (!clamp && (station < keys[0] || station > keys[keys.Count - 1])))
                throw new ArgumentOutOfRangeException(nameof(station), "The station is outside the data.");
            if (station <= keys[0]) return table.Values[0];
            for (int i = 1; i < keys.Count; i++)
                if (station <= keys[i])
                    return table.Values[i - 1] + (station - keys[i - 1]) / (keys[i] - keys[i - 1]) * (table.Values[i] - table.Values[i - 1]);
            return table.Values[keys.Count - 1];
        }
    }
}

namespace Autodesk.Civil.Runtime
{
    public enum CorridorMode { Layout, Build }

    public enum CorridorError
    {
        NegativeParameter, PointOutsideOfGeometryTarget, LogicalNameNotFound,
        ValueShouldNotBeLessThanZero, ValueShouldNotBeLessThanOrEqualToZero
    }

    public enum TypeInfoDouble { Distance, Grade, SlopeDirection }

    public class PointInMem
    {
        public double Station { get; set; }
        public double Offset { get; set; }
        public double Elevation { get; set; }
    }

    public class ParamDouble : Param<double>
    {
        public TypeInfoDouble TypeInfo { get; set; }
    }

    public class ParamPoint : Param<PointInMem>
    {
        public void SetPoint(double station, double offset, double elevation) =>
            Value = new PointInMem { Station = station, Offset = offset, Elevation = elevation };
    }

    /// <summary>An offset target: the alignment whose offset from the baseline gives a width.</summary>
    public class WidthOffsetTarget
    {
        public ObjectId AlignmentId { get; set; }
    }

    /// <summary>An elevation target: a profile of elevations by station, interpolated between them.</summary>
    public class SlopeElevationTarget
    {
        public SortedList<double, double> Profile { get; } = new SortedList<double, double>();

        public double GetElevation(ObjectId alignmentId, double station, AlignmentSide side) =>
            Interpolation.At(Profile, station, clamp: false);
    }

    public class ParamStringCollection : ParamCollection<Param<string>, string> { }
    public class ParamOffsetTargetCollection : ParamCollection<Param<WidthOffsetTarget>, WidthOffsetTarget> { }
    public class ParamElevationTargetCollection : ParamCollection<Param<SlopeElevationTarget>, SlopeElevationTarget> { }
    public class ParamSurfaceCollection : ParamCollection<Param<ObjectId>, ObjectId> { }

    public class ParamPointCollection : ParamCollection<ParamPoint, PointInMem>
    {
        public ParamPoint Add(string name) => Add(name, new PointInMem());
    }

    public class CorridorRecord
    {
        public CorridorError Error { get; set; }
        public bool IsWarning { get; set; }
        public string Name { get; set; }
        public string Source { get; set; }
    }

    public class CorridorState
    {
        /// <summary>The state the host made current before calling a subassembly.</summary>
        public static CorridorState Current { get; set; }

        public CorridorMode Mode { get; set; }
        /// <summary>The host program's release year.</summary>
        public int Release { get; set; }
        public ObjectId CurrentAlignmentId { get; set; }
        public double CurrentStation { get; set; }
        public double CurrentOffset { get; set; }
        public double CurrentElevation { get; set; }

        public ParamLongCollection ParamsLong { get; } = new ParamLongCollection();
        public ParamDoubleCollection ParamsDouble { get; } = new ParamDoubleCollection();
        public ParamStringCollection ParamsString { get; } = new ParamStringCollection();
        public ParamOffsetTargetCollection ParamsOffsetTarget { get; } = new ParamOffsetTargetCollection();
        public ParamElevationTargetCollection ParamsElevationTarget { get; } = new ParamElevationTargetCollection();
        public ParamSurfaceCollection ParamsSurface { get; } = new ParamSurfaceCollection();
        public ParamPointCollection ParamsPoint { get; } = new ParamPointCollection();

        public PointCollection Points { get; } = new PointCollection();
        public LinkCollection Links { get; } = new LinkCollection();
        public ShapeCollection Shapes { get; } = new ShapeCollection();
        public List<CorridorRecord> Records { get; } = new List<CorridorRecord>();

        public bool AxisOfRotationSet { get; private set; }
        public double AxisOfRotationSlope { get; private set; }
        public SuperelevationCrossSegmentType AxisOfRotationSegment { get; private set; }
        /// <summary>Set when a subassembly tags that it does not support the superelevation axis of rotation.</summary>
        public bool AxisOfRotationUnsupported { get; set; }

        public void SetAxisOfRotationInformation(bool isPivot, double slope, SuperelevationCrossSegmentType segment, bool isReversed)
        {
            AxisOfRotationSet = true;
            AxisOfRotationSlope = slope;
            AxisOfRotationSegment = segment;
        }

        public void RecordError(CorridorError error, bool isWarning, string name, string source) =>
            Records.Add(new CorridorRecord { Error = error, IsWarning = isWarning, Name = name, Source = source });
    }
}
