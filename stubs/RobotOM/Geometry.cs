// Stand-in for the analysis host's geometry components (points, contours, segments, polylines, layers) and their factory.
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public partial class RobotGeoPoint3D
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }

        public void Set(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        internal double[] ToArray() => new[] { X, Y, Z };
    }

    /// <summary>The creatable point class.</summary>
    public partial class RobotGeoPoint3DClass : RobotGeoPoint3D { }

    public interface IRobotComponentFactory
    {
        object Create(IRobotComponentType type);
    }

    public partial class RobotComponentFactory : IRobotComponentFactory
    {
        private readonly RobotApplication _application;

        public RobotComponentFactory() { }

        internal RobotComponentFactory(RobotApplication application) { _application = application; }

        /// <summary>A new component; a geometry analyser works on the application's project (none without one).</summary>
        public object Create(IRobotComponentType type)
        {
            switch (type)
            {
                case IRobotComponentType.I_CT_RESULT_QUERY_PARAMS: return new RobotResultQueryParams();
                case IRobotComponentType.I_CT_STRUCTURE_GEOMETRY_ANALYSER: return _application == null ? null : new RobotStructureGeoAnalyser(_application.Project);
                case IRobotComponentType.I_CT_GEO_POINT_3D: return new RobotGeoPoint3DClass();
                case IRobotComponentType.I_CT_GEO_CONTOUR: return new RobotGeoContour();
                case IRobotComponentType.I_CT_GEO_POLYLINE: return new RobotGeoPolyline();
                case IRobotComponentType.I_CT_GEO_SEGMENT_LINE: return new RobotGeoSegmentLine();
                case IRobotComponentType.I_CT_GEO_SEGMENT_ARC: return new RobotGeoSegmentArc();
                case IRobotComponentType.I_CT_GEO_LAYER: return new RobotGeoLayer();
                case IRobotComponentType.I_CT_POINTS_ARRAY: return new RobotPointsArray();
                default: return null;
            }
        }
    }

    public interface IRobotGeoObject
    {
        IRobotGeoObjectType Type { get; }
    }

    public interface IRobotGeoSegment
    {
        /// <summary>The start point of the segment.</summary>
        RobotGeoPoint3D P1 { get; }
    }

    public interface IRobotGeoSegmentArc : IRobotGeoSegment
    {
        /// <summary>A point on the arc between its start and the start of the next segment.</summary>
        RobotGeoPoint3D P2 { get; }
    }

    public abstract partial class RobotGeoSegment : IRobotGeoSegment
    {
        public RobotGeoPoint3D P1 { get; private set; } = new RobotGeoPoint3DClass();

        public abstract IRobotGeoSegmentType Type { get; }
    }

    public partial class RobotGeoSegmentLine : RobotGeoSegment
    {
        public override IRobotGeoSegmentType Type => IRobotGeoSegmentType.I_GST_LINE;
    }

    public partial class RobotGeoSegmentArc : RobotGeoSegment, IRobotGeoSegmentArc
    {
        public override IRobotGeoSegmentType Type => IRobotGeoSegmentType.I_GST_ARC;

        public RobotGeoPoint3D P2 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoSegmentDivision Div { get; private set; } = new RobotGeoSegmentDivision();
    }

    public partial class RobotGeoSegmentDivision
    {
        public bool IsAnalytical { get; set; }
    }

    /// <summary>A chain of segments, each from its P1 to the P1 of the next one.</summary>
    public abstract partial class RobotGeoSegmentChain : IRobotGeoObject
    {
        private List<RobotGeoSegment> _segments = new List<RobotGeoSegment>();

        public abstract IRobotGeoObjectType Type { get; }

        public IRobotCollection Segments => new RobotCollection(_segments);

        public void Add(RobotGeoSegment segment) => _segments.Add(segment);

        public void Clear() => _segments.Clear();

        public void Initialize() { }

        internal abstract bool Closed { get; }

        /// <summary>The paths of the edges: start, (arc middle,) end.</summary>
        internal IEnumerable<List<RobotGeoPoint3D>> EdgePaths()
        {
            int count = Closed ? _segments.Count : _segments.Count - 1;
            for (int i = 0; i < count; i++)
            {
                var path = new List<RobotGeoPoint3D> { _segments[i].P1 };
                if (_segments[i] is RobotGeoSegmentArc arc)
                    path.Add(arc.P2);
                path.Add(_segments[(i + 1) % _segments.Count].P1);
                yield return path;
            }
        }

        internal IEnumerable<double[]> Corners => _segments.Select(s => s.P1.ToArray());
    }

    /// <summary>A closed contour.</summary>
    public partial class RobotGeoContour : RobotGeoSegmentChain
    {
        public override IRobotGeoObjectType Type => IRobotGeoObjectType.I_GOT_CONTOUR;
        internal override bool Closed => true;
    }

    /// <summary>An open polyline.</summary>
    public partial class RobotGeoPolyline : RobotGeoSegmentChain
    {
        public override IRobotGeoObjectType Type => IRobotGeoObjectType.I_GOT_POLYLINE;
        internal override bool Closed => false;
    }

    public interface IRobotGeoCircle : IRobotGeoObject
    {
        RobotGeoPoint3D P1 { get; }
        RobotGeoPoint3D P2 { get; }
        RobotGeoPoint3D P3 { get; }
        RobotGeoPoint3D PC { get; }
    }

    /// <summary>A circle through three points (P1, P2, P3) with its centre PC.</summary>
    public partial class RobotGeoCircle : IRobotGeoCircle
    {
        public IRobotGeoObjectType Type => IRobotGeoObjectType.I_GOT_CIRCLE;
        public RobotGeoPoint3D P1 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D P2 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D P3 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D PC { get; private set; } = new RobotGeoPoint3DClass();
    }

    /// <summary>A plane given by three points, a direction point and a thickness.</summary>
    public partial class RobotGeoLayer
    {
        public RobotGeoPoint3D P1 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D P2 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D P3 { get; private set; } = new RobotGeoPoint3DClass();
        public RobotGeoPoint3D PDir { get; private set; } = new RobotGeoPoint3DClass();
        public bool IsThickDefined { get; set; }
        public double Thickness { get; set; }
    }

    /// <summary>A 1-based array of points.</summary>
    public partial class RobotPointsArray
    {
        private List<RobotGeoPoint3D> _points = new List<RobotGeoPoint3D>();

        public int Size => _points.Count;
        public int Count => _points.Count;

        public void SetSize(int size)
        {
            while (_points.Count < size)
                _points.Add(new RobotGeoPoint3DClass());
            if (_points.Count > size)
                _points.RemoveRange(size, _points.Count - size);
        }

        public void Set(int index, double x, double y, double z) => _points[index - 1].Set(x, y, z);

        public void Get(int index, out double x, out double y, out double z)
        {
            x = _points[index - 1].X;
            y = _points[index - 1].Y;
            z = _points[index - 1].Z;
        }

        internal IEnumerable<RobotGeoPoint3D> Points => _points;
    }
}
