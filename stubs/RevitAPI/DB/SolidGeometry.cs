// Stand-in for the CAD host's element geometry (Options, GeometryElement, GeometryInstance, Solid, Face, Edge, Mesh): flat-faced solids (prisms) built from outlines.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ViewDetailLevel
    {
        Undefined,
        Coarse,
        Medium,
        Fine
    }

    public class Options
    {
        public ViewDetailLevel DetailLevel { get; set; } = ViewDetailLevel.Medium;
        public bool ComputeReferences { get; set; }
    }

    public class GeometryElement : GeometryObject, IEnumerable<GeometryObject>
    {
        internal List<GeometryObject> Objects { get; } = new List<GeometryObject>();

        internal GeometryElement(params GeometryObject[] objects)
        {
            Objects.AddRange(objects);
        }

        public IEnumerator<GeometryObject> GetEnumerator() => Objects.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>The box around all the geometry (null when there is none).</summary>
        public BoundingBoxXYZ GetBoundingBox() => BoundingBoxXYZ.Of(Points(Transform.Identity));

        internal IEnumerable<XYZ> Points(Transform t)
        {
            foreach (GeometryObject o in Objects)
            {
                if (o is Curve c)
                    foreach (XYZ p in c.Tessellate()) yield return t.OfPoint(p);
                else if (o is Solid s)
                    foreach (Edge e in s.Edges) foreach (XYZ p in e.Tessellate()) yield return t.OfPoint(p);
                else if (o is Mesh m)
                    foreach (MeshTriangle tr in m.Triangles) for (int i = 0; i < 3; i++) yield return t.OfPoint(tr.get_Vertex(i));
                else if (o is GeometryInstance gi && gi.SymbolGeometry != null)
                    foreach (XYZ p in gi.SymbolGeometry.Points(t.Multiply(gi.Transform))) yield return p;
            }
        }
    }

    public class GeometryInstance : GeometryObject
    {
        internal GeometryInstance(GeometryElement symbolGeometry, Transform transform)
        {
            SymbolGeometry = symbolGeometry;
            Transform = transform;
        }

        public GeometryElement SymbolGeometry { get; }
        public Transform Transform { get; }
    }

    /// <summary>A solid bounded by flat faces, each a closed polygon whose edges run around it.</summary>
    public class Solid : GeometryObject
    {
        internal Solid(IEnumerable<List<XYZ>> faces)
        {
            PolygonFaces = faces.ToList();
            foreach (List<XYZ> f in PolygonFaces)
                Faces.Items.Add(new PolygonFace(f));
            var seen = new List<(XYZ, XYZ)>();
            foreach (List<XYZ> f in PolygonFaces)
                for (int i = 0; i < f.Count; i++)
                {
                    XYZ a = f[i], b = f[(i + 1) % f.Count];
                    if (seen.Any(e => (e.Item1.IsAlmostEqualTo(a) && e.Item2.IsAlmostEqualTo(b)) || (e.Item1.IsAlmostEqualTo(b) && e.Item2.IsAlmostEqualTo(a))))
                        continue;
                    seen.Add((a, b));
                    Edges.Items.Add(new Edge(Line.CreateBound(a, b)));
                }
        }

        internal List<List<XYZ>> PolygonFaces { get; }

        /// <summary>The prism over a flat outline, extruded along a vector.</summary>
        internal static Solid Extrusion(IList<XYZ> outline, XYZ extrusion)
        {
            var top = outline.Select(p => p + extrusion).ToList();
            var faces = new List<List<XYZ>> { outline.Reverse().ToList(), top };
            for (int i = 0; i < outline.Count; i++)
            {
                int j = (i + 1) % outline.Count;
                faces.Add(new List<XYZ> { outline[i], outline[j], top[j], top[i] });
            }
            return new Solid(faces);
        }

        public FaceArray Faces { get; } = new FaceArray();

        public EdgeArray Edges { get; } = new EdgeArray();
    }

    public class FaceArray : IEnumerable<Face>
    {
        internal List<Face> Items { get; } = new List<Face>();
        public int Size => Items.Count;
        public IEnumerator<Face> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public abstract class Face : GeometryObject
    {
        public abstract double Area { get; }
        public abstract EdgeArrayArray EdgeLoops { get; }
        public abstract XYZ ComputeNormal(UV point);
        public abstract Mesh Triangulate();
    }

    public abstract class PlanarFace : Face
    {
        public abstract XYZ FaceNormal { get; }
    }

    /// <summary>A flat face bounded by one polygon.</summary>
    internal sealed class PolygonFace : PlanarFace
    {
        private readonly List<XYZ> _points;
        private readonly XYZ _normal;

        internal PolygonFace(List<XYZ> points)
        {
            _points = points;
            XYZ n = XYZ.Zero;
            for (int i = 0; i < points.Count; i++)
                n = n + points[i].CrossProduct(points[(i + 1) % points.Count]);
            _area = n.GetLength() / 2;
            _normal = n.Normalize();
        }

        private readonly double _area;

        public override double Area => _area;

        public override XYZ FaceNormal => _normal;

        public override XYZ ComputeNormal(UV point) => _normal;

        public override EdgeArrayArray EdgeLoops
        {
            get
            {
                var loop = new EdgeArray();
                for (int i = 0; i < _points.Count; i++)
                    loop.Items.Add(new Edge(Line.CreateBound(_points[i], _points[(i + 1) % _points.Count])));
                var loops = new EdgeArrayArray();
                loops.Items.Add(loop);
                return loops;
            }
        }

        /// <summary>A fan of triangles from the first corner (the stand-in's outlines are convex).</summary>
        public override Mesh Triangulate()
        {
            var mesh = new Mesh();
            for (int i = 1; i + 1 < _points.Count; i++)
                mesh.Triangles.Add(new MeshTriangle(_points[0], _points[i], _points[i + 1]));
            return mesh;
        }
    }

    public class Edge : GeometryObject
    {
        private readonly Curve _curve;

        internal Edge(Curve curve)
        {
            _curve = curve;
        }

        public Curve AsCurve() => _curve;

        public IList<XYZ> Tessellate() => _curve.Tessellate();
    }

    public class EdgeArray : IEnumerable<Edge>
    {
        internal List<Edge> Items { get; } = new List<Edge>();
        public IEnumerator<Edge> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class EdgeArrayArray : IEnumerable<EdgeArray>
    {
        internal List<EdgeArray> Items { get; } = new List<EdgeArray>();
        public IEnumerator<EdgeArray> GetEnumerator() => Items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Mesh : GeometryObject
    {
        internal List<MeshTriangle> Triangles { get; } = new List<MeshTriangle>();

        public int NumTriangles => Triangles.Count;

        public MeshTriangle get_Triangle(int index) => Triangles[index];

        public Mesh get_Transformed(Transform transform)
        {
            var mesh = new Mesh();
            foreach (MeshTriangle t in Triangles)
                mesh.Triangles.Add(new MeshTriangle(transform.OfPoint(t.get_Vertex(0)), transform.OfPoint(t.get_Vertex(1)), transform.OfPoint(t.get_Vertex(2))));
            return mesh;
        }
    }

    public class MeshTriangle
    {
        private readonly XYZ[] _vertices;

        internal MeshTriangle(XYZ a, XYZ b, XYZ c)
        {
            _vertices = new[] { a, b, c };
        }

        public XYZ get_Vertex(int index) => _vertices[index];
    }
}
