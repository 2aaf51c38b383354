// Stand-in for the analysis host's objects (panels, holes, polylines with their edges) and the object server.
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotObjObject
    {
        RobotObjPartMain Main { get; }
    }

    public partial class RobotObjObject : RobotLabelledElement, IRobotObjObject, IRobotDataObject
    {
        private string _nameTemplate = "";

        private RobotObjObject() { }

        internal RobotObjObject(int number)
        {
            Number = number;
            Main = new RobotObjPartMain();
        }

        public int Number { get; internal set; }

        /// <summary>The object this one is hosted by (a hole in a panel), 0 for none.</summary>
        public int Host { get; internal set; }

        public RobotObjPartMain Main { get; private set; }

        public int PartsCount => Main.Geometry != null ? 1 : 0;

        /// <summary>The part of an index; an object here has its main part only (index 1).</summary>
        public RobotObjPartMain GetPart(int index) => index == 1 ? Main : null;

        /// <summary>The mesh settings of the object.</summary>
        public RobotObjMesh Mesh { get; private set; } = new RobotObjMesh();

        public IRobotObjectStructuralType StructuralType { get; set; } = IRobotObjectStructuralType.I_OST_GENERAL_2D;

        /// <summary>The name made from the template: %n is the number, %s the thickness label, %t the element type.</summary>
        public string Name => _nameTemplate.Replace("%n", Number.ToString())
            .Replace("%s", GetLabelName(IRobotLabelType.I_LT_PANEL_THICKNESS)).Replace("%t", "Panel");

        public string NameTemplate
        {
            get => _nameTemplate;
            set => _nameTemplate = value ?? "";
        }

        internal void Attach(RobotStructure owner)
        {
            Owner = owner;
            owner.EnsureUniqueId(this);
            Main.Attribs.Object = this;
            Main.EdgeList.ForEach(e => e.Owner = owner);
        }

        /// <summary>Makes the edges from the geometry (one per segment), keeping their labels when their count stays.</summary>
        public void Initialize()
        {
            var geometry = Main.Geometry as RobotGeoSegmentChain;
            List<RobotObjEdge> old = Main.EdgeList;
            Main.EdgeList = geometry == null ? new List<RobotObjEdge>()
                : geometry.EdgePaths().Select(p => new RobotObjEdge(p) { Owner = Owner }).ToList();
            if (old.Count == Main.EdgeList.Count)
                for (int i = 0; i < old.Count; i++)
                    Main.EdgeList[i].CopyLabelsFrom(old[i]);
        }

        public void Update() { }

        public RobotSelection GetHostedObjects()
        {
            var selection = new RobotSelection(IRobotObjectType.I_OT_OBJECT);
            foreach (RobotObjObject o in Owner.Objects.Items.Where(o => o.Host == Number))
                selection.AddOne(o.Number);
            return selection;
        }

        /// <summary>The objects of the selection become hosted by this one, the others it hosted are released.</summary>
        public void SetHostedObjects(RobotSelection selection)
        {
            foreach (RobotObjObject o in Owner.Objects.Items)
            {
                if (selection.Contains(o.Number) && o.Number != Number)
                    o.Host = Number;
                else if (o.Host == Number)
                    o.Host = 0;
            }
        }

        /// <summary>
        /// The local axes as unit vectors: z the normal of the contour (reversed when DirZ is set), x the given
        /// direction (else global X, else global Y) projected on the plane, y = z × x.
        /// </summary>
        internal void GetLCS(RobotGeoPoint3D axisX, RobotGeoPoint3D axisY, RobotGeoPoint3D axisZ)
        {
            var corners = ((Main.Geometry as RobotGeoSegmentChain)?.Corners ?? Enumerable.Empty<double[]>()).ToList();
            var n = new double[3];
            for (int i = 0; i < corners.Count; i++)
            {
                double[] a = corners[i], b = corners[(i + 1) % corners.Count];
                n[0] += (a[1] - b[1]) * (a[2] + b[2]);
                n[1] += (a[2] - b[2]) * (a[0] + b[0]);
                n[2] += (a[0] - b[0]) * (a[1] + b[1]);
            }
            double[] z = Vec.Length(n) < 1e-12 ? new[] { 0.0, 0.0, 1.0 } : Vec.Unit(n);
            if (Main.Attribs.DirZ != 0)
                z = new[] { -z[0], -z[1], -z[2] };
            double[] x = null;
            foreach (double[] d in new[] { Main.Attribs.DirX?.ToArray(), new[] { 1.0, 0.0, 0.0 }, new[] { 0.0, 1.0, 0.0 } })
            {
                if (d == null)
                    continue;
                double dot = Vec.Dot(d, z);
                double[] p = { d[0] - dot * z[0], d[1] - dot * z[1], d[2] - dot * z[2] };
                if (Vec.Length(p) > 1e-9)
                {
                    x = Vec.Unit(p);
                    break;
                }
            }
            double[] y = Vec.Cross(z, x);
            axisX.Set(x[0], x[1], x[2]);
            axisY.Set(y[0], y[1], y[2]);
            axisZ.Set(z[0], z[1], z[2]);
        }
    }

    /// <summary>The main part of an object: its geometry, attributes and edges.</summary>
    public partial class RobotObjPartMain
    {
        public IRobotGeoObject Geometry { get; set; }

        public RobotObjAttributes Attribs { get; private set; } = new RobotObjAttributes();

        internal List<RobotObjEdge> EdgeList { get; set; } = new List<RobotObjEdge>();

        /// <summary>The edges (RobotObjEdge), 1-based.</summary>
        public RobotObjEdgeCollection Edges => new RobotObjEdgeCollection(EdgeList);
    }

    public partial class RobotObjEdgeCollection : RobotCollection
    {
        internal RobotObjEdgeCollection(IEnumerable<RobotObjEdge> edges) : base(edges) { }
    }

    /// <summary>The mesh of an object: its mesh settings.</summary>
    public partial class RobotObjMesh
    {
        public RobotMeshParams Params { get; private set; } = new RobotMeshParams();
    }

    /// <summary>Attributes of an object's part; its labels are the object's labels.</summary>
    public partial class RobotObjAttributes
    {
        [NonSerialized]
        internal RobotObjObject Object;

        /// <summary>1 for a panel that is meshed, 0 for a plain contour or line.</summary>
        public int Meshed { get; set; }

        /// <summary>1 when the local z axis is reversed.</summary>
        public int DirZ { get; set; }

        internal List<double> DirX { get; private set; }

        public void SetDirX(IRobotObjLocalXDirDefinitionType type, double x, double y, double z) =>
            DirX = type == IRobotObjLocalXDirDefinitionType.I_ODT_Vector ? new List<double> { x, y, z } : null;

        /// <summary>How the local x axis is given; the vector when one is given, else 0.</summary>
        public IRobotObjLocalXDirDefinitionType GetDirX(out double x, out double y, out double z)
        {
            x = DirX?[0] ?? 0;
            y = DirX?[1] ?? 0;
            z = DirX?[2] ?? 0;
            return DirX != null ? IRobotObjLocalXDirDefinitionType.I_ODT_Vector : IRobotObjLocalXDirDefinitionType.I_ODT_DEFAULT;
        }

        public void SetLabel(IRobotLabelType type, string name) => Object.SetLabel(type, name);

        public int HasLabel(IRobotLabelType type) => Object.HasLabel(type);

        public string GetLabelName(IRobotLabelType type) => Object.GetLabelName(type);

        public void GetLCS(RobotGeoPoint3D axisX, RobotGeoPoint3D axisY, RobotGeoPoint3D axisZ) => Object.GetLCS(axisX, axisY, axisZ);
    }

    public interface IRobotObjEdge
    {
        IRobotCollection Path { get; }
    }

    /// <summary>An edge of an object; Path holds its points (RobotGeoPoint3D), 1-based.</summary>
    public partial class RobotObjEdge : RobotLabelledElement, IRobotObjEdge
    {
        private List<RobotGeoPoint3D> _path = new List<RobotGeoPoint3D>();

        private RobotObjEdge() { }

        internal RobotObjEdge(IEnumerable<RobotGeoPoint3D> path) { _path = path.ToList(); }

        public IRobotCollection Path => new RobotCollection(_path);

        internal void CopyLabelsFrom(RobotObjEdge other)
        {
            foreach (IRobotLabelType type in Enum.GetValues(typeof(IRobotLabelType)))
                SetLabel(type, other.GetLabelName(type));
        }
    }

    public partial class RobotObjObjectServer
    {
        private List<RobotObjObject> _objects = new List<RobotObjObject>();
        [NonSerialized]
        private RobotStructure _owner;

        internal IEnumerable<RobotObjObject> Items => _objects;

        internal void Attach(RobotStructure owner)
        {
            _owner = owner;
            _objects.ForEach(o => o.Attach(owner));
        }

        internal RobotObjObject Find(int number) => _objects.FirstOrDefault(o => o.Number == number);

        public IRobotCollection GetAll() => new RobotLabelCollection(_objects);

        public IRobotObjObject Get(int number) => Find(number);

        /// <returns>The number of the object of a unique id, 0 when there is none.</returns>
        public int FindWithId(int uniqueId) => _objects.FirstOrDefault(o => o.UniqueId == uniqueId)?.Number ?? 0;

        /// <summary>The objects of a selection that exist.</summary>
        public IRobotCollection GetMany(RobotSelection selection) => new RobotLabelCollection(_objects.Where(o => selection.Contains(o.Number)));

        /// <summary>Sets a label on the objects of a selection.</summary>
        public void SetLabel(RobotSelection selection, IRobotLabelType type, string name) =>
            _objects.Where(o => selection.Contains(o.Number)).ToList().ForEach(o => o.SetLabel(type, name));

        public int FreeNumber => _owner.FreeElementNumber();

        /// <returns>1 when a bar or an object has this number, 0 when not.</returns>
        public int Exist(int number) => _owner.ElementNumberUsed(number) ? 1 : 0;

        /// <summary>Puts an object in, in place of the object of its number.</summary>
        internal void Put(RobotObjObject o)
        {
            Delete(o.Number);
            o.Attach(_owner);
            _objects.Add(o);
            _objects.Sort((a, b) => a.Number.CompareTo(b.Number));
        }

        /// <summary>A new object without geometry (replaces an object of the same number, keeping its unique id).</summary>
        public RobotObjObject Create(int number)
        {
            var o = new RobotObjObject(number) { UniqueId = Find(number)?.UniqueId ?? 0 };
            Put(o);
            return o;
        }

        /// <summary>A new object whose geometry is the closed contour of straight segments through the points.</summary>
        public void CreateContour(int number, RobotPointsArray points) => CreateChain(number, points, new RobotGeoContour());

        /// <summary>A new object whose geometry is the open polyline of straight segments through the points.</summary>
        public void CreatePolyline(int number, RobotPointsArray points) => CreateChain(number, points, new RobotGeoPolyline());

        private void CreateChain(int number, RobotPointsArray points, RobotGeoSegmentChain chain)
        {
            foreach (RobotGeoPoint3D p in points.Points)
            {
                var segment = new RobotGeoSegmentLine();
                segment.P1.Set(p.X, p.Y, p.Z);
                chain.Add(segment);
            }
            RobotObjObject o = Create(number);
            o.Main.Geometry = chain;
            o.Initialize();
        }

        public void Delete(int number) => _objects.RemoveAll(o => o.Number == number);

        public void DeleteMany(RobotSelection selection) => _objects.RemoveAll(o => selection.Contains(o.Number));

        /// <summary>Holes follow their hosts by themselves here.</summary>
        public bool AutoRecalcHoles { set { } }

        public void BeginMultiOperation() { }

        public void EndMultiOperation() { }
    }
}
