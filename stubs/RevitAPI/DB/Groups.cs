// Stand-in for the CAD host's element groupings: groups and their types, beam systems, multi-segment grids, openings in hosts.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    internal static class IdList
    {
        public static XAttribute ToXml(string name, IEnumerable<ElementId> ids) => new XAttribute(name, string.Join(" ", ids.Select(i => i.Value)));

        public static List<ElementId> FromXml(XElement x, string name) =>
            ((string)x.Attribute(name) ?? "").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(v => new ElementId(long.Parse(v))).ToList();
    }

    public class GroupType : ElementType
    {
        internal GroupType() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_IOSModelGroups;
    }

    /// <summary>A named set of elements that move together; its members stay elements of the document.</summary>
    public class Group : Element
    {
        private List<ElementId> _members = new List<ElementId>();

        internal Group() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_IOSModelGroups;

        internal ElementId TypeId { get; set; } = ElementId.InvalidElementId;

        public override ElementId GetTypeId() => TypeId;

        public GroupType GroupType
        {
            get => Document.GetElement(TypeId) as GroupType;
            // Only the type id changes here and the members stay as they are, unlike the host,
            // where the group takes on the elements of the new type.
            set
            {
                CheckModifiable();
                TypeId = value?.Id ?? throw new Exceptions.ArgumentException("The group type is null.");
            }
        }

        public override string Name { get => GroupType?.Name ?? base.Name; set => base.Name = value; }

        /// <summary>The members still in the document.</summary>
        public IList<ElementId> GetMemberIds() => _members.Where(id => Document.GetElement(id) != null).ToList();

        /// <summary>Dissolves the group (the group goes, its members stay) and gives back the members.</summary>
        public ICollection<ElementId> UngroupMembers()
        {
            CheckModifiable();
            IList<ElementId> members = GetMemberIds();
            Document.Delete(Id);
            return members;
        }

        internal static Group Create(Document document, ICollection<ElementId> elementIds)
        {
            if (elementIds == null || elementIds.Count == 0)
                throw new Exceptions.ArgumentException("A group needs members.");
            foreach (ElementId id in elementIds)
                if (document.GetElement(id) == null)
                    throw new Exceptions.ArgumentException("The element " + id + " is not in the document.");
            var type = document.AddElement(new GroupType());
            type.SetNameRaw(NextFreeName<GroupType>(document, "Group "));
            return document.AddElement(new Group { TypeId = type.Id, _members = elementIds.ToList() });
        }

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(TypeId.Value) || _members.All(m => deletedIds.Contains(m.Value));

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("type", TypeId.Value), IdList.ToXml("members", _members));

        internal override void ReadXml(XElement x)
        {
            TypeId = IdAttr(x, "type");
            _members = IdList.FromXml(x, "members");
        }
    }

    /// <summary>A layout of parallel beams filling an area; the beams are family instances of the document.</summary>
    public class BeamSystem : Element
    {
        private List<ElementId> _beams = new List<ElementId>();

        internal BeamSystem() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_StructuralFramingSystem;

        public ICollection<ElementId> GetBeamIds() => _beams.Where(id => Document.GetElement(id) is FamilyInstance).ToList();

        internal override void WriteXml(XElement x) => x.Add(IdList.ToXml("beams", _beams));

        internal override void ReadXml(XElement x) => _beams = IdList.FromXml(x, "beams");
    }

    /// <summary>A grid made of several segments, each an ordinary grid of the document.</summary>
    public class MultiSegmentGrid : Element
    {
        private List<ElementId> _grids = new List<ElementId>();

        internal MultiSegmentGrid() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_Grids;

        public ISet<ElementId> GetGridIds() => new HashSet<ElementId>(_grids.Where(id => Document.GetElement(id) is Grid));

        internal override void WriteXml(XElement x) => x.Add(IdList.ToXml("grids", _grids));

        internal override void ReadXml(XElement x) => _grids = IdList.FromXml(x, "grids");
    }

    /// <summary>A hole cut in a wall or floor by an outline.</summary>
    public class Opening : Element
    {
        private CurveLoop _outline = new CurveLoop();

        internal Opening() { }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_ShaftOpening;

        internal ElementId HostId { get; set; } = ElementId.InvalidElementId;

        public CurveArray BoundaryCurves => _outline.ToCurveArray();

        internal override bool DependsOn(ISet<long> deletedIds) => deletedIds.Contains(HostId.Value);

        internal override void WriteXml(XElement x) => x.Add(new XAttribute("host", HostId.Value), _outline.ToXml("Loop"));

        internal override void ReadXml(XElement x)
        {
            HostId = IdAttr(x, "host");
            XElement loop = x.Element("Loop");
            _outline = loop == null ? new CurveLoop() : CurveLoop.FromXml(loop);
        }
    }
}
