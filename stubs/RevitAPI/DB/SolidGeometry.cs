// Stand-in for the CAD host's element geometry (Options, GeometryElement, Solid, Face, Edge, Mesh): elements of the stand-in carry no solids, so these stay empty.
using System.Collections;
using System.Collections.Generic;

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

        public IEnumerator<GeometryObject> GetEnumerator() => Objects.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class GeometryInstance : GeometryObject
    {
        public GeometryElement SymbolGeometry { get; internal set; }
        public Transform Transform { get; internal set; }
    }

    public class Solid : GeometryObject
    {
        public FaceArray Faces { get; } = new FaceArray();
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

    public class Edge : GeometryObject
    {
        private readonly Curve _curve;

        internal Edge(Curve curve)
        {
            _curve = curve;
        }

        public Curve AsCurve() => _curve;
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
