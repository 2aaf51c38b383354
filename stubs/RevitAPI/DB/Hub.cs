// Stand-in for the CAD host's hubs (analytical nodes) and their connectors: a hub sits at every end of an analytical member and connects the members ending there.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.DB
{
    public class Hub : Element
    {
        /// <summary>How close a member end must be to a hub to connect to it (feet).</summary>
        internal const double ConnectTolerance = 1e-6;

        private XYZ _origin;

        internal Hub()
        {
            AddParameter(BuiltInParameter.HUB_ANALYTICAL_NODE, StorageType.Integer, 0, true);
        }

        internal override BuiltInCategory DefaultCategory => BuiltInCategory.OST_AnalyticalNodes;

        public bool HasOrigin() => _origin != null;

        public XYZ GetOrigin() => _origin;

        public ConnectorManager GetHubConnectorManager()
        {
            var connectors = new ConnectorSet();
            foreach (AnalyticalMember member in ConnectedMembers())
            {
                var memberEnd = new Connector(member, _origin, new ConnectorSet());
                var hubEnd = new Connector(this, _origin, new ConnectorSet(memberEnd));
                memberEnd.AllRefs.Add(hubEnd);
                connectors.Add(hubEnd);
            }
            return new ConnectorManager(this, connectors);
        }

        internal IEnumerable<AnalyticalMember> ConnectedMembers() =>
            Document.Elements.OfType<AnalyticalMember>().Where(m => m.EndPoints().Any(p => p.IsAlmostEqualTo(_origin, ConnectTolerance)));

        internal static Hub FindAt(Document document, XYZ point) =>
            document.Elements.OfType<Hub>().FirstOrDefault(h => h._origin != null && h._origin.IsAlmostEqualTo(point, ConnectTolerance));

        /// <summary>Creates the missing hubs at the ends of a member.</summary>
        internal static void EnsureAt(AnalyticalMember member)
        {
            Document document = member.Document;
            foreach (XYZ p in member.EndPoints())
            {
                if (FindAt(document, p) != null)
                    continue;
                var hub = document.AddElement(new Hub { _origin = p });
                int number = document.Elements.OfType<Hub>().Max(h => h.GetInt(BuiltInParameter.HUB_ANALYTICAL_NODE)) + 1;
                hub.SetRaw(BuiltInParameter.HUB_ANALYTICAL_NODE, number);
                hub.SetNameRaw("Analytical Node " + number);
            }
        }

        internal static void EnsureForAllMembers(Document document)
        {
            if (!document.IsModifiable && !document.Loading)
                return;
            foreach (AnalyticalMember member in document.Elements.OfType<AnalyticalMember>().ToList())
                EnsureAt(member);
        }

        /// <summary>Removes the hubs no member ends at (and the links on them); returns the removed ids.</summary>
        internal static IEnumerable<long> RemoveOrphans(Document document)
        {
            var linked = new HashSet<ElementId>(document.Elements.OfType<Structure.AnalyticalLink>().SelectMany(l => new[] { l.StartHubId, l.EndHubId }));
            var orphans = document.Elements.OfType<Hub>().Where(h => !h.ConnectedMembers().Any() && !linked.Contains(h.Id)).Select(h => h.Id).ToList();
            return orphans.Count == 0 ? new long[0] : document.Delete(orphans).Select(id => id.Value);
        }

        internal override void WriteXml(XElement x)
        {
            if (_origin != null)
                x.Add(new XAttribute("origin", _origin.ToText()));
        }

        internal override void ReadXml(XElement x)
        {
            string o = (string)x.Attribute("origin");
            _origin = o == null ? null : XYZ.Parse(o);
        }
    }

    /// <summary>
    /// This stub's ConnectorManager offers only Owner and Connectors. Revit's ConnectorManager also
    /// has UnusedConnectors and Lookup.
    /// </summary>
    public class ConnectorManager
    {
        internal ConnectorManager(Element owner, ConnectorSet connectors)
        {
            Owner = owner;
            Connectors = connectors;
        }

        public Element Owner { get; }

        public ConnectorSet Connectors { get; }
    }

    /// <summary>
    /// This stub's Connector holds only its owner, origin and joined connectors. Revit's Connector
    /// also reports its connector type, domain, shape and more.
    /// </summary>
    public class Connector
    {
        internal Connector(Element owner, XYZ origin, ConnectorSet allRefs)
        {
            Owner = owner;
            Origin = origin;
            AllRefs = allRefs;
        }

        public Element Owner { get; }

        public XYZ Origin { get; }

        /// <summary>The connectors this one is joined to.</summary>
        public ConnectorSet AllRefs { get; }
    }

    /// <summary>
    /// This stub's set can only be enumerated and filled internally. Revit's ConnectorSet also has
    /// Size, IsEmpty, Contains, Insert, Erase and iterators.
    /// </summary>
    public class ConnectorSet : IEnumerable<Connector>
    {
        private readonly List<Connector> _items = new List<Connector>();

        internal ConnectorSet(params Connector[] items)
        {
            _items.AddRange(items);
        }

        internal void Add(Connector c) => _items.Add(c);

        public IEnumerator<Connector> GetEnumerator() => _items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
