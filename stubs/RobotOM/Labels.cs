// Stand-in for the analysis host's labels: the label server, labels and their typed data (materials, supports, ...).
using System;
using System.Collections.Generic;
using System.Linq;

namespace RobotOM
{
    public interface IRobotLabel
    {
        IRobotLabelType Type { get; }
        string Name { get; }
        object Data { get; }
    }

    public partial class RobotLabel : IRobotLabel
    {
        private RobotLabel() { }

        internal RobotLabel(IRobotLabelType type, string name, object data)
        {
            Type = type;
            Name = name;
            Data = data;
        }

        public IRobotLabelType Type { get; private set; }
        public string Name { get; internal set; }

        /// <summary>The data, whose class depends on the label type (RobotMaterialData, RobotNodeSupportData, ...).</summary>
        public object Data { get; private set; }
    }

    public interface IRobotLabelServer
    {
        IRobotLabel Get(IRobotLabelType type, string name);
    }

    /// <summary>
    /// The labels of the structure. A label is a value: Create and Get give a detached label, Store saves a copy of it.
    /// </summary>
    public partial class RobotLabelServer : IRobotLabelServer
    {
        private static readonly Dictionary<IRobotPredefinedLabel, Tuple<IRobotLabelType, string>> Predefined =
            new Dictionary<IRobotPredefinedLabel, Tuple<IRobotLabelType, string>>
            {
                { IRobotPredefinedLabel.I_PLN_CONCRETE, Tuple.Create(IRobotLabelType.I_LT_RC_FOR_REINF_BAR, "Concrete") },
                { IRobotPredefinedLabel.I_PRE_LT_RC_BEAM, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "RC Beam") },
                { IRobotPredefinedLabel.I_PRE_LT_RC_COLUMN, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "RC Column") },
                { IRobotPredefinedLabel.I_PRE_LT_TIMBER_BEAM, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Timber Beam") },
                { IRobotPredefinedLabel.I_PRE_LT_TIMBER_COLUMN, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Timber Column") },
                { IRobotPredefinedLabel.I_PRE_LT_TIMBER_OTHERS, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Timber Member") },
                { IRobotPredefinedLabel.I_PRL_PANEL_DEFLECTION_CONTROL_AS_RIGID_PLATE, Tuple.Create(IRobotLabelType.I_LT_PANEL_CALC_MODEL, "Rigid plate") },
                { IRobotPredefinedLabel.I_PRL_PANEL_DEFLECTION_CONTROL_BENDING, Tuple.Create(IRobotLabelType.I_LT_PANEL_CALC_MODEL, "Shell") },
                { IRobotPredefinedLabel.I_PRL_PANEL_REINFORCEMENT_ONLY_MESH_GEN, Tuple.Create(IRobotLabelType.I_LT_PANEL_REINFORCEMENT, "Mesh only") },
                { IRobotPredefinedLabel.I_PL_STEEL_BEAM, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Beam") },
                { IRobotPredefinedLabel.I_PL_STEEL_COLUMN, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Column") },
                { IRobotPredefinedLabel.I_PL_STEEL_BRACE, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Simple Bar") },
                { IRobotPredefinedLabel.I_PL_BESTLABEL, Tuple.Create(IRobotLabelType.I_LT_BAR_MEMBER_TYPE, "Member") },
                { IRobotPredefinedLabel.IRP_LA_PANEL_REINFGROUP, Tuple.Create(IRobotLabelType.I_LT_PANEL_REINFGROUP, "Panel reinforcement") },
                { IRobotPredefinedLabel.IRP_LA_PANEL_CALCULATIONINTERVAL, Tuple.Create(IRobotLabelType.I_LT_PANEL_CALCULATIONINTERVAL, "Panel interval") },
                { IRobotPredefinedLabel.IRP_O_PANEL_TYPE, Tuple.Create(IRobotLabelType.I_LT_PANEL_CALC_MODEL, "Shell") },
            };

        private List<RobotLabel> _labels = new List<RobotLabel>();

        /// <summary>The labels every new structure has: the predefined ones and a wall and a slab cladding.</summary>
        internal void Seed()
        {
            foreach (Tuple<IRobotLabelType, string> p in Predefined.Values)
                Store(Create(p.Item1, p.Item2));
            foreach (IRobotCladdingType type in new[] { IRobotCladdingType.I_CT_WALL, IRobotCladdingType.I_CT_SLAB })
            {
                IRobotLabel cladding = Create(IRobotLabelType.I_LT_CLADDING, type == IRobotCladdingType.I_CT_WALL ? "Wall cladding" : "Slab cladding");
                ((RobotCladdingData)cladding.Data).Type = type;
                Store(cladding);
            }
        }

        private RobotLabel Find(IRobotLabelType type, string name) => _labels.FirstOrDefault(l => l.Type == type && l.Name == name);

        /// <summary>A new label with default data; a section whose name is in the section database gets its data.</summary>
        public IRobotLabel Create(IRobotLabelType type, string name)
        {
            var label = new RobotLabel(type, name, NewData(type));
            // A bar section whose name is in the section database gets its data here at creation.
            // Host code usually calls LoadFromDBase on the section data after Create as well, and
            // doing so here changes nothing.
            if (type == IRobotLabelType.I_LT_BAR_SECTION)
                ((RobotBarSectionData)label.Data).LoadFromDBase(name);
            return label;
        }

        private static object NewData(IRobotLabelType type)
        {
            switch (type)
            {
                case IRobotLabelType.I_LT_MATERIAL: return new RobotMaterialData();
                case IRobotLabelType.I_LT_SUPPORT: return new RobotNodeSupportData();
                case IRobotLabelType.I_LT_BAR_SECTION: return new RobotBarSectionData();
                case IRobotLabelType.I_LT_BAR_CABLE: return new RobotBarCableData();
                case IRobotLabelType.I_LT_BAR_RELEASES: return new RobotBarReleaseData();
                case IRobotLabelType.I_LT_BAR_MEMBER_TYPE: return new RDimMembDefData();
                case IRobotLabelType.I_LT_PANEL_THICKNESS: return new RobotThicknessData();
                case IRobotLabelType.I_LT_CLADDING: return new RobotCladdingData();
                case IRobotLabelType.I_LT_BAR_OFFSET: return new RobotBarOffsetData();
                default: return new RobotLabelData();
            }
        }

        public void Store(IRobotLabel label) => StoreWithName(label, label.Name);

        public void StoreWithName(IRobotLabel label, string name)
        {
            RobotLabel copy = ProjectFile.Copy((RobotLabel)label);
            copy.Name = name;
            _labels.RemoveAll(l => l.Type == copy.Type && l.Name == name);
            _labels.Add(copy);
        }

        public bool IsAvailable(IRobotLabelType type, string name) => Find(type, name) != null;

        public bool Exist(IRobotLabelType type, string name) => IsAvailable(type, name);

        public IRobotLabel Get(IRobotLabelType type, string name) => ProjectFile.Copy(Find(type, name));

        internal IRobotLabel GetOrDefault(IRobotLabelType type, string name) => Get(type, name) ?? Create(type, name);

        public IRobotCollection GetMany(IRobotLabelType type) =>
            new RobotLabelCollection(_labels.Where(l => l.Type == type).Select(ProjectFile.Copy));

        public RobotNamesArray GetAvailableNames(IRobotLabelType type) =>
            new RobotNamesArray(_labels.Where(l => l.Type == type).Select(l => l.Name));

        public void Delete(IRobotLabelType type, string name) => _labels.RemoveAll(l => l.Type == type && l.Name == name);

        public string GetPredefinedName(IRobotPredefinedLabel label) => Predefined[label].Item2;
    }

    /// <summary>Data of labels whose content nobody reads (calculation model, reinforcement, ...).</summary>
    public partial class RobotLabelData { }

    public interface IRobotCladdingData
    {
        IRobotCladdingType Type { get; }
    }

    public partial class RobotCladdingData : IRobotCladdingData
    {
        public IRobotCladdingType Type { get; set; }
    }

    /// <summary>Fixed directions (1 fixed, 0 free), elastic stiffnesses K (translations) and H (rotations).</summary>
    public partial class RobotNodeSupportData
    {
        public int UX { get; private set; }
        public int UY { get; private set; }
        public int UZ { get; private set; }
        public int RX { get; private set; }
        public int RY { get; private set; }
        public int RZ { get; private set; }
        public double KX { get; set; }
        public double KY { get; set; }
        public double KZ { get; set; }
        public double HX { get; set; }
        public double HY { get; set; }
        public double HZ { get; set; }
        public bool ElasticLinear { get; set; }
        public bool ElasticSurface { get; set; }
        public bool GlobalCoordSystem { get; set; } = true;

        public void SetFixed(IRobotNodeSupportFixingDirection direction, int value)
        {
            switch (direction)
            {
                case IRobotNodeSupportFixingDirection.I_NSFD_UX: UX = value; break;
                case IRobotNodeSupportFixingDirection.I_NSFD_UY: UY = value; break;
                case IRobotNodeSupportFixingDirection.I_NSFD_UZ: UZ = value; break;
                case IRobotNodeSupportFixingDirection.I_NSFD_RX: RX = value; break;
                case IRobotNodeSupportFixingDirection.I_NSFD_RY: RY = value; break;
                case IRobotNodeSupportFixingDirection.I_NSFD_RZ: RZ = value; break;
            }
        }
    }

    /// <summary>Releases of a bar: per end six values (UX, UY, UZ, RX, RY, RZ).</summary>
    public partial class RobotBarReleaseData
    {
        public RobotBarEndReleaseData StartNode { get; private set; } = new RobotBarEndReleaseData();
        public RobotBarEndReleaseData EndNode { get; private set; } = new RobotBarEndReleaseData();
    }

    public partial class RobotBarEndReleaseData
    {
        public int UX { get; set; }
        public int UY { get; set; }
        public int UZ { get; set; }
        public int RX { get; set; }
        public int RY { get; set; }
        public int RZ { get; set; }
    }

    /// <summary>
    /// A panel thickness: a uniform thickness [m], the material of the panel, the stiffness of an elastic foundation
    /// under it [N/m3] (0 for none) and how it lifts off.
    /// </summary>
    public partial class RobotThicknessData
    {
        public double Thickness { get; set; }
        public string MaterialName { get; set; } = "";
        public IRobotThicknessType ThicknessType { get; set; }
        public IRobotThicknessUpliftType Uplift { get; set; }
        public double ElasticFoundation { get; set; }

        /// <summary>The thickness as homogeneous data (its constant thickness is Thickness).</summary>
        public RobotThicknessHomoData Data => new RobotThicknessHomoData(this);
    }

    public partial class RobotThicknessHomoData
    {
        private readonly RobotThicknessData _owner;

        internal RobotThicknessHomoData(RobotThicknessData owner) { _owner = owner; }

        public IRobotThicknessHomoType Type { get; set; }

        public double ThickConst
        {
            get => _owner.Thickness;
            set => _owner.Thickness = value;
        }
    }

    /// <summary>Offsets of a bar's ends (UX, UY, UZ) in global or local axes, or a cardinal point it is moved to.</summary>
    public partial class RobotBarOffsetData
    {
        public IRobotGeoCoordinateSystem CoordinateSystem { get; set; }
        public RobotBarEndOffsetData Start { get; private set; } = new RobotBarEndOffsetData();
        public RobotBarEndOffsetData End { get; private set; } = new RobotBarEndOffsetData();
        public IRobotBarOffsetAutoPosition Position { get; set; }
    }

    public partial class RobotBarEndOffsetData
    {
        public double UX { get; set; }
        public double UY { get; set; }
        public double UZ { get; set; }
    }

    public partial class RobotBarCableData
    {
        public double SectionAX { get; set; }
        public string MaterialName { get; set; } = "";
    }
}
