// Replacement of the extension framework's steel-connection API (REX.API.Steel, REX.Common.Steel.Connections): connections passed between the two hosts.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.REX.Framework;
using Autodesk.Revit.DB;

namespace REX.API.Steel
{
    public enum ESteelConnectionContext
    {
        SC_CONTEXT_SYSTEM,
        SC_CONTEXT_PROJECT_CONFIGURATION,
        REX_Revit_Source,
        REX_Robot_Dest,
    }

    public enum EContentType
    {
        SC_CONTENT_TYPE_MATERIAL,
        SC_CONTENT_TYPE_PROFILE,
        SC_CONTENT_TYPE_SECTION,
        SC_CONTENT_TYPE_FULL,
    }

    /// <summary>Turns materials and profiles of a host into the connection's general content and back.</summary>
    public interface IContentConverter
    {
        void AddConversionInfo(int level, string msg);
        object ConvertContextToGeneral(ESteelConnectionContext context, EContentType contentType, string contentContextName, string dbName);
        string ConvertGeneralToContext(ESteelConnectionContext context, EContentType contentType, object generalContent, ref string dbName);
    }
}

namespace REX.Common.Steel.Connections
{
    using REX.API.Steel;

    public enum EConnectionExportResult
    {
        eces_Success,
        eces_NoContext,
        eces_ConnectionNotFound,
        eces_NoElements,
        eces_ElementsNotMapped,
    }

    /// <summary>Maps the elements of one host to those of the other; null when one of them has no counterpart.</summary>
    public interface IElementMapper
    {
        object[] MapElements(ESteelConnectionContext source, ESteelConnectionContext dest, object[] elements);
    }

    /// <summary>
    /// Passes connections from the source host to the destination: it finds the elements a connection
    /// joins (in the analysis host, the elements of its connection record; in the CAD host, the beams,
    /// columns and analytical members whose axis passes through the connection's point), maps them with the
    /// element mapper and makes the connection in the destination.
    /// </summary>
    public class REXSteelConnectionManager
    {
        private const double Tolerance = 1e-3;   // feet
        private const long StructuralConnectionsCategory = (long)BuiltInCategory.OST_StructConnections;

        private readonly IElementMapper _elementMapper;
        private ESteelConnectionContext? _source, _dest;
        private object _sourceObject, _destObject;

        public REXSteelConnectionManager(REXContext context, IContentConverter contentConverter, IElementMapper elementMapper)
        {
            _elementMapper = elementMapper;
        }

        public void SetSourceContext(ESteelConnectionContext context, object hostObject)
        {
            _source = context;
            _sourceObject = hostObject;
        }

        public void SetDestContext(ESteelConnectionContext context, object hostObject)
        {
            _dest = context;
            _destObject = hostObject;
        }

        /// <summary>A connection of the analysis host, by number.</summary>
        public void Export(int connectionNumber, ref EConnectionExportResult result)
        {
            object[] elements = null;
            if (_source != null && _dest != null)
            {
                try
                {
                    dynamic info = ((dynamic)_sourceObject).Project.Connections.GetInfo(connectionNumber);
                    dynamic numbers = info.Elements;
                    int count = numbers.Count;
                    elements = Enumerable.Range(1, count).Select(i => (object)(int)numbers.Get(i)).ToArray();
                }
                catch (Exception)
                {
                    result = EConnectionExportResult.eces_ConnectionNotFound;
                    return;
                }
            }
            result = Pass(connectionNumber, elements);
        }

        /// <summary>A connection element of the CAD host.</summary>
        public void Export(Element connection, ref EConnectionExportResult result) =>
            result = Pass(connection, _source != null && _dest != null ? JoinedElements(connection) : null);

        /// <summary>
        /// True for a structural connection of the CAD host; with a module name, only for one whose
        /// family bears that name.
        /// </summary>
        public bool IsRexSourceConnection(Element element, string moduleName)
        {
            if (!(element is FamilyInstance instance) || instance.Category?.Id.Value != StructuralConnectionsCategory)
                return false;
            return string.IsNullOrEmpty(moduleName) || string.Equals(instance.Symbol?.Family?.Name, moduleName, StringComparison.OrdinalIgnoreCase);
        }

        private EConnectionExportResult Pass(object connection, object[] elements)
        {
            if (_source == null || _dest == null)
                return EConnectionExportResult.eces_NoContext;
            if (elements == null || elements.Length == 0)
                return EConnectionExportResult.eces_NoElements;
            object[] mapped = _elementMapper?.MapElements(_source.Value, _dest.Value, elements);
            if (mapped == null)
                return EConnectionExportResult.eces_ElementsNotMapped;
            return _dest == ESteelConnectionContext.REX_Robot_Dest ? CreateInAnalysis((Element)connection, mapped) : CreateInCad((int)connection, mapped);
        }

        /// <summary>
        /// The connection in the analysis project: of the type its family type names, at the node the mapped bars share.
        /// </summary>
        private EConnectionExportResult CreateInAnalysis(Element connection, object[] bars)
        {
            dynamic structure = ((dynamic)_destObject).Project.Structure;
            IEnumerable<int> nodes = null;
            foreach (object bar in bars)
            {
                dynamic b = structure.Bars.Get((int)bar);
                int[] ends = { (int)b.StartNode, (int)b.EndNode };
                nodes = nodes == null ? ends : nodes.Intersect(ends);
            }
            int node = nodes?.FirstOrDefault() ?? 0;
            string type = (connection as FamilyInstance)?.Symbol?.Name ?? connection.Name;
            int number = ((dynamic)_destObject).Project.Connections.Create(type, connection.Name, node, bars.Select(b => (int)b).ToArray());
            return number > 0 ? EConnectionExportResult.eces_Success : EConnectionExportResult.eces_ConnectionNotFound;
        }

        /// <summary>
        /// The connection in the CAD document: a connection element of the family type named like the connection's type, at
        /// the end point the mapped elements share; a connection element already there is kept.
        /// </summary>
        private EConnectionExportResult CreateInCad(int connectionNumber, object[] elementIds)
        {
            var document = (Document)_destObject;
            IEnumerable<XYZ> points = null;
            foreach (object id in elementIds)
            {
                Curve curve = (document.GetElement(new ElementId(Convert.ToInt64(id))) as Autodesk.Revit.DB.Structure.AnalyticalMember)?.GetCurve();
                if (curve == null)
                    return EConnectionExportResult.eces_ElementsNotMapped;
                XYZ[] ends = { curve.GetEndPoint(0), curve.GetEndPoint(1) };
                points = points == null ? ends : points.Where(p => ends.Any(e => e.DistanceTo(p) <= Tolerance)).ToList();
            }
            XYZ point = points?.FirstOrDefault();
            if (point == null)
                return EConnectionExportResult.eces_NoElements;
            var connections = new FilteredElementCollector(document).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
                .Where(fi => fi.Category?.Id.Value == StructuralConnectionsCategory).ToList();
            if (connections.Any(fi => fi.Location is LocationPoint lp && lp.Point.DistanceTo(point) <= Tolerance))
                return EConnectionExportResult.eces_Success;
            string type = ((dynamic)_sourceObject).Project.Connections.GetInfo(connectionNumber).Type.ToString().Substring(6).Replace("_", "");
            FamilySymbol symbol = new FilteredElementCollector(document).OfClass(typeof(FamilySymbol)).Cast<FamilySymbol>()
                .FirstOrDefault(s => s.Family?.FamilyCategory?.Id.Value == StructuralConnectionsCategory
                    && string.Equals(s.Name.Replace(" ", "").Replace("_", ""), type, StringComparison.OrdinalIgnoreCase));
            if (symbol == null)
                return EConnectionExportResult.eces_ConnectionNotFound;
            document.Create.NewFamilyInstance(point, symbol, null, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);
            return EConnectionExportResult.eces_Success;
        }

        /// <summary>The beams and columns of the connection's document whose axis passes through its point.</summary>
        private static object[] JoinedElements(Element connection)
        {
            if (!(connection?.Location is LocationPoint lp) || connection.Document == null)
                return null;
            XYZ p = lp.Point;
            return new FilteredElementCollector(connection.Document).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>()
                .Where(fi => fi.Id != connection.Id && (fi.StructuralType == Autodesk.Revit.DB.Structure.StructuralType.Beam
                    || fi.StructuralType == Autodesk.Revit.DB.Structure.StructuralType.Brace || fi.StructuralType == Autodesk.Revit.DB.Structure.StructuralType.Column))
                .Where(fi => fi.Location is LocationCurve lc ? DistanceToSegment(p, lc.Curve.GetEndPoint(0), lc.Curve.GetEndPoint(1)) <= Tolerance
                    : fi.Location is LocationPoint cp && Math.Abs(cp.Point.X - p.X) <= Tolerance && Math.Abs(cp.Point.Y - p.Y) <= Tolerance)
                .Cast<object>()
                .Concat(new FilteredElementCollector(connection.Document).OfClass(typeof(Autodesk.Revit.DB.Structure.AnalyticalMember)).Cast<Autodesk.Revit.DB.Structure.AnalyticalMember>()
                    .Where(m => DistanceToSegment(p, m.GetCurve().GetEndPoint(0), m.GetCurve().GetEndPoint(1)) <= Tolerance))
                .ToArray();
        }

        private static double DistanceToSegment(XYZ p, XYZ a, XYZ b)
        {
            XYZ ab = b - a;
            double ll = ab.DotProduct(ab);
            double t = ll > 0 ? Math.Max(0, Math.Min(1, (p - a).DotProduct(ab) / ll)) : 0;
            return p.DistanceTo(a + ab * t);
        }
    }
}
