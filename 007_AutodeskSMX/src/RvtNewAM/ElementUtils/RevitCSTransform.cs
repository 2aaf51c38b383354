/*
 * Keeps the offset between Revit model coordinates and SMX model coordinates and converts points,
 * vectors and elevations across it. A single origin is subtracted on export and added back on
 * import, and lengths are converted through the engine's unit calls. The origin comes from a
 * vector stored in the SMX model data when one is present. Otherwise, on export, it is derived
 * from the lowest X+Y point of the analytical columns, grids, other analytical members and panel
 * outlines, with Z taken from the project level offset. Call an Initialize method before
 * converting, or the origin stays at zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.REX.Framework;

using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RvtNewAM.Geometry;

using System.Windows.Media.Media3D;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Curve = Autodesk.Revit.DB.Curve;
using Element = Autodesk.Revit.DB.Element;
using Level = Autodesk.Revit.DB.Level;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    public class RevitCSTransform : RevitBaseTool
    {
        /// <summary>
        /// Origin of the SMX system in Revit coordinates, not unit-converted; it is subtracted from
        /// Revit points on export and added back on import.
        /// </summary>
        XYZ _originInFeets = new XYZ();

        /// <summary>
        /// Spatial box tree and its id-keyed element map, rebuilt on every export initialisation
        /// and set to null when the document holds none of the filtered element types.
        /// </summary>
        internal REXBoundBoxExtended OctanTree;
        internal Dictionary<long, REXBoundBoxRevitElement> OctanElements;

        public RevitCSTransform(RevitAccess revitAccess) : base(revitAccess)
        {
        }

        internal void SaveVector2CurrentModel()
        {
            SaveVector2Model(RevitExporter.CurrentModelSMX);
        }

        /// <summary>
        /// Writes the origin as three values in X, Y, Z order, the same layout the Initialize
        /// methods read back, so a later import or re-export reuses the same offset.
        /// </summary>
        internal void SaveVector2Model(Model model)
        {
            List<double> vector = new List<double>();
            vector.Add(this._originInFeets.X);
            vector.Add(this._originInFeets.Y);
            vector.Add(this._originInFeets.Z);
            RevitExternalSmxParams.SetSmxRevitVector(model.Data, vector);
        }

        /// <summary>
        /// Shifts first and converts afterwards, so the origin itself is never unit-converted here;
        /// for example, with origin Z at 10 and a point at Z 12, the engine converts 2.
        /// </summary>
        public Point3D GetPointInCoordSystemSMX(Autodesk.Revit.DB.XYZ pointInCSRevit)
        {
            XYZ pointSmx = pointInCSRevit - _originInFeets;
            return new Point3D(
                    RevitAccess.Engine.GetBaseFromRevit(pointSmx.X, EUnitType.DL_Length),
                    RevitAccess.Engine.GetBaseFromRevit(pointSmx.Y, EUnitType.DL_Length),
                    RevitAccess.Engine.GetBaseFromRevit(pointSmx.Z, EUnitType.DL_Length));
        }

        /// <summary>
        /// Inverse of GetPointInCoordSystemSMX: converts each coordinate to Revit units first, then
        /// adds the Revit-unit origin.
        /// </summary>
        public Autodesk.Revit.DB.XYZ GetPointInCoordSystemRevit(Point3D pointInCSSmx)
        {
            return new Autodesk.Revit.DB.XYZ(
                RevitAccess.Engine.GetRevitFromBase(pointInCSSmx.X, EUnitType.DL_Length),
                RevitAccess.Engine.GetRevitFromBase(pointInCSSmx.Y, EUnitType.DL_Length),
                RevitAccess.Engine.GetRevitFromBase(pointInCSSmx.Z, EUnitType.DL_Length)) + _originInFeets;
        }

        /// <summary>
        /// The point's coordinates are used as given, and only the origin is converted to base
        /// units, so the result stays in SMX length units and is only shifted.
        /// </summary>
        public Autodesk.Revit.DB.XYZ GetPointInCoordSystemRevitMeters(Point3D pointInCSSmx)
        {
            XYZ originInMetric = new XYZ(
                RevitAccess.Engine.GetBaseFromRevit(_originInFeets.X, EUnitType.DL_Length),
                RevitAccess.Engine.GetBaseFromRevit(_originInFeets.Y, EUnitType.DL_Length),
                RevitAccess.Engine.GetBaseFromRevit(_originInFeets.Z, EUnitType.DL_Length));

            return new Autodesk.Revit.DB.XYZ(pointInCSSmx.X, pointInCSSmx.Y, pointInCSSmx.Z) + originInMetric;
        }

        public Vector3D GetVectorInMeters(Autodesk.Revit.DB.XYZ vectorInFoot)
        {
            return new Vector3D(
                RevitAccess.Engine.GetBaseFromRevit(vectorInFoot.X, EUnitType.DL_Length),
                RevitAccess.Engine.GetBaseFromRevit(vectorInFoot.Y, EUnitType.DL_Length),
                RevitAccess.Engine.GetBaseFromRevit(vectorInFoot.Z, EUnitType.DL_Length));
        }

        public XYZ GetCoordsOfNodeInRevitCS(Node node)
        {
            return GetCoordsOfNodeInRevitCS(node, false);
        }

        /// <summary>
        /// The default overload passes false, which returns the shifted point in SMX units rather
        /// than Revit units.
        /// </summary>
        public XYZ GetCoordsOfNodeInRevitCS(Node node, bool convertToRevitUnit)
        {
            if (convertToRevitUnit)
                return GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z));
            else
                return GetPointInCoordSystemRevitMeters(new Point3D(node.X, node.Y, node.Z));
        }

        /// <summary>
        /// Takes the stored vector only when it has exactly three entries; a missing or malformed
        /// vector leaves the origin at zero.
        /// </summary>
        internal void InitializeForImport()
        {
            List<double> vector = RevitExternalSmxParams.GetSmxRevitVector(RevitImporter.ImportedModelSMX.Data);
            if (vector != null && vector.Count == 3)
            {
                this._originInFeets = new XYZ(vector[0], vector[1], vector[2]);
            }
            else
            {
                // No stored vector. Use default zero point.
                this._originInFeets = new XYZ();
            }
        }

        /// <summary>
        /// A vector stored in the embedded model wins over a computed origin, so repeated exports
        /// keep the same offset.
        /// </summary>
        internal void InitializeForExport()
        {
            bool initializedFromSmx = false;
            if (RevitExporter.EmbededModelSMX != null)
            {
                List<double> vector = RevitExternalSmxParams.GetSmxRevitVector(RevitExporter.EmbededModelSMX.Data);
                if (vector != null && vector.Count == 3)
                {
                    this._originInFeets = new XYZ(vector[0], vector[1], vector[2]);
                    initializedFromSmx = true;
                }
            }

            IList<Element> elements = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(FamilyInstance), typeof(Wall), typeof(Floor), typeof(AnalyticalMember), typeof(AnalyticalPanel));
            if (elements.Count > 0)
                OctanTree = REXBoundBoxExtended.BuildElementsBoundingBox(elements, 100, 10.0, 1.0, ViewDetailLevel.Medium, true, out OctanElements);
            else
            {
                OctanTree = null;
                OctanElements = null;
            }

            // The computed origin keeps the plan X and Y of the minimum point but always replaces
            // its Z with the project level offset; when no point is found at all, plan X and Y
            // fall back to zero.
            if (!initializedFromSmx)
            {
                _originInFeets = FindRstMinPoint();
                if (_originInFeets != null)
                    _originInFeets = new XYZ(_originInFeets.X, _originInFeets.Y, GetZOffsetOfProject());
                else
                    _originInFeets = new XYZ(0.0, 0.0, GetZOffsetOfProject());
            }
        }

        private double GetZOffsetOfProject()
        {
            IList<Element> levels = REXGeometryRvt.FilterElements(RevitAccess.RevitDocument, typeof(Level));
            if (levels.Count > 0)
            {
                Level level = levels[0] as Level;
                // This is guess. We assume that the first level is a project level, and it is located at project offset from absolute zero level.
                // And thus [extra] Z offset of project from absolute zero is projectElevation-elevation for the first level.
                return level.ProjectElevation - level.Elevation;
            }
            return 0.0;
        }

        /// <summary>
        /// Tries three sources in turn: column analytical curves, straight axis-aligned grids, then
        /// all other analytical member curves and panel outer contours. Coordinate counts carry
        /// over from one stage to the next. A stage ends the search once enough coordinates lie on
        /// whole thousandths, and then the result is the zero point, or the grid minima at the grid
        /// stage. An endpoint at plan zero ends the search at once through ExceptionMinPointFound.
        /// Null is returned only when no endpoint was seen.
        /// </summary>
        private XYZ FindRstMinPoint()
        {
            XYZ minPoint = null;

            // When the display unit system is imperial, values are converted to base units before
            // the thousandths test.
            bool convertToMetric = false;
            if (this.RevitAccess.RevitDocument.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            {
                convertToMetric = true;
            }

            // First, find mins for analytical curves
            IList<Element> structuralElements = REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, typeof(AnalyticalMember), typeof(AnalyticalPanel), typeof(Grid));

            try
            {
                // Checking x and y separately for every condition is correct
                int countTotalX = 0;
                int countTotalY = 0;

                int countPreciseX = 0;
                int countPreciseY = 0;

                // Try to use analytical curves of columns
                foreach (AnalyticalMember am in structuralElements.Where(e => e is AnalyticalMember && (e as AnalyticalMember).StructuralRole == AnalyticalStructuralRole.StructuralRoleColumn))
                {
                    Curve curve = am.GetCurve();

                    if (curve == null)
                        continue;
                    XYZ begin = curve.GetEndPoint(0);
                    XYZ end = curve.GetEndPoint(1);
                    UpdateMinPoint(begin, ref minPoint);
                    UpdateMinPoint(end, ref minPoint);
                    AnalyzePrecision(begin, end, ref countPreciseX, ref countPreciseY, convertToMetric);

                    countTotalX = countTotalX + 2;
                    countTotalY = countTotalY + 2;
                }

                // When it succeeds, PrecisionAnalysisResult has already set minPoint to zero, so
                // zero is returned here.
                if (minPoint != null && PrecisionAnalysisResult(ref minPoint, countPreciseX, countPreciseY, countTotalX, countTotalY))
                    return minPoint;

                // Try to use grid
                double gridMinX = 1e20;
                double gridMinY = 1e20;
                // The cast to Line assumes every non-curved grid is a line. A grid running along Y
                // fixes an X value, and one running along X fixes a Y value; skewed grids count
                // for neither axis.
                foreach (Grid grid in structuralElements.Where(e => e is Grid && (e as Grid).IsCurved == false))
                {
                    Line line = grid.Curve as Line;
                    XYZ lineDiff = (line.GetEndPoint(1) - line.GetEndPoint(0)).Normalize();

                    if (Math.Abs(Math.Abs(lineDiff.Y) - 1.0) < REXGeometryRvt.ABS_EPS)
                    {
                        double value = line.GetEndPoint(0).X;
                        gridMinX = Math.Min(gridMinX, value);
                        if (AnalyzePrecision(value, convertToMetric))
                            countPreciseX++;
                        countTotalX++;
                    }
                    else if (Math.Abs(Math.Abs(lineDiff.X) - 1.0) < REXGeometryRvt.ABS_EPS)
                    {
                        double value = line.GetEndPoint(0).Y;
                        gridMinY = Math.Min(gridMinY, value);
                        if (AnalyzePrecision(value, convertToMetric))
                            countPreciseY++;
                        countTotalY++;
                    }
                }

                // Grid minima are used only when both directions were found, and the precision
                // test still includes the column counts gathered above.
                if (gridMinX < 1e20 && gridMinY < 1e20)
                {
                    // Last try for x and y. Check if it is OK.
                    if (PrecisionAnalysisResult(ref minPoint, countPreciseX, countPreciseY, countTotalX, countTotalY))
                        return new XYZ(gridMinX, gridMinY, 0);
                }

                // Try other elements: curves of the other analytical members and outlines of the analytical panels
                foreach (Element e in structuralElements)
                {
                    // Grids reach this loop too, but they match neither branch below, so curves
                    // stays null and they are skipped.
                    if (e is AnalyticalMember && (e as AnalyticalMember).StructuralRole == AnalyticalStructuralRole.StructuralRoleColumn) // Already processed
                        continue;

                    IList<Curve> curves = null;
                    if (e is AnalyticalMember)
                        curves = new List<Curve> { (e as AnalyticalMember).GetCurve() };
                    else if (e is AnalyticalPanel)
                        curves = (e as AnalyticalPanel).GetOuterContour().ToList();

                    if (curves != null)
                    {
                        foreach (Curve curve in curves)
                        {
                            // Unbound curves have no endpoints to read, so they are skipped.
                            if (curve.IsBound == false)
                                continue;

                            XYZ begin = curve.GetEndPoint(0);
                            XYZ end = curve.GetEndPoint(1);
                            UpdateMinPoint(begin, ref minPoint);
                            UpdateMinPoint(end, ref minPoint);
                            AnalyzePrecision(begin, end, ref countPreciseX, ref countPreciseY, convertToMetric);

                            countTotalX = countTotalX + 2;
                            countTotalY = countTotalY + 2;
                        }
                    }
                }
                if (minPoint != null)
                {
                    // The weak test's result is ignored; it only matters by zeroing minPoint when
                    // it passes, otherwise the lowest X+Y endpoint is returned.
                    PrecisionAnalysisResult(ref minPoint, countPreciseX, countPreciseY, countTotalX, countTotalY, true);
                    return minPoint;
                }
            }
            catch (ExceptionMinPointFound)
            {
                return minPoint;
            }

            return null;
        }

        /// <summary>
        /// An axis needs more than 20 coordinates before the ratio test applies, and then more than
        /// one in 10 of them must be precise.
        /// </summary>
        private const int PrecisionTestCondition1 = 20;
        private const int PrecisionTestCondition2 = 10;

        private bool PrecisionAnalysisResult(ref XYZ rstMinPoint, int preciseCountX, int preciseCountY, int countX, int countY, bool weakRequirement = false)
        {
            bool checkX = countX > PrecisionTestCondition1;
            bool checkY = countY > PrecisionTestCondition1;

            // Example: 24 X coordinates with 3 precise gives 30 > 24 and passes, while 2 precise
            // gives 20 and fails.
            bool result1 = checkX && preciseCountX * PrecisionTestCondition2 > countX;
            bool result2 = checkY && preciseCountY * PrecisionTestCondition2 > countY;

            // The weak form also accepts an axis with 20 or fewer coordinates if at least one of
            // them is precise.
            if (weakRequirement)
            {
                if (!checkX && preciseCountX > 0) result1 = true;
                if (!checkY && preciseCountY > 0) result2 = true;
            }

            // Both axes must pass, and only then is the point set to the origin.
            if (result1 && result2)
            {
                rstMinPoint = new XYZ(0.0, 0.0, 0.0);
                return true;
            }

            return false;
        }

        private void AnalyzePrecision(XYZ begin, XYZ end, ref int preciseCountX, ref int preciseCountY, bool convertToMetric)
        {
            if (AnalyzePrecision(begin.X, convertToMetric))
                preciseCountX++;
            if (AnalyzePrecision(begin.Y, convertToMetric))
                preciseCountY++;
            if (AnalyzePrecision(end.X, convertToMetric))
                preciseCountX++;
            if (AnalyzePrecision(end.Y, convertToMetric))
                preciseCountY++;
        }

        /// <summary>
        /// Precise means the value is a whole multiple of 0.001 to within 1e-9; for example 2.5
        /// passes, while 2.50004 rounds to 2.5, differs by 4e-5 and fails.
        /// </summary>
        private bool AnalyzePrecision(double value, bool convertToMetric)
        {
            if (convertToMetric)
            {
                value = RevitAccess.Engine.GetBaseFromRevit(value, EUnitType.DL_Length);
            }
            double valueMilli = Math.Round(value, 3);
            return (Math.Abs(value - valueMilli) < 1e-9);
        }

        /// <summary>
        /// Keeps the point with the smallest X+Y sum, and on a tie the earlier point stays. For
        /// example, (3, 2) with sum 5 replaces (1, 5) with sum 6.
        /// </summary>
        private static void UpdateMinPoint(XYZ point, ref XYZ minPoint)
        {
            // A point at plan zero cannot be improved on, so the exception unwinds the nested
            // loops and FindRstMinPoint returns this point.
            if (REXGeometry.IsEqual(point.X, 0.0) && REXGeometry.IsEqual(point.Y, 0.0))
            {
                minPoint = point;
                throw new ExceptionMinPointFound();
            }

            if (minPoint == null)
            {
                minPoint = point;
                return;
            }
            else if (minPoint.X + minPoint.Y > point.X + point.Y)
            {
                minPoint = point;
            }
        }

        /// <summary>
        /// Only the Z offset applies here, since the X and Y of the point are zero; the elevation
        /// minus origin Z is converted to SMX units.
        /// </summary>
        internal double ElevationRst2Smx(double elevation)
        {
            Point3D point = GetPointInCoordSystemSMX(new XYZ(0.0, 0.0, elevation));
            return point.Z;
        }
    }

    /// <summary>
    /// Used only as a control-flow signal between UpdateMinPoint and FindRstMinPoint, and carries
    /// no data.
    /// </summary>
    class ExceptionMinPointFound : Exception
    {
        public ExceptionMinPointFound()
        { }
    }
}
