// Stand-in for the CAD host's results store (Autodesk.Revit.DB.ResultsBuilder): analysis results packages kept with the document.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB.ResultsBuilder.Storage;

namespace Autodesk.Revit.DB.ResultsBuilder
{
    public enum UnitsSystem
    {
        Metric,
    }

    public enum ResultsPackageTypes
    {
        Static = 1,
        RequiredReinforcement = 2,
    }

    /// <summary>Kinds of values kept per point of a surface (the parts cast numbers to it).</summary>
    public enum SurfaceResultType
    {
        /// <summary>
        /// Like DomainResultType and LinearResultType below, this stub's enum names only Undefined,
        /// where Revit's names each kind of result; other values reach it only as cast numbers.
        /// </summary>
        Undefined = 0
    }

    /// <summary>Kinds of values kept per element (the parts cast numbers to it).</summary>
    public enum DomainResultType
    {
        Undefined = 0
    }

    /// <summary>Kinds of values kept along a bar (the parts cast numbers to it).</summary>
    public enum LinearResultType
    {
        Undefined = 0
    }

    /// <summary>Reactions and displacements of a node for one load case.</summary>
    public class NodeResults
    {
        public double Fx { get; set; }
        public double Fy { get; set; }
        public double Fz { get; set; }
        public double Mx { get; set; }
        public double My { get; set; }
        public double Mz { get; set; }
        public double Ux { get; set; }
        public double Uy { get; set; }
        public double Uz { get; set; }
        public double Rx { get; set; }
        public double Ry { get; set; }
        public double Rz { get; set; }
    }

    /// <summary>A finished package of results in the document's store.</summary>
    public class ResultsPackage
    {
        internal ResultsPackage(XElement data)
        {
            Data = data;
        }

        /// <summary>The package's whole content as the model file keeps it (see ModelFile.cs).</summary>
        internal XElement Data { get; }

        public Guid GUID => Guid.Parse((string)Data.Attribute("guid"));
        public string Name => (string)Data.Attribute("name") ?? "";
        public string ProviderName => (string)Data.Attribute("provider") ?? "";
    }

    /// <summary>The results packages of a document: create, list, delete.</summary>
    public class ResultsAccess
    {
        private readonly Document _document;

        private ResultsAccess(Document document)
        {
            _document = document;
        }

        public static ResultsAccess CreateResultsAccess(Document document) =>
            new ResultsAccess(document ?? throw new Exceptions.ArgumentException("The document is null."));

        public IList<ResultsPackage> ResultsPackages => _document.ResultsPackages.Select(p => new ResultsPackage(p)).ToList();

        public ResultsPackageBuilder CreateResultsPackage(Guid packageGuid, string packageName, UnitsSystem unitsSystem, ResultsPackageTypes packageType)
        {
            if (_document.ResultsPackages.Any(p => (string)p.Attribute("guid") == packageGuid.ToString()))
                throw new Exceptions.ArgumentException("A results package " + packageGuid + " exists already.");
            return new ResultsPackageBuilder(_document, new XElement("ResultsPackage", new XAttribute("guid", packageGuid), new XAttribute("name", packageName ?? ""),
                new XAttribute("units", unitsSystem.ToString()), new XAttribute("type", packageType.ToString())));
        }

        public bool DeleteResultsPackage(Guid packageGuid) => _document.ResultsPackages.RemoveAll(p => (string)p.Attribute("guid") == packageGuid.ToString()) > 0;
    }
}

namespace Autodesk.Revit.DB.ResultsBuilder.Storage
{
    /// <summary>Values at a point along a bar (position from its start).</summary>
    public class BarPointResults
    {
        public BarPointResults(double position)
        {
            Position = position;
        }

        public double Position { get; }
        public double Fx { get; set; }
        public double Fy { get; set; }
        public double Fz { get; set; }
        public double Mx { get; set; }
        public double My { get; set; }
        public double Mz { get; set; }
        public double Ux { get; set; }
        public double Uy { get; set; }
        public double Uz { get; set; }
        public double Smin { get; set; }
        public double Smax { get; set; }
        public double SFx { get; set; }
        public double SminMy { get; set; }
        public double SmaxMy { get; set; }
        public double SminMz { get; set; }
        public double SmaxMz { get; set; }
    }

    /// <summary>Values at a point of a surface.</summary>
    public class SurfacePointResults
    {
        public SurfacePointResults(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public double UX { get; set; }
        public double UY { get; set; }
        public double UZ { get; set; }
        public double Fxx { get; set; }
        public double Fyy { get; set; }
        public double Fxy { get; set; }
        public double Mxx { get; set; }
        public double Myy { get; set; }
        public double Mxy { get; set; }
        public double Qxx { get; set; }
        public double Qyy { get; set; }
        public double Sxx { get; set; }
        public double Syy { get; set; }
        public double Sxy { get; set; }
        public double Txx { get; set; }
        public double Tyy { get; set; }
    }

    public class SurfaceResults
    {
        public SurfaceResults(IList<SurfacePointResults> points, Transform localCoordinateSystem)
        {
            Points = points.ToList();
            LocalCoordinateSystem = localCoordinateSystem ?? Transform.Identity;
        }

        public IList<SurfacePointResults> Points { get; }
        public Transform LocalCoordinateSystem { get; }
    }

    public class BarResultsByPoints
    {
        public BarResultsByPoints(IList<BarPointResults> points)
        {
            Points = points.ToList();
        }

        public IList<BarPointResults> Points { get; }
    }

    /// <summary>Fills a new results package; Finish puts it in the document's store.</summary>
    public class ResultsPackageBuilder
    {
        private readonly Document _document;
        private readonly XElement _data;
        private bool _finished;

        internal ResultsPackageBuilder(Document document, XElement data)
        {
            _document = document;
            _data = data;
        }

        private void SetHeader(string name, string value)
        {
            CheckOpen();
            _data.SetAttributeValue(name, value ?? "");
        }

        public void SetModelName(string modelName) => SetHeader("modelName", modelName);
        public void SetAnalysisName(string analysisName) => SetHeader("analysisName", analysisName);
        public void SetDescription(string description) => SetHeader("description", description);
        public void SetProviderName(string providerName) => SetHeader("provider", providerName);
        public void SetVendorDescription(string vendorDescription) => SetHeader("vendorDescription", vendorDescription);
        public void SetVendorId(string vendorId) => SetHeader("vendorId", vendorId);
        public void SetCreationTime(DateTime creationTime) => SetHeader("created", creationTime.ToString("o", CultureInfo.InvariantCulture));

        public void SetNodeResults(ElementId elementId, ElementId loadCaseId, NodeResults results) =>
            Add(Record("Node", elementId, loadCaseId, null, Values(results)));

        public void SetBarResults(ElementId elementId, ElementId loadCaseId, BarResultsByPoints results) =>
            Add(Record("Bar", elementId, loadCaseId, null, null, results.Points.Select(p => new XElement("Point", Values(p)))));

        public void SetSurfaceResults(ElementId elementId, ElementId loadCaseId, SurfaceResults results) =>
            Add(Record("Surface", elementId, loadCaseId, null, new[] { new XAttribute("lcs", ToText(results.LocalCoordinateSystem)) },
                results.Points.Select(p => new XElement("Point", Values(p)))));

        public void SetSurfaceResult(ElementId elementId, ElementId loadCaseId, SurfaceResultType resultType, IList<double> values) =>
            Add(Record("SurfaceValues", elementId, loadCaseId, (int)resultType, new[] { new XAttribute("values", Numbers(values)) }));

        public void SetBarResult(ElementId elementId, ElementId loadCaseId, DomainResultType resultType, IList<double> values) =>
            Add(Record("BarDomainValues", elementId, loadCaseId, (int)resultType, new[] { new XAttribute("values", Numbers(values)) }));

        public void SetBarResult(ElementId elementId, ElementId loadCaseId, LinearResultType resultType, IList<double> values) =>
            Add(Record("BarLinearValues", elementId, loadCaseId, (int)resultType, new[] { new XAttribute("values", Numbers(values)) }));

        /// <summary>Ends the package: it joins the document's store (and is saved with the model file).</summary>
        public void Finish()
        {
            CheckOpen();
            _finished = true;
            _document.ResultsPackages.Add(_data);
        }

        private void CheckOpen()
        {
            if (_finished)
                throw new Exceptions.InvalidOperationException("The results package is finished.");
        }

        private void Add(XElement record)
        {
            CheckOpen();
            if (_document.GetElement(new ElementId((long)record.Attribute("element"))) == null)
                throw new Exceptions.ArgumentException("The element " + (string)record.Attribute("element") + " is not in the document.");
            _data.Elements(record.Name).Where(r => (string)r.Attribute("element") == (string)record.Attribute("element")
                && (string)r.Attribute("case") == (string)record.Attribute("case") && (string)r.Attribute("resultType") == (string)record.Attribute("resultType")).Remove();
            _data.Add(record);
        }

        private static XElement Record(string kind, ElementId elementId, ElementId loadCaseId, int? resultType, IEnumerable<XAttribute> values, IEnumerable<XElement> points = null) =>
            new XElement(kind, new XAttribute("element", (elementId ?? throw new Exceptions.ArgumentException("The element id is null.")).Value),
                loadCaseId == null || loadCaseId == ElementId.InvalidElementId ? null : new XAttribute("case", loadCaseId.Value),
                resultType.HasValue ? new XAttribute("resultType", resultType.Value) : null, values, points);

        /// <summary>The public numeric properties of a value object as attributes.</summary>
        private static IEnumerable<XAttribute> Values(object values) =>
            values.GetType().GetProperties().Where(p => p.PropertyType == typeof(double))
                .Select(p => new XAttribute(p.Name, ((double)p.GetValue(values)).ToString("R", CultureInfo.InvariantCulture))).ToList();

        private static string Numbers(IEnumerable<double> values) => string.Join(" ", values.Select(v => v.ToString("R", CultureInfo.InvariantCulture)));

        private static string ToText(Transform t) => string.Join(" ", new[] { t.Origin, t.BasisX, t.BasisY, t.BasisZ }.Select(v => v.ToText()));
    }
}
