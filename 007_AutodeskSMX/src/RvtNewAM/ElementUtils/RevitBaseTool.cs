/*
 * Moves structural geometry and elements between a Revit document and an SMX model. On export,
 * Revit curve loops become SMX contours, nodes and tessellated curves in SMX coordinates. On
 * import, Revit lines and arcs are rebuilt from SMX contour nodes and curves, and a
 * create-or-update flow hands its Revit-specific steps to virtual hooks that subclasses override.
 * Geometry helpers test whether a line profile lies on a sloped plane, and snap lines onto a
 * common plan line or height. Progress helpers report to the RevitAccess observer at most once per
 * second per element and throw ExceptionProcessAbort when the observer asks to stop; call the
 * start, per-element and end helpers in that order for each element type.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.REX.Framework;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RvtNewAM.Geometry;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows.Media.Media3D;
using AnalyzeAs = Autodesk.Revit.DB.Structure.AnalyzeAs;
using Curve = Autodesk.Revit.DB.Curve;
using Element = Autodesk.Revit.DB.Element;
using Line = Autodesk.Revit.DB.Line;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    /// <summary>
    /// Holds one RevitAccess, which is reached through two typed views. Helpers that dereference
    /// RevitExporter need RevitAccess to be an SMXExporter, and the import error path needs it to
    /// be an SMXImporter, because the as casts below yield null otherwise.
    /// </summary>
    public class RevitBaseTool
    {
        /// <summary>
        /// Revit Access
        /// </summary>
        protected RevitAccess RevitAccess { get; set; }
        /// <summary>
        /// Null unless RevitAccess is an SMXExporter; CurveArray2Contour, CreateSmxContour, the
        /// SMX-side AddCurve, GetNode and GetExistingElement all read through it.
        /// </summary>
        protected SMXExporter RevitExporter { get { return RevitAccess as SMXExporter; } }
        /// <summary>
        /// Null unless RevitAccess is an SMXImporter; ImportElement uses it to report failures.
        /// </summary>
        protected SMXImporter RevitImporter { get { return RevitAccess as SMXImporter; } }
     
        /// <summary>
        /// Equals one degree expressed in radians (π/180).
        /// </summary>
        public const double ANG_EPSILON = 0.017453292519943295;
        /// <summary>
        /// Length of the international foot in metres; multiply a length in feet by it to get
        /// metres.
        /// </summary>
        public const double FEET2METERS = 0.3048;

        private int declaredTransferElementsCount; // declared by progress start message
        private const int PROGRESS_STEP_INTERVAL = 1000;  // fixed time span between reported progress messages at process progress, ms
        private int curTickValue; // let no more messages than PROGRESS_STEP during PROGRESS_STEP_INTERVAL in process of elements
        /// <summary>
        /// Number of per-element calls suppressed by the throttle since the last message was sent.
        /// </summary>
        private int skippedSteps;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="revitAccess"></param>
        public RevitBaseTool(RevitAccess revitAccess)
        {
            this.RevitAccess = revitAccess;
        }

        /// <summary>
        /// Reads a double built-in parameter and falls back to defaultValue when the element lacks
        /// it; the fallback is treated as an internal Revit value and goes through the same
        /// conversion. Most parameters are converted by Engine.GetBaseFromRevit for the given
        /// unitType. The four foundation stiffness parameters ignore unitType: they are converted
        /// with UnitUtils and then scaled by 1000.
        /// </summary>
        protected double SafeGetParamDouble(Element element, BuiltInParameter builtInParameter, double defaultValue, EUnitType unitType)
        {
            Parameter parameter = element.get_Parameter(builtInParameter);

            double internalValue = parameter == null ? defaultValue : parameter.AsDouble();
            double value = RevitAccess.Engine.GetBaseFromRevit(internalValue, unitType);

            switch (builtInParameter)
            {
                case BuiltInParameter.STRUCTURAL_FOUNDATION_FOUNDATION_K:
                    {
                        value = UnitUtils.ConvertFromInternalUnits(internalValue, UnitTypeId.KilonewtonMetersPerDegreePerMeter);
                        value = 1000 * value; // MN/m/m => kN/m/m,
                        break;
                    }
                case BuiltInParameter.STRUCTURAL_FOUNDATION_FOUNDATION_KX:
                case BuiltInParameter.STRUCTURAL_FOUNDATION_FOUNDATION_KY:
                case BuiltInParameter.STRUCTURAL_FOUNDATION_FOUNDATION_KZ:
                    {
                        value = UnitUtils.ConvertFromInternalUnits(internalValue, UnitTypeId.KilonewtonMetersPerDegree);
                        value = 1000 * value; // MN * m/degree => kN * m,  
                        break;
                    }
            }
            return value;
        }

        /// <summary>
        /// Drops only consecutive repeats and keeps order. For example, 1,1,2,2,1 gives 1,2,1, so a
        /// repeat separated by another id survives. Empty input gives an empty list, and the result
        /// is always a new list.
        /// </summary>
        protected IEnumerable<long> PurgeDoubleIds(IEnumerable<long> input)
        {
            List<long> res = new List<long>();

            foreach (long id in input)
            {
                if (res.Count == 0 || id != res.Last())
                {
                    res.Add(id);
                }
            }

            return res;
        }

        /// <summary>
        /// Builds a closed polygon from a loop by tessellating each curve in order and transforming
        /// every point to SMX coordinates. A point equal to the previous one is skipped, which
        /// removes the endpoint shared by consecutive curves. Returns null if the loop never
        /// closes; otherwise it returns as soon as a curve brings the list back to its first point,
        /// so any curves after that are not read.
        /// </summary>
        protected Contour3D CurveArray2Contour(CurveArray loop)
        {
            List<Point3D> pointsCollection = new List<Point3D>();

            foreach (Curve c in loop)
            {
                foreach (Point3D p in c.Tessellate().Select(p => this.RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)))
                {
                    if (pointsCollection.Count == 0 || !Autodesk.SMX.Core.Geometry.PointsEqual(p, pointsCollection.Last()))
                    {
                        pointsCollection.Add(p);
                    }
                }

                // Example: a square of lines A-B, B-C, C-D, D-A collects A,B,C,D,A. The final A
                // matches the first point and is removed, leaving A,B,C,D. A lone circle closes
                // after its own tessellation.
                if (pointsCollection.Count > 1 && Autodesk.SMX.Core.Geometry.PointsEqual(pointsCollection.First(), pointsCollection.Last()))
                {
                    pointsCollection.RemoveAt(pointsCollection.Count - 1); // may happen for circles
                    return new Contour3D(pointsCollection);
                }
            }

            return null;
        }

        /// <summary>
        /// Create new contour in SMX and return it.
        /// </summary>
        /// <param name="loop"></param>
        /// <returns></returns>
        protected Contour CreateSmxContour(CurveArray loop)
        {
            // Backup on existed node to avoid null curves.
            long currentNodeId = -1;

            Contour smxContour = new Contour();
            foreach (Curve c in loop)
            {
                XYZ startPoint = c.GetEndPoint(0);
                XYZ endPoint = c.GetEndPoint(1);

                Point3D p0 = this.RevitExporter.CSTransform.GetPointInCoordSystemSMX(startPoint);
                Point3D p1 = this.RevitExporter.CSTransform.GetPointInCoordSystemSMX(endPoint);

                // Each endpoint is turned into a node of the exporter's current SMX model through
                // EnsureNode, and only node ids are stored in the contour.
                Node node0 = this.RevitExporter.CurrentModelSMX.Data.EnsureNode(p0);
                Node node2 = this.RevitExporter.CurrentModelSMX.Data.EnsureNode(p1);

                // Normally the curve's start node is appended. When that start node is already the
                // last appended id, the end node is appended instead, so the same id is not listed
                // twice in a row; for example, after A is appended, a next curve running A→D
                // appends D.
                if (node0.Id != currentNodeId)
                {
                    smxContour.Nodes.Add(node0.Id);
                }
                else
                {
                    smxContour.Nodes.Add(node2.Id);
                }
                // currentNodeId always holds the id just appended; AddCurve uses it to orient the
                // curve's tessellation.
                currentNodeId = smxContour.Nodes[smxContour.Nodes.Count - 1];

                // Lines and curves with short tessellations yield null, so only the contour's node
                // list describes them; other curves are stored with their tessellation.
                Autodesk.SMX.Core.Schema.Curve curve = AddCurve(c, currentNodeId);
                if (curve != null)
                    smxContour.Curves.Add(curve);
            }
            return smxContour;
        }

        /// <summary>
        /// Turns a non-line Revit curve into an SMX curve whose Tessellation lists one node id per
        /// tessellation point, in SMX coordinates. Returns null for a Line or for a curve
        /// tessellated into fewer than three points. The node list is reversed when its last id
        /// equals lastNode, so the curve then starts at the node the contour just appended.
        /// </summary>
        protected Autodesk.SMX.Core.Schema.Curve AddCurve(Curve revitCurve, long lastNode)
        {
            Autodesk.SMX.Core.Schema.Curve resultCurve;
            if (revitCurve is Line)
            {
                return null;
            }
            else
            {
                IList<XYZ> tessCurve = revitCurve.Tessellate();
                if (tessCurve.Count < 3)
                {
                    return null;
                }

                List<long> nodeIds = new List<long>();
                foreach (Point3D p in tessCurve.Select(p => this.RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)))
                {
                    nodeIds.Add(this.RevitExporter.CurrentModelSMX.Data.EnsureNode(p).Id);
                }

                if (revitCurve is Arc)
                {
                    // The middle tessellation point serves as the arc's third node; integer
                    // division picks index 2 for both 5 and 4 points. It is stored as an id before
                    // any reversal, so it remains a point on the arc either way.
                    resultCurve = new CurveArc() { Arc3rdNode = nodeIds[nodeIds.Count / 2] };
                }
                else
                {
                    resultCurve = new Autodesk.SMX.Core.Schema.Curve();
                }

                // Example: tessellation ids 7,8,9 with lastNode 9 become 9,8,7, so StartNode is 9
                // and EndNode is 7.
                if (lastNode == nodeIds.Last())
                {
                    nodeIds.Reverse();
                }

                resultCurve.StartNode = nodeIds.First();
                resultCurve.EndNode = nodeIds.Last();
                // Tessellation includes the start and end ids as its first and last entries.
                resultCurve.Tessellation = new ObservableCollection<long>();
                nodeIds.ForEach(o => resultCurve.Tessellation.Add(o));

                return resultCurve;
            }
        }

        /// <summary>
        /// Fixed table from the SMX AnalyzeAs to the Revit AnalyzeAs. Each of its ten pairs is the
        /// reverse of a pair in GetAnalyzeAs, so those values round-trip. Other and any unlisted
        /// SMX value give NotApplicable, which GetAnalyzeAs turns into Mesh.
        /// </summary>
        protected static AnalyzeAs GetAnalyzeAsRSA2Rvt(Autodesk.SMX.Core.Schema.AnalyzeAs analyzeAs)
        {
            switch (analyzeAs)
            {
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Analytical1DFrame: return AnalyzeAs.Gravity;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.ThreeNodePanel: return AnalyzeAs.SlabTwoWay;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.FourNodePanel: return AnalyzeAs.NotForAnalysis;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.FourNodeShell: return AnalyzeAs.Lateral;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Rigid: return AnalyzeAs.Mat;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Mesh: return AnalyzeAs.NotApplicable;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.DiagonalStrut: return AnalyzeAs.Hosted;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Hip: return AnalyzeAs.GravityLateral;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Truss: return AnalyzeAs.SlabOneWay;
                case Autodesk.SMX.Core.Schema.AnalyzeAs.Ridge: return AnalyzeAs.Slab;
                default: return AnalyzeAs.NotApplicable;
            }
        }
        /// <summary>
        /// Reverse table of GetAnalyzeAsRSA2Rvt. A null panel, or a Revit value outside the ten
        /// listed, gives Other.
        /// </summary>
        protected static Autodesk.SMX.Core.Schema.AnalyzeAs GetAnalyzeAs(AnalyticalPanel analPanel)
        {
            if (analPanel != null)
            {
                switch (analPanel.AnalyzeAs)
                {
                    case AnalyzeAs.Gravity: return Autodesk.SMX.Core.Schema.AnalyzeAs.Analytical1DFrame;
                    case AnalyzeAs.SlabTwoWay: return Autodesk.SMX.Core.Schema.AnalyzeAs.ThreeNodePanel;
                    case AnalyzeAs.NotForAnalysis: return Autodesk.SMX.Core.Schema.AnalyzeAs.FourNodePanel;
                    case AnalyzeAs.Lateral: return Autodesk.SMX.Core.Schema.AnalyzeAs.FourNodeShell;
                    case AnalyzeAs.Mat: return Autodesk.SMX.Core.Schema.AnalyzeAs.Rigid;
                    case AnalyzeAs.NotApplicable: return Autodesk.SMX.Core.Schema.AnalyzeAs.Mesh;
                    case AnalyzeAs.Hosted: return Autodesk.SMX.Core.Schema.AnalyzeAs.DiagonalStrut;
                    case AnalyzeAs.GravityLateral: return Autodesk.SMX.Core.Schema.AnalyzeAs.Hip;
                    case AnalyzeAs.SlabOneWay: return Autodesk.SMX.Core.Schema.AnalyzeAs.Truss;
                    case AnalyzeAs.Slab: return Autodesk.SMX.Core.Schema.AnalyzeAs.Ridge;
                }
            }
            return Autodesk.SMX.Core.Schema.AnalyzeAs.Other;
        }


        /// <summary>
        /// Tests whether a profile made only of lines lies on a non-horizontal plane; if so, it
        /// returns a slope arrow, the slope, and an origin at the lowest corner. Fewer than three
        /// curves, or any non-line curve, returns false and leaves the profile untouched. Whenever
        /// two distinct endpoints exist, profile is replaced by a copy flattened to the lowest Z,
        /// even when the result is false.
        /// </summary>
        protected bool IsSlopedSlab(ref CurveArray profile, out Line arrow, out double slope, out XYZ origin)
        {
            arrow = null;
            slope = 0.0;
            origin = null;

            XYZ minPoint = null;
            XYZ normalPoint = null;
            XYZ maxPoint = null;

            int size = profile.Size;
            int minSize = 3;

            if (size < minSize)
            {
                return false;
            }

            // First pass: minPoint becomes the endpoint with the smallest Z, and ties keep the
            // earlier one.
            for (int curveIndex = 0; curveIndex < size; curveIndex++)
            {
                Line curve = profile.get_Item(curveIndex) as Line;
                if (curve != null)
                {
                    if (minPoint == null)
                    {
                        minPoint = curve.GetEndPoint(0);
                    }

                    if (minPoint.Z > curve.GetEndPoint(0).Z)
                    {
                        minPoint = curve.GetEndPoint(0);
                    }

                    if (minPoint.Z > curve.GetEndPoint(1).Z)
                    {
                        minPoint = curve.GetEndPoint(1);
                    }
                }
                else
                {
                    return false;
                }
            }

            // Second pass: maxPoint is the first endpoint, scanning in order, that is not
            // coincident with minPoint; it is not necessarily the highest point. The loop breaks
            // as soon as one is found.
            for (int curveIndex = 0; curveIndex < size; curveIndex++)
            {
                Line curve = profile.get_Item(curveIndex) as Line;

                if (curve != null)
                {
                    if (maxPoint == null)
                    {
                        if (!Autodesk.SMX.Core.REXGeometry.IsEqual(curve.GetEndPoint(0).DistanceTo(minPoint), 0.0))
                        {
                            maxPoint = curve.GetEndPoint(0);
                            break;
                        }

                        if (!Autodesk.SMX.Core.REXGeometry.IsEqual(curve.GetEndPoint(1).DistanceTo(minPoint), 0.0))
                        {
                            maxPoint = curve.GetEndPoint(1);
                            break;
                        }

                        continue;
                    }
                }
                else
                {
                    return false;
                }
            }

            // Third pass: normalPoint is the first endpoint that is not collinear with minPoint
            // and maxPoint, detected by a non-zero cross product of (max − min) and (point − max).
            // That cross product, kept in vector, is normal to the profile's plane.
            if (minPoint != null && maxPoint != null)
            {
                XYZ vector = null;
                for (int curveIndex = 0; curveIndex < size; curveIndex++)
                {
                    Line curve = profile.get_Item(curveIndex) as Line;

                    if (normalPoint == null)
                    {
                        XYZ mainVector = new XYZ(maxPoint.X - minPoint.X, maxPoint.Y - minPoint.Y, maxPoint.Z - minPoint.Z);
                        XYZ curvePoint = curve.GetEndPoint(0);
                        XYZ curveVector = new XYZ(curvePoint.X - maxPoint.X, curvePoint.Y - maxPoint.Y, curvePoint.Z - maxPoint.Z);

                        vector = mainVector.CrossProduct(curveVector);
                        if (!Autodesk.SMX.Core.REXGeometry.IsEqual(vector.GetLength(), 0.0))
                        {
                            normalPoint = curvePoint;
                            break;
                        }
                    }

                    if (normalPoint == null)
                    {
                        XYZ mainVector = new XYZ(maxPoint.X - minPoint.X, maxPoint.Y - minPoint.Y, maxPoint.Z - minPoint.Z);
                        XYZ curvePoint = curve.GetEndPoint(1);
                        XYZ curveVector = new XYZ(curvePoint.X - maxPoint.X, curvePoint.Y - maxPoint.Y, curvePoint.Z - maxPoint.Z);

                        vector = mainVector.CrossProduct(curveVector);
                        if (!Autodesk.SMX.Core.REXGeometry.IsEqual(vector.GetLength(), 0.0))
                        {
                            normalPoint = curvePoint;
                            break;
                        }
                    }
                }
                bool isOk = false;
                if (minPoint != null && maxPoint != null && normalPoint != null)
                {
                    // The plane counts as sloped when maxPoint or normalPoint differs in Z from
                    // minPoint. The normal is flipped to point upward, so its horizontal part
                    // points downhill. The arrow is drawn from minPoint along the negated
                    // horizontal part at constant Z, so it points uphill.
                    if (!Autodesk.SMX.Core.REXGeometry.IsEqual(maxPoint.Z, minPoint.Z) || !Autodesk.SMX.Core.REXGeometry.IsEqual(normalPoint.Z, minPoint.Z))
                    {
                        if (vector.Z < 0.0)
                        {
                            vector = new XYZ(-vector.X, -vector.Y, -vector.Z);
                        }

                        XYZ startArrow = new XYZ(minPoint.X, minPoint.Y, minPoint.Z);
                        XYZ endArrow = new XYZ(minPoint.X - vector.X, minPoint.Y - vector.Y, minPoint.Z);
                        isOk = true;
                        try
                        {
                            arrow = Autodesk.Revit.DB.Line.CreateBound(startArrow, endArrow);
                        }
                        catch (Autodesk.Revit.Exceptions.ApplicationException)
                        {
                            isOk = false;
                        }
                        // hor/ver is the plane's gradient. Example: for the plane z = 0.2x the
                        // normal is k·(−0.2, 0, 1) for some length factor k. The arrow runs from
                        // minPoint toward +x, hor = 0.2k and ver = k, so slope = 0.2 whatever k
                        // is.
                        double hor = startArrow.DistanceTo(endArrow);
                        if (isOk)
                        {
                            double ver = vector.Z;
                            // A near-zero vertical component means an almost vertical plane; the
                            // result is then false, though slope is still assigned from the
                            // division.
                            if (ver < Autodesk.SMX.Core.REXGeometry.EpsilonDouble)
                            {
                                isOk = false;
                            }
                            slope = hor / ver;

                        }
                        // origin is set whenever the plane is sloped, even if the arrow could not
                        // be created.
                        origin = minPoint;
                    }
                }
                // minPoint is never null at this point. The flattened copy moves every endpoint to
                // minPoint.Z, and lines that CreateBound rejects, such as vertical edges that
                // collapse to a point, are left out.
                if (minPoint != null)
                {
                    CurveArray newProfile = new CurveArray();
                    XYZ sp = null;
                    XYZ ep = null;

                    for (int curveIndex = 0; curveIndex < size; curveIndex++)
                    {
                        Line curve = profile.get_Item(curveIndex) as Line;
                        sp = new XYZ(curve.GetEndPoint(0).X, curve.GetEndPoint(0).Y, minPoint.Z);
                        ep = new XYZ(curve.GetEndPoint(1).X, curve.GetEndPoint(1).Y, minPoint.Z);
                        try
                        {
                            Line newLine = Autodesk.Revit.DB.Line.CreateBound(sp, ep);
                            newProfile.Append(newLine);
                        }
                        catch
                        {
                            //skip
                        }
                    }

                    profile = newProfile;
                    return isOk;
                }
                else
                {
                    return isOk;
                }
            }
            return false;
        }

        /// <summary>
        /// Straightens a set of lines so their plan projection falls on one straight line, keeping
        /// every Z. If all X values match within tolerance, every endpoint gets minPoint.X.
        /// Otherwise, if all Y values match, every endpoint gets minyPoint.Y. Otherwise each
        /// endpoint is moved onto the plan line through the points with the smallest and largest X.
        /// The input list itself is returned when it is empty, when it holds any non-line curve, or
        /// when building a line throws, in which case the message is traced.
        /// </summary>
        internal List<Curve> MakeSuperVerticalCurveArray(List<Curve> curves)
        {
            try
            {
                XYZ maxPoint = null;
                XYZ maxyPoint = null;
                XYZ minPoint = null;
                XYZ minyPoint = null;
                //size
                foreach (Curve c in curves)
                {
                    Line curve = c as Autodesk.Revit.DB.Line;
                    if (curve != null)
                    {
                        // The first endpoint seeds all four extremes.
                        if (maxPoint == null)
                        {
                            XYZ tmpPoint = curve.GetEndPoint(0);
                            minyPoint = tmpPoint;
                            minPoint = tmpPoint;
                            maxyPoint = tmpPoint;
                            maxPoint = tmpPoint;
                        }
                        for (int i = 0; i < 2; i++)
                        {
                            XYZ currentPoint = curve.GetEndPoint(i);
                            if (currentPoint.X > maxPoint.X)
                            {
                                maxPoint = currentPoint;
                            }
                            if (currentPoint.Y > maxyPoint.Y)
                            {
                                maxyPoint = currentPoint;
                            }
                            if (currentPoint.X < minPoint.X)
                            {
                                minPoint = currentPoint;
                            }
                            if (currentPoint.Y < minyPoint.Y)
                            {
                                minyPoint = currentPoint;
                            }
                        }
                    }
                    else
                    {
                        return curves;
                    }
                }

                if (maxPoint != null)
                {

                    List<Curve> newCurves = new List<Curve>();

                    bool isVertical = Autodesk.SMX.Core.REXGeometry.IsEqual(maxPoint.X, minPoint.X);
                    bool isHorizontal = Autodesk.SMX.Core.REXGeometry.IsEqual(maxyPoint.Y, minyPoint.Y);

                    foreach (Curve c in curves)
                    {
                        Line line = c as Autodesk.Revit.DB.Line;
                        XYZ startPoint = line.GetEndPoint(0);
                        XYZ endPoint = line.GetEndPoint(1);

                        if (isVertical)
                        {
                            newCurves.Add(Autodesk.Revit.DB.Line.CreateBound(
                                new XYZ(minPoint.X, startPoint.Y, startPoint.Z),
                                new XYZ(minPoint.X, endPoint.Y, endPoint.Z)));
                        }
                        else
                            if (isHorizontal)
                        {
                            newCurves.Add(Autodesk.Revit.DB.Line.CreateBound(
                                new XYZ(startPoint.X, minyPoint.Y, startPoint.Z),
                                new XYZ(endPoint.X, minyPoint.Y, endPoint.Z)));
                        }
                        else
                        {
                            // Example: with minPoint at (0,0) and maxPoint at (10,5) in plan, an
                            // endpoint at x = 4 gets factor 0.4 and moves to (4,2). X is kept and
                            // Y is put on the line between the X extremes. The divisor is non-zero
                            // here because the equal-X case was handled first.
                            double factor = (startPoint.X - minPoint.X) / (maxPoint.X - minPoint.X);
                            double factor2 = (endPoint.X - minPoint.X) / (maxPoint.X - minPoint.X);
                            XYZ xp0 = new XYZ(minPoint.X + factor * (maxPoint.X - minPoint.X), minPoint.Y + factor * (maxPoint.Y - minPoint.Y), startPoint.Z);
                            XYZ xp1 = new XYZ(minPoint.X + factor2 * (maxPoint.X - minPoint.X), minPoint.Y + factor2 * (maxPoint.Y - minPoint.Y), endPoint.Z);

                            newCurves.Add(Autodesk.Revit.DB.Line.CreateBound(xp0, xp1));

                        }
                    }

                    return newCurves;
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.TraceError(ex.Message);
            }
            return curves;

        }

        /// <summary>
        /// Returns a new array in which every line is moved to the Z of the first line's start
        /// point, keeping plan coordinates and order. Non-line curves are appended unchanged and do
        /// not set the height.
        /// </summary>
        protected CurveArray MakeSuperFlatCurveArray(CurveArray curves)
        {
            CurveArray newCurves = new CurveArray();
            double? flatZ = null;
            foreach (Curve c in curves)
            {
                if (c is Autodesk.Revit.DB.Line)
                {
                    Autodesk.Revit.DB.Line line = c as Autodesk.Revit.DB.Line;
                    if (!flatZ.HasValue)
                    {
                        flatZ = line.GetEndPoint(0).Z;
                    }
                    XYZ startPoint = line.GetEndPoint(0);
                    XYZ endPoint = line.GetEndPoint(1);

                    newCurves.Append(Autodesk.Revit.DB.Line.CreateBound(
                            new XYZ(startPoint.X, startPoint.Y, flatZ.Value),
                            new XYZ(endPoint.X, endPoint.Y, flatZ.Value)));
                }
                else
                {
                    newCurves.Append(c);

                }
            }
            return newCurves;
        }


        #region import

        /// <summary>
        /// Rebuilds a closed Revit loop from an SMX contour by walking its nodes in order, pairing
        /// each node with the next and the last with the first. Where an SMX curve starts at the
        /// node, it supplies the geometry: an arc through its three nodes, or straight segments
        /// along its tessellation. Otherwise, or when the arc cannot be built, a straight line
        /// joins the two nodes.
        /// </summary>
        protected CurveArray CreateRevitContour(Contour contour, SMXModel smx)
        {
            CurveArray curveArray = new CurveArray();
            // Curves are keyed by StartNode, so two curves with the same start node make
            // ToDictionary throw, and a node with no curve starting at it becomes a straight edge.
            Dictionary<long, Autodesk.SMX.Core.Schema.Curve> curveDictionary = contour.Curves.ToDictionary(c => c.StartNode);
            for (int ixNode = 0; ixNode < contour.Nodes.Count; ixNode++)
            {
                long startNodeId = contour.Nodes[ixNode];
                // find last node
                long endNodeId = ixNode == contour.Nodes.Count - 1 ? contour.Nodes[0] : contour.Nodes[ixNode + 1];

                Autodesk.SMX.Core.Schema.Curve smxCurve;
                if (curveDictionary.TryGetValue(startNodeId, out smxCurve))
                {
                    if (smxCurve is CurveArc)
                    {
                        Curve curveArc = AddCurveArc(smxCurve as CurveArc, smx);
                        if (curveArc != null)
                        {
                            curveArray.Append(curveArc);
                        }
                        else
                        {
                            curveArray.Append(AddCurve(startNodeId, endNodeId, smx));
                        }

                    }
                    else
                    {
                        AddCurve(smxCurve, smx).ForEach(o => curveArray.Append(o));
                    }
                }
                else
                {
                    curveArray.Append(AddCurve(startNodeId, endNodeId, smx));
                }
            }

            return curveArray;
        }

        /// <summary>
        /// Add arc with unsolved problem in line case (return null).
        /// </summary>
        /// <param name="smxCurve"></param>
        /// <param name="smx"></param>
        /// <returns></returns>
        protected Curve AddCurveArc(CurveArc smxCurve, SMXModel smx)
        {
            XYZ firstPoint = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.StartNode], true);
            XYZ secondPoint = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.EndNode], true);
            XYZ thirdPoint = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.Arc3rdNode], true);
            // Arc.Create takes the two end points and then a point on the arc. When it throws, for
            // example for three collinear points, null is returned and CreateRevitContour falls
            // back to a straight line.
            try
            {
                return Arc.Create(firstPoint, secondPoint, thirdPoint);
            }
            catch
            {
                //skip
            }
            return null;

        }

        /// <summary>
        /// Splits a tessellated SMX curve into straight Revit lines between consecutive
        /// tessellation nodes. n ids give n − 1 lines, and fewer than two ids give an empty list.
        /// </summary>
        protected List<Curve> AddCurve(Autodesk.SMX.Core.Schema.Curve smxCurve, SMXModel smx)
        {
            List<Curve> curveList = new List<Curve>();

            List<long> tessellation = smxCurve.Tessellation.ToList();

            for (int ixPoint = 0; ixPoint < tessellation.Count - 1; ixPoint++)
            {
                curveList.Add(AddCurve(tessellation[ixPoint], tessellation[ixPoint + 1], smx));
            }

            return curveList;
        }

        /// <summary>
        /// Converts both node ids to Revit coordinates and joins them with a bound line;
        /// CreateBound throws if the two points coincide or are too close.
        /// </summary>
        protected Curve AddCurve(long startNode, long endNode, SMXModel smx)
        {
            XYZ p0 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[startNode], true);
            XYZ p1 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[endNode], true);
            return Autodesk.Revit.DB.Line.CreateBound(p0, p1);
        }

        #endregion

        /// <summary>
        /// Collects every document element that REXGeometryRvt.FilterElements returns for
        /// typeof(T), each cast to T through object.
        /// </summary>
        public List<T> GetAllElementsOfType<T>()
        {
            return REXGeometryRvt.FilterElements(RevitAccess.RevitDocument, typeof(T)).Select(o => (T)(object)o).ToList();
        }

        /// <summary>
        /// Looks the id up in the exporter's current SMX model; any exception from that lookup
        /// yields null.
        /// </summary>
        public Node GetNode(long id)
        {
            try
            {
                return RevitExporter.CurrentModelSMX.Data.NodesById[id];
            }
            catch
            {
                //absorb
            }
            return null;

        }

        /// <summary>
        /// Empty base implementation for subclasses to override.
        /// </summary>
        public virtual void ExportToSMX()
        {
            
        }

        /// <summary>
        /// Starts progress reporting for a batch of one element type. curTickValue is set one
        /// interval in the past, so the first MessageProcessElement call is reported at once. The
        /// abort check comes before the start message, and no start message is sent for a count of
        /// zero or less.
        /// </summary>
        protected void MessageStartElementsProcess(Type elementType, int count)
        {
            this.declaredTransferElementsCount = count;
            this.curTickValue = Environment.TickCount - PROGRESS_STEP_INTERVAL;
            this.skippedSteps = 0;
            
            if (RevitAccess.Observer != null && !RevitAccess.Observer.ShouldContinue())
            {
                throw new ExceptionProcessAbort();
            }

            if (RevitAccess.Observer != null && this.declaredTransferElementsCount > 0)
            {
                ProgressMessage msg = ProgressMessage.MessageStartElementsProcess(elementType, this.declaredTransferElementsCount, MessageOriginContext.TransferProcess);
                RevitAccess.Observer.Message(msg);
            }
        }

        /// <summary>
        /// Reports at most one message per interval. Calls that arrive sooner only increment
        /// skippedSteps, and the next reported message carries skippedSteps + 1, the number of
        /// elements done since the last report. Example: calls at 0, 300, 600, 900 and 1100 ms
        /// after the start send 1 at 0 ms and 4 at 1100 ms. The abort check runs on every call,
        /// throttled or not.
        /// </summary>
        protected void MessageProcessElement(Type elementType, string name)
        {
            if (RevitAccess.Observer != null)
            {
                if (!RevitAccess.Observer.ShouldContinue())
                {
                    throw new ExceptionProcessAbort();
                }
                if (Environment.TickCount < this.curTickValue + PROGRESS_STEP_INTERVAL)
                {
                    this.skippedSteps++; // too frequent
                    return;
                }
                this.curTickValue = Environment.TickCount;
                RevitAccess.Observer.Message(ProgressMessage.MessageProcessElement(elementType, name, this.skippedSteps + 1));
                this.skippedSteps = 0;
            }
        }

        /// <summary>
        /// Closes the batch and resets the throttle state. The end message is sent only when the
        /// start declared a positive count, so start and end messages pair up. With no observer,
        /// nothing is sent and no abort check runs.
        /// </summary>
        protected void MessageEndElementsProcess(Type elementType)
        {
            if (RevitAccess.Observer != null)
            {
                if (!RevitAccess.Observer.ShouldContinue())
                {
                    throw new ExceptionProcessAbort();
                }
                
                this.curTickValue = 0;
                this.skippedSteps = 0;
                if (RevitAccess.Observer != null && this.declaredTransferElementsCount > 0)
                {
                    RevitAccess.Observer.Message(ProgressMessage.MessageEndElementsProcess(elementType));
                }
                
            }
        }

        /// <summary>
        /// Returns name if no existing element has it; otherwise it appends the first free number
        /// from 1 to 999 directly, so with Beam and Beam1 taken the result is Beam2. If all numbers
        /// are taken, a new GUID string is appended. Name comparison is case-sensitive.
        /// </summary>
        protected string GetValidateName(IList<Element> existingElements, string name)
        {
            var existingElementsNames = new HashSet<string>(existingElements.Select(e => e.Name));
            if (!existingElementsNames.Contains(name))
            {
                return name;
            }
            else
            {
                for (int i = 1; i < 1000; i++)
                {
                    var newname = name + i.ToString(); 
                    if (!existingElementsNames.Contains(newname))
                    {
                        return newname;
                    }
                }
                return name + Guid.NewGuid().ToString();
            }
        }

        /// <summary>
        /// Same search with an underscore before the number, so a taken Beam gives Beam_1; the GUID
        /// fallback has no underscore.
        /// </summary>
        protected string GetValidateNameUnderscorePlusNumber(IList<Element> existingElements, string name)
        {
            var existingElementsNames = new HashSet<string>(existingElements.Select(e => e.Name));
            if (!existingElementsNames.Contains(name))
            {
                return name;
            }
            else
            {
                for (int i = 1; i < 1000; i++)
                {
                    var newname = name + "_" + i.ToString();
                    if (!existingElementsNames.Contains(newname))
                    {
                        return newname;
                    }
                }
                return name + Guid.NewGuid().ToString();
            }
        }

        /// <summary>
        /// Imports using the SMX type as its own base type.
        /// </summary>
        protected virtual void ImportElement<Tsmx>(TransferPlan plan, TransferAction action)
        {
            ImportElement<Tsmx, Tsmx>(plan, action);
        }

        /// <summary>
        /// Create-or-update flow for one transfer action. For an Update action whose base entity
        /// carries a numeric Revit id, the existing Revit element is updated in place when it still
        /// exists, exactly one SMX element arrives and VerifyExistingElement accepts it. If that
        /// element exists but several SMX elements arrive, nothing is done. In every other case,
        /// each incoming element gets a new Revit element. Every failure, including
        /// ExceptionProcessAbort from the progress call, goes to
        /// RevitImporter.HandleImportException.
        /// </summary>
        protected virtual void ImportElement<Tsmx, TBase>(TransferPlan plan, TransferAction action)
        {

            try
            {

                ElementId rvtId = null;

                //----------
                // read side
                //----------

                if (action.Kind == TransferAction.ActionKind.Update)
                {
                    long id;
                    if (long.TryParse(plan.getBaseEntityNativeId(action), out id))
                    {
                        rvtId = RevitExternalSmxParams.Int2ElementId(id);
                    }
                }

                IEnumerable<Autodesk.SMX.Core.Schema.Element> incoming = plan.getIncomingEntities<Autodesk.SMX.Core.Schema.Element>(action);
                bool create = true;
                var name = "";

                if (rvtId != null)
                {
                    Element rvtElement = RevitAccess.RevitDocument.GetElement(rvtId);
                    plan.getBaseEntity(action);
                    if (rvtElement != null)
                    {
                        // With several incoming elements, create becomes false, so nothing is
                        // created or updated and name stays empty. A single incoming element that
                        // VerifyExistingElement rejects leaves create true and gets a new Revit
                        // element.
                        create = incoming.Count() == 1; // several incoming elements stand for the one existing element
                        if (incoming.Count() == 1 && VerifyExistingElement<Tsmx>(rvtElement))
                        {
                            create = false;
                            name = rvtElement.Name;
                            var elem = incoming.Single();
                            RevitExternalSmxParams.SetSmxRevitId(elem, rvtId);
                            UpdateRevitElement<Tsmx>(elem, rvtElement);
                        }
                    }
                }
                if (create)
                {
                    foreach (var importedElement in incoming)
                    {
                        // When creation fails, ElementId.InvalidElementId is still recorded on the
                        // SMX element if the subclass set needCreateInSmxIfRevitFail; otherwise
                        // that element gets no Revit id.
                        bool needCreateInSmxIfRevitFail;
                        var rvtElement = CreateNewRevitElement<Tsmx>(importedElement, out needCreateInSmxIfRevitFail);
                        if (rvtElement != null || needCreateInSmxIfRevitFail)
                        {
                            if (rvtElement != null)
                            {
                                RevitExternalSmxParams.SetSmxRevitId(importedElement, rvtElement.Id);
                                name = rvtElement.Name;
                            }
                            else
                            {
                                RevitExternalSmxParams.SetSmxRevitId(importedElement, new ElementId(ElementId.InvalidElementId.Value));
                                name = "...";
                            }
                        }
                    }
                }

                // name is that of the last element updated or recorded, or empty when none was.
                MessageProcessElement(typeof(Tsmx), name);
            }
            catch (Exception e)
            {
                RevitImporter.HandleImportException(plan, action, e);
            }
        }

        /// <summary>
        /// The default accepts any existing element, so the update path is taken whenever exactly
        /// one SMX element arrives.
        /// </summary>
        protected virtual bool VerifyExistingElement<Tsmx>(Element rvtElement) { return true; }

        /// <summary>
        /// mapElem is always null in this base version. The lookup goes through SessionData against
        /// the exporter's current SMX model and yields null if the result is not an SMX element.
        /// </summary>
        protected virtual Autodesk.SMX.Core.Schema.Element GetExistingElement<T, TBase>(int revitId, Autodesk.SMX.Core.Schema.Element importedElement, out IdMapElem mapElem)
        {
            mapElem = null;
            return RevitAccess.SessionData.GetElementOfRevitId<T, TBase>(revitId, RevitExporter.CurrentModelSMX.Data) as Autodesk.SMX.Core.Schema.Element;
        }

        /// <summary>
        /// The default creates nothing and asks for no SMX record; together with the empty
        /// UpdateRevitElement, the base hooks create or change no Revit element.
        /// </summary>
        protected virtual Element CreateNewRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
        {
            createInSMXIffailed = false;
            return null;
        }
        /// <summary>
        /// Empty hook called on the in-place update path after the Revit id has been recorded on
        /// the SMX element.
        /// </summary>
        protected virtual void UpdateRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, Element revitElement)
        {
        }
    }
}
