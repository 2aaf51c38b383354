// Stand-in for the CAD host's drawing export (DWG): the stand-in writes a view's curves as a plain text drawing.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum ACADVersion
    {
        Default,
        R2007,
    }

    public enum ExportUnit
    {
        Default,
        Inch,
        Foot,
        Millimeter,
        Centimeter,
        Meter
    }

    public class DWGExportOptions
    {
        public ACADVersion FileVersion { get; set; } = ACADVersion.Default;
        public ExportUnit TargetUnit { get; set; } = ExportUnit.Default;
        public bool SharedCoords { get; set; }
    }

    internal static class DrawingExport
    {
        private static double Scale(ExportUnit unit)
        {
            switch (unit)
            {
                case ExportUnit.Inch: return 12.0;
                case ExportUnit.Millimeter: return 304.8;
                case ExportUnit.Centimeter: return 30.48;
                case ExportUnit.Meter: return 0.3048;
                default: return 1.0;
            }
        }

        /// <summary>
        /// One file per view, "&lt;folder&gt;/&lt;name&gt;.dwg" (with the view's name appended when several views go):
        /// a line "DRAWING &lt;view name&gt; &lt;unit&gt;", then "LINE x1 y1 z1 x2 y2 z2" for each segment of the curves of the elements in the view.
        /// </summary>
        public static bool Export(Document document, string folder, string name, ICollection<ElementId> views, DWGExportOptions options)
        {
            if (!Directory.Exists(folder))
                throw new Exceptions.ArgumentException("The folder " + folder + " does not exist.");
            double scale = Scale(options?.TargetUnit ?? ExportUnit.Default);
            foreach (ElementId viewId in views)
            {
                var view = document.GetElement(viewId) as View ?? throw new Exceptions.ArgumentException("The element " + viewId + " is not a view.");
                string file = Path.Combine(folder, (views.Count == 1 ? name : name + "-" + view.Name) + ".dwg");
                using (var w = new StreamWriter(file))
                {
                    w.WriteLine("DRAWING " + view.Name + " " + (options?.TargetUnit ?? ExportUnit.Default));
                    foreach (Element e in new FilteredElementCollector(document, viewId))
                        foreach (Curve c in CurvesOf(e))
                        {
                            IList<XYZ> pts = c.Tessellate();
                            for (int i = 0; i + 1 < pts.Count; i++)
                                w.WriteLine(string.Format(CultureInfo.InvariantCulture, "LINE {0:R} {1:R} {2:R} {3:R} {4:R} {5:R}",
                                    pts[i].X * scale, pts[i].Y * scale, pts[i].Z * scale, pts[i + 1].X * scale, pts[i + 1].Y * scale, pts[i + 1].Z * scale));
                        }
                }
            }
            return true;
        }

        private static IEnumerable<Curve> CurvesOf(Element e)
        {
            if (e is Grid g)
                return new[] { g.Curve };
            if (e.Location is LocationCurve lc)
                return new[] { lc.Curve };
            if (e is Floor f)
                return f.Loops.SelectMany(l => l);
            return Enumerable.Empty<Curve>();
        }
    }
}
