/*
 * Bridges a Revit document and an SMX structural model through a shared RevitAccess, which is
 * viewed as an SMXExporter or an SMXImporter depending on the direction of transfer. The geometry
 * helpers turn Revit curve loops into SMX contours and curves, registering their points as nodes
 * of the current SMX model, and turn SMX contours back into Revit curve arrays; other helpers
 * flatten or straighten line profiles and detect sloped slabs. Progress reporting is meant to be
 * called in the order start, then once per element, then end; the three calls share a tick counter
 * and a skip counter, and each throws ExceptionProcessAbort when the observer says to stop.
 * ImportElement decides for each transfer action whether to update an existing Revit element or
 * create new ones, calling virtual hooks that derived classes override, and records the resulting
 * Revit id on each SMX element.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;

using Autodesk.REX.Framework.Interface;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Schema = Autodesk.SMX.Core.Schema;
using Autodesk.REX.Framework;

namespace Autodesk.SMX.RST.ElementUtils
{
    /// <summary>
    /// Derived tools override ExportToSMX for export and the virtual import hooks
    /// (VerifyExistingElement, CreateNewRevitElement, UpdateRevitElement) for import; the base
    /// versions do nothing or accept everything.
    /// </summary>
    public class RevitBaseTool
    {
        #region constants

        /// <summary>
        /// One degree expressed in radians (pi / 180, about 0.01745).
        /// </summary>
        public const double ANG_EPSILON = Math.PI / 180;
        /// <summary>
        /// Exact number of metres in one international foot, so multiplying a length in feet by it
        /// gives metres.
        /// </summary>
        public const double FEET2METERS = 0.3048;

        #endregion

        #region private members

        /// <summary>
        /// Count passed to the last MessageStartElementsProcess call; MessageEndElementsProcess
        /// sends its end message only when this is positive.
        /// </summary>
        private int declaredTransferElementsCount;
        const int PROGRESS_STEP_INTERVAL = 1000;
        /// <summary>
        /// Environment.TickCount value (milliseconds) at which the last per-element progress
        /// message was sent.
        /// </summary>
        private int curTickValue = 0;
        /// <summary>
        /// Number of MessageProcessElement calls swallowed by throttling since the last message
        /// that was actually sent.
        /// </summary>
        private int skippedSteps = 0;

        #endregion

        #region Properties

        /// <summary>
        /// Shared access object; it is cast to an exporter or an importer on demand by the two
        /// properties below.
        /// </summary>
        protected RevitAccess RevitAccess { get; set; }

        /// <summary>
        /// Returns null when RevitAccess is not an SMXExporter, so the export helpers that
        /// dereference it (contour creation, GetNode, GetExistingElement) need an exporter.
        /// </summary>
        protected SMXExporter RevitExporter
        {
            get { return this.RevitAccess as SMXExporter; }
        }

        /// <summary>
        /// Returns null when RevitAccess is not an SMXImporter; ImportElement relies on it only for
        /// its exception handling.
        /// </summary>
        protected SMXImporter RevitImporter
        {
            get { return this.RevitAccess as SMXImporter; }
        }

        #endregion

        public RevitBaseTool(RevitAccess revitAccess)
        {
            this.RevitAccess = revitAccess;
        }

        #region SMX: utility functions

        /// <summary>
        /// A missing parameter yields defaultValue, which is then converted like a real value, so
        /// the default has to be given in Revit's internal units, not in base units.
        /// </summary>
        protected double SafeGetParamDouble(Element element, BuiltInParameter builtInParameter, double defaultValue,
                                            EUnitType unitType)
        {
            var param = element.get_Parameter(builtInParameter);
            var value = param == null ? defaultValue : param.AsDouble();
            return RevitAccess.Engine.GetBaseFromRevit(value, unitType);
        }

        /// <summary>
        /// Removes only consecutive repeats and keeps the order: [1, 1, 2, 2, 1] becomes [1, 2, 1];
        /// an empty input gives an empty list.
        /// </summary>
        protected IEnumerable<int> PurgeDoubleIds(IEnumerable<int> input)
        {
            var result = new List<int>();
            foreach (var item in input)
            {
                if (result.Count == 0 || item != result.Last())
                    result.Add(item);
            }

            return result;
        }

        /// <summary>
        /// Convert REVIT-loop to SMX-contour, both in 3D space. The only principle:
        /// z-axes of both coordinate systems must be equal! 
        /// </summary>
        /// <param name="loop">REVIT Loop in 3D</param>
        /// <returns>3D contour (don't knowing about coordinate system) in smx semantic.</returns>
        protected Contour3D CurveArray2Contour(CurveArray loop)
        {
            // Points are collected in the SMX coordinate system, and a point equal to the
            // previously kept point is dropped, so the shared endpoint of two touching curves is
            // stored once.
            var resPoints = new List<System.Windows.Media.Media3D.Point3D>();
            foreach (Curve curve in loop)
            {
                // Tessellate includes both curve endpoints, so a straight line adds its two ends
                // and an arc adds its ends plus intermediate points.
                var points = from xyz in curve.Tessellate()
                             select RevitExporter.CSTransform.GetPointInCoordSystemSMX(xyz);

                var enumerator = points.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    var pnt = enumerator.Current;
                    if (resPoints.Count == 0 || !Autodesk.SMX.Core.Geometry.PointsEqual(pnt, resPoints.Last()))
                        resPoints.Add(pnt);
                }

                // The loop stops at the first curve after which the last point coincides with the
                // first; that duplicate closing point is removed. Example: a square A-B-C-D built
                // from four lines collects A,B,C,D,A and returns the contour A,B,C,D. Curves after
                // the closing one are ignored.
                if (resPoints.Count > 1 && Autodesk.SMX.Core.Geometry.PointsEqual(resPoints.First(), resPoints.Last()))
                {
                    resPoints.RemoveAt(resPoints.Count - 1);
                    return new Contour3D(resPoints);
                }
            }

            // Reached only when the points never close, including for an empty loop.
            return null;
        }

        /// <summary>
        /// Creates an SMX-Contour of a REVIT-loop, but doesn't check if the z-values fit! 
        /// </summary>
        /// <param name="loop">REVIT Loop in 3D</param>
        /// <returns>SMX-Contour in 3D (with a defined coordinate system).</returns>
        protected Schema.Contour CreateSmxContour(CurveArray loop)
        {
            // Tracks the node id last written to the contour, so that a curve starting where the
            // previous one ended contributes its other end instead.
            int lastNodeId = -1;
            var smxLoop = new Schema.Contour();

            foreach (Curve curve in loop)
            {
                var p0 = curve.GetEndPoint(0);
                var p1 = curve.GetEndPoint(1);

                var pt0 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(p0);
                var pt1 = RevitExporter.CSTransform.GetPointInCoordSystemSMX(p1);

                // EnsureNode returns a node of the current SMX model for the point, so curves that
                // share endpoints can reuse node ids.
                var node0 = RevitExporter.CurrentModelSMX.Data.EnsureNode(pt0);
                var node1 = RevitExporter.CurrentModelSMX.Data.EnsureNode(pt1);

                // Exactly one node is appended for each curve: its start node, or its end node
                // when the start equals the node just recorded.
                if (node0.Id != lastNodeId)
                    smxLoop.Nodes.Add(node0.Id);
                else
                    smxLoop.Nodes.Add(node1.Id);

                lastNodeId = smxLoop.Nodes[smxLoop.Nodes.Count - 1];

                // lastNodeId is passed so that AddCurve orients the tessellation to start at the
                // node just recorded; straight lines return null and are represented only by their
                // contour nodes.
                var lastCurve = AddCurve(curve, lastNodeId);
                if (lastCurve != null)
                    smxLoop.Curves.Add(lastCurve);
            }

            return smxLoop;
        }

        /// <summary>
        /// Converts a Revit-curve into an smx curve. If it is a Line, it returns null.
        /// </summary>
        /// <param name="revitCurve"> Revit-curve.</param>
        /// <param name="lastNode">Last used node id.</param>
        /// <returns></returns>
        protected Schema.Curve AddCurve(Curve revitCurve, int lastNode)
        {
            Schema.Curve resultCurve;

            // Lines need no tessellation in SMX and give null, as do curves that tessellate into
            // fewer than three points.
            if (revitCurve is Line)
                return null;

            var tessellatePoints = revitCurve.Tessellate();

            if (tessellatePoints.Count < 3)
                return null;

            // Each tessellation point becomes a node id of the current SMX model, in Revit's curve
            // direction.
            var nodes = new List<int>();

            foreach (var p in from xyz in tessellatePoints
                              select RevitExporter.CSTransform.GetPointInCoordSystemSMX(xyz))
            {
                nodes.Add(RevitExporter.CurrentModelSMX.Data.EnsureNode(p).Id);
            }

            // The third arc node is taken at index Count >> 1 before any reversal; for 3 points
            // that is index 1 and for 4 points index 2, so it is always an interior point of the
            // tessellation.
            if (revitCurve is Arc)
                resultCurve = new Schema.CurveArc() {Arc3rdNode = nodes[nodes.Count >> 1]};
            else
                resultCurve = new Schema.Curve();

            // When the tessellation ends at lastNode it is reversed, so StartNode becomes the node
            // the contour just recorded; CreateRevitContour later finds curves by their StartNode.
            if (lastNode == nodes.Last())
                nodes.Reverse();

            resultCurve.StartNode = nodes.First();
            resultCurve.EndNode = nodes.Last();
            resultCurve.Tessellation = new ObservableCollection<int>();
            nodes.ForEach(o => resultCurve.Tessellation.Add(o));
            return resultCurve;
        }

        /// <summary>
        /// Maps each listed Revit AnalyzeAs value to one fixed schema value; a null analytical
        /// model or any value not listed gives UNDEFINED.
        /// </summary>
        protected static Schema.AnalyzeAs GetAnalyzeAs(AnalyticalModel analModel)
        {
            if (analModel != null)
            {
                switch (analModel.GetAnalyzeAs())
                {
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.Gravity:
                        return Schema.AnalyzeAs.SURFACE;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.Slab:
                        return Schema.AnalyzeAs.CONTOUR;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.Hanger:
                        return Schema.AnalyzeAs.BEAM;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.Lateral:
                        return Schema.AnalyzeAs.SECTION_PROPERTY;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.SlabTwoWay:
                        return Schema.AnalyzeAs.MATERIAL_PROPERTY;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.GravityLateral:
                        return Schema.AnalyzeAs.SPRING;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.NotForModel:
                        return Schema.AnalyzeAs.SUPPORT;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.SlabOneWay:
                        return Schema.AnalyzeAs.MEMBRANE;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.SlabOnGrade:
                        return Schema.AnalyzeAs.RIGID_LINK;
                    case Autodesk.Revit.DB.Structure.AnalyzeAs.NotApplicable:
                        return Schema.AnalyzeAs.LOAD_CASE;
                }
            }

            return Schema.AnalyzeAs.UNDEFINED;
        }


        /// <summary>
        /// Checks a curve array to determine if it is a valid floor with a slope structure defining the slab.
        /// An arrow needs to be assigned to the slab symbol to determine the slope value and orientation.
        /// </summary>
        /// <param name="profile">Profile of the Floor to check.</param>
        /// <param name="arrow">An arrow line in the check to determine the slope of the slab.</param>
        /// <param name="slope">The value of the slope of the slab.</param>
        /// <param name="origin">The max highest point of the floor.</param>
        /// <returns>True if the slab is sloped, False otherwise</returns>
        protected bool IsSlopedSlab(ref CurveArray profile, out Line arrow, out double slope, out XYZ origin)
        {
            // The out values stay null, 0 and null whenever the method returns false before a
            // slope is found.
            arrow = null;
            slope = 0;
            origin = null;

            XYZ p1 = null;
            XYZ p2 = null;
            XYZ p3 = null;

            // Fewer than three curves cannot define a plane, so the method returns false and the
            // profile is left unchanged.
            int count6 = profile.Size;
            if (count6 >= 3)
            {
                // Every curve must be a Line, otherwise the method returns false; p1 ends up as
                // the endpoint with the lowest Z (the first one found on ties).
                for (int i = 0; i < count6; i++)
                {
                    Line l = profile[i] as Line;
                    if (l != null)
                    {
                        if (p1 == null)
                            p1 = l.GetEndPoint(0);
                        if (p1.Z > l.GetEndPoint(0).Z)
                            p1 = l.GetEndPoint(0);
                        if (p1.Z > l.GetEndPoint(1).Z)
                            p1 = l.GetEndPoint(1);
                        continue;
                    }

                    return false;
                }

                // Only the first line is examined: p2 becomes its first endpoint that does not
                // coincide with p1, and if both of its ends coincide with p1 the method returns
                // false at the second pass of the loop.
                for (int i = 0; i < count6; i++)
                {
                    Line l = profile[i] as Line;
                    if (l != null)
                    {
                        if (p2 != null)
                            continue;
                        if (!REXGeometry.IsEqual(l.GetEndPoint(0).DistanceTo(p1), 0))
                        {
                            p2 = l.GetEndPoint(0);
                            break;
                        }

                        if (REXGeometry.IsEqual(l.GetEndPoint(1).DistanceTo(p1), 0))
                            continue;
                        p2 = l.GetEndPoint(1);
                        break;
                    }

                    return false;
                }

                if (p1 != null && p2 != null)
                {
                    XYZ normalSlab = null;
                    // Searches the line endpoints for p3 such that p1-p2 and p2-p3 are not
                    // parallel; their cross product is a normal of the plane through the three
                    // points.
                    for (int i = 0; i < count6; i++)
                    {
                        Line l2 = profile[i] as Line;
                        if (p3 == null)
                        {
                            XYZ vector1 = new XYZ(p2.X - p1.X, p2.Y - p1.Y, p2.Z - p1.Z);
                            XYZ ep1 = l2.GetEndPoint(0);
                            XYZ vector2 = new XYZ(ep1.X - p2.X, ep1.Y - p2.Y, ep1.Z - p2.Z);
                            normalSlab = vector1.CrossProduct(vector2);
                            if (!REXGeometry.IsEqual(normalSlab.GetLength(), 0))
                            {
                                p3 = ep1;
                                break;
                            }
                        }

                        if (p3 != null)
                            continue;
                        XYZ vector3 = new XYZ(p2.X - p1.X, p2.Y - p1.Y, p2.Z - p1.Z);
                        XYZ ep2 = l2.GetEndPoint(1);
                        XYZ vector4 = new XYZ(ep2.X - p2.X, ep2.Y - p2.Y, ep2.Z - p2.Z);
                        normalSlab = vector3.CrossProduct(vector4);
                        if (REXGeometry.IsEqual(normalSlab.GetLength(), 0))
                            continue;
                        p3 = ep2;
                        break;
                    }

                    bool createArrow = false;
                    if (p1 != null && p2 != null && p3 != null)
                    {
                        // A slope exists only when p2 or p3 differs in height from p1; a level
                        // profile skips this block and returns false after flattening.
                        if (!REXGeometry.IsEqual(p2.Z, p1.Z) || !REXGeometry.IsEqual(p3.Z, p1.Z))
                        {
                            // The normal is flipped to point upward, so its horizontal part points
                            // down the slope and its negation points up it.
                            if (normalSlab.Z < 0)
                                normalSlab = new XYZ(-normalSlab.X, -normalSlab.Y, -normalSlab.Z);

                            XYZ ip1 = new XYZ(p1.X, p1.Y, p1.Z);
                            // The arrow starts at p1 and runs horizontally opposite to the
                            // normal's horizontal part, i.e. uphill; if that part is too short to
                            // form a line, Line.CreateBound throws and no arrow is reported.
                            XYZ ip2 = new XYZ(p1.X - normalSlab.X, p1.Y - normalSlab.Y, p1.Z);
                            try
                            {
                                createArrow = true;
                                arrow = Line.CreateBound(ip1, ip2);
                            }
                            catch (Revit.Exceptions.ApplicationException)
                            {
                                createArrow = false;
                            }

                            // The slope is the horizontal over the vertical part of the normal,
                            // which equals rise over run of the plane whatever the normal's
                            // length. Example: the plane z = 0.25x gives a normal proportional to
                            // (-0.25, 0, 1), so slope = 0.25.
                            double length = ip1.DistanceTo(ip2);
                            if (createArrow)
                            {
                                double sinus = normalSlab.Z;
                                // A normal whose Z part is below EpsilonDouble makes the method
                                // report false; the slope is still assigned.
                                if (sinus < REXGeometry.EpsilonDouble)
                                    createArrow = false;
                                slope = length/sinus;
                            }

                            origin = p1;
                        }
                    }

                    if (p1 != null)
                    {
                        // The profile is rebuilt with every endpoint moved to p1's height, so the
                        // caller receives a flat profile at the lowest point even when no slope is
                        // reported.
                        CurveArray slabProfile = new CurveArray();
                        XYZ np1 = null;
                        XYZ np2 = null;
                        for (int i = 0; i < count6; i++)
                        {
                            Line l1 = profile[i] as Line;
                            np1 = new XYZ(l1.GetEndPoint(0).X, l1.GetEndPoint(0).Y, p1.Z);
                            np2 = new XYZ(l1.GetEndPoint(1).X, l1.GetEndPoint(1).Y, p1.Z);
                            // Lines that collapse to a point after flattening cannot be created
                            // and are left out of the rebuilt profile.
                            try
                            {
                                var line = Line.CreateBound(np1, np2);
                                slabProfile.Append(line);
                            }
                            catch
                            {
                            }
                        }

                        // Replaces the caller's profile through the ref parameter.
                        profile = slabProfile;
                        return createArrow;
                    }

                    return createArrow;
                }
            }

            return false;
        }

        internal List<Curve> MakeSuperVerticalCurveArray(List<Curve> curves)
        {
            try
            {
                // Endpoints with the extreme X and Y values; they decide which vertical plane the
                // lines are snapped to.
                XYZ maxX = null;
                XYZ maxY = null;
                XYZ minX = null;
                XYZ minY = null;

                // Any curve that is not a Line makes the method return the input list unchanged.
                foreach (Curve item in curves)
                {
                    Line l = item as Line;
                    if (l != null)
                    {
                        if (maxX == null)
                        {
                            XYZ xyz = l.GetEndPoint(0);
                            minY = xyz;
                            minX = xyz;
                            maxY = xyz;
                            maxX = xyz;
                        }

                        for (int j = 0; j < 2; j++)
                        {
                            XYZ endPoint = l.GetEndPoint(j);
                            if (endPoint.X > maxX.X)
                                maxX = endPoint;
                            if (endPoint.Y > maxY.Y)
                                maxY = endPoint;
                            if (endPoint.X < minX.X)
                                minX = endPoint;
                            if (endPoint.Y < minY.Y)
                                minY = endPoint;
                        }

                        continue;
                    }

                    return curves;
                }

                // An empty list leaves maxX null and is returned as is.
                if (maxX != null)
                {
                    var newCurves = new List<Curve>();
                    // When all X (or all Y) values are equal the lines already lie in a plane of
                    // constant X (or Y), and that coordinate is set exactly to the minimum to
                    // remove tolerance noise.
                    bool sameX = REXGeometry.IsEqual(maxX.X, minX.X);
                    bool sameY = REXGeometry.IsEqual(maxY.Y, minY.Y);
                    foreach (Curve curve in curves)
                    {
                        Line l = curve as Line;
                        XYZ start = l.GetEndPoint(0);
                        XYZ end = l.GetEndPoint(1);

                        if (sameX)
                            newCurves.Add(
                                Line.CreateBound(
                                    new XYZ(minX.X, start.Y, start.Z), new XYZ(minX.X, end.Y, end.Z)));
                        else if (sameY)
                            newCurves.Add(
                                Line.CreateBound(
                                    new XYZ(start.X, minY.Y, start.Z), new XYZ(end.X, minY.Y, end.Z)));
                        else
                        {
                            // Otherwise each endpoint is moved onto the vertical plane through the
                            // minimum-X and maximum-X points, using its fraction along X and
                            // keeping Z. Example: with minX at (0,0) and maxX at (10,5), an
                            // endpoint at X = 4 has fraction 0.4 and gets Y = 2.
                            double distStart = (start.X - minX.X)/(maxX.X - minX.X);
                            double distEnd = (end.X - minX.X)/(maxX.X - minX.X);
                            var rampStart = new XYZ(minX.X + (distStart*(maxX.X - minX.X)),
                                                    minX.Y + distStart*(maxX.Y - minX.Y), start.Z);
                            var rampEnd = new XYZ(minX.X + (distEnd*(maxX.X - minX.X)),
                                                  minX.Y + distEnd*(maxX.Y - minX.Y), end.Z);

                            newCurves.Add(Line.CreateBound(rampStart, rampEnd));
                        }
                    }

                    return newCurves;
                }
            }
            catch (Exception exception)
            {
                // Any exception, such as a line that becomes too short to create, is traced and
                // the unchanged input is returned.
                Trace.TraceError(exception.Message);
            }

            return curves;
        }

        /// <summary>
        /// Every line is moved to the Z of the first line's start point; curves that are not lines
        /// are copied unchanged, so arcs keep their own height.
        /// </summary>
        protected CurveArray MakeSuperFlatCurveArray(CurveArray curves)
        {
            var newCurves = new CurveArray();
            double? sameZ = null;
            foreach (Curve item in curves)
            {
                if (item is Line)
                {
                    var line = item as Line;
                    if (sameZ == null)
                        sameZ = line.GetEndPoint(0).Z;

                    XYZ start = line.GetEndPoint(0);
                    XYZ end = line.GetEndPoint(1);

                    newCurves.Append(Line.CreateBound(new XYZ(start.X, start.Y, sameZ.Value), new XYZ(end.X, end.Y, sameZ.Value)));
                }
                else
                {
                    newCurves.Append(item);
                }
            }

            return newCurves;
        }
        /// <summary>
        /// Creates a Revit-CurveArray from an Smx-Contour.
        /// </summary>
        /// <param name="contour">Smx-Contour with all the information.</param>
        /// <param name="smx">Smx-model with all nodes.</param>
        /// <returns></returns>
        protected CurveArray CreateRevitContour(Schema.Contour contour, Schema.SMXModel smx)
        {
            // Curves are keyed by StartNode, matching the orientation CreateSmxContour gives them;
            // ToDictionary throws ArgumentException if two curves share a start node.
            CurveArray curveArray = new CurveArray();
            Dictionary<int, Schema.Curve> dictStCurve = contour.Curves.ToDictionary(c => c.StartNode);
            if (contour.Nodes.Count > 0)
            {

                for (int i = 0; i < contour.Nodes.Count; i++)
                {
                    int node = contour.Nodes[i];
                    // The last node connects back to the first, which closes the loop.
                    int nextNode = (i == contour.Nodes.Count - 1) ? contour.Nodes[0] : contour.Nodes[i + 1];

                    Schema.Curve curve;
                    if (dictStCurve.TryGetValue(node, out curve))
                    {
                        // An arc is rebuilt from its start, end and third node; if Arc.Create
                        // fails, a straight line to the next node is used instead. Other curves
                        // become one line per pair of consecutive tessellation nodes, and nodes
                        // without a curve get a straight line to the next node.
                        if (curve as Schema.CurveArc != null)
                        {
                            Curve arc = AddCurveArc(curve as Schema.CurveArc, smx);
                            if (arc != null)
                                curveArray.Append(arc);
                            else
                                curveArray.Append(AddCurve(node, nextNode, smx));
                        }
                        else
                            AddCurve(curve, smx).ForEach(o => curveArray.Append(o));
                    }
                    else
                        curveArray.Append(AddCurve(node, nextNode, smx));
                }
            }

            return curveArray;
        }

        protected Curve AddCurveArc(Schema.CurveArc smxCurve, Schema.SMXModel smx)
        {
            // Passing true to GetCoordsOfNodeInRevitCS is kept the same for every node conversion
            // in this class.
            var startXYZ = this.RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.StartNode], true);
            var endXYZ = this.RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.EndNode], true);
            var midXYZ = this.RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[smxCurve.Arc3rdNode], true);

            try
            {
                // Arc.Create throws for invalid input such as collinear or coincident points; the
                // exception is swallowed and null is returned so the caller can fall back to a
                // line.
                return Arc.Create(startXYZ, endXYZ, midXYZ);
            }
            catch
            {
            }

            return null;
        }

        protected List<Curve> AddCurve(Schema.Curve smxCurve, Schema.SMXModel smx)
        {
            var revitCurves = new List<Curve>();
            var tessellation = smxCurve.Tessellation.ToList();
            // A tessellation of n nodes gives n - 1 lines; fewer than two nodes give an empty
            // list.
            for (int i = 0; i < tessellation.Count - 1; i++)
            {
                revitCurves.Add(AddCurve(tessellation[i],tessellation[i+1], smx));
            }
            return revitCurves;
        }

        protected Curve AddCurve(int startNode, int endNode, Schema.SMXModel smx)
        {
            // Throws if either node id is absent from NodesById, and Line.CreateBound throws if
            // both nodes map to nearly the same point.
            var start = this.RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[startNode], true);
            var end = this.RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(smx.NodesById[endNode], true);

            return Line.CreateBound(start, end);
        }

        #endregion

        /// <summary>
        /// Gets all elements of requested type from Revit file;
        /// </summary>
        public List<T> GetAllElementsOfType<T>()
        {
            // Each filtered element is cast to T through object, so the result list has the
            // elements' own type.
            return
                RST.Geometry.REXGeometryRvt.FilterElements(this.RevitAccess.RevitDocument, new[] {typeof (T)}).Select(
                    o => (T) (object) o).ToList();
        }

        /// <summary>
        /// Gets node for requested node id;
        /// </summary>
        /// <param name="id">Node id;</param>
        public Schema.Node GetNode(int id)
        {
            // Any failure, including an id missing from NodesById, gives null instead of an
            // exception.
            try
            {
                return RevitExporter.CurrentModelSMX.Data.NodesById[id];
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Generation of the SMX-Model; overriden by derived classes
        /// </summary>
        public virtual void ExportToSMX()
        {
        }

        /// <summary>
        /// Send message that we start transfering elements of some type, or somehow go to the next "highter-level step"
        /// MessageProcessElement messages may follow this method
        /// </summary>
        /// <param name="elementType">this meta-info pass to notification; </param>
        /// <param name="count">Count is the number of elements to transfer,</param>
        protected void MessageStartElementsProcess(Type elementType, int count)
        {
            // Must be called before the per-element messages of a group, because it resets the
            // count and throttling state they use.
            declaredTransferElementsCount = count;
            // Setting the last tick one interval in the past makes the first MessageProcessElement
            // after this call send a message at once.
            curTickValue = Environment.TickCount - PROGRESS_STEP_INTERVAL;
            skippedSteps = 0;

            // Cancellation is checked before anything is sent, so an abort leaves no start message
            // without a matching end.
            if (this.RevitAccess.Observer != null && !this.RevitAccess.Observer.ShouldContinue())
                throw new ExceptionProcessAbort();

            // No start message is sent for an empty group, which MessageEndElementsProcess
            // mirrors.
            if (this.RevitAccess.Observer != null && declaredTransferElementsCount > 0) // there are some elements ...
            {
                ProgressMessage msg = ProgressMessage.MessageStartElementsProcess(
                    elementType, count, MessageOriginContext.REXREVITCONTEXT);

                this.RevitAccess.Observer.Message(msg);
            }
        }

        /// <param name="elementType">this meta-info pass to notification; </param>
        /// <param name="name">
        /// A name of SMX-element that allows user to identify this element 
        /// (in the best case - to navigate in Revit view!)
        /// </param>
        protected void MessageProcessElement(Type elementType, string name)
        {
            if (this.RevitAccess.Observer != null)
            {
                if (!this.RevitAccess.Observer.ShouldContinue())
                    throw new ExceptionProcessAbort();

                // Throttles messages to one per PROGRESS_STEP_INTERVAL milliseconds; calls inside
                // the interval are only counted.
                if (Environment.TickCount < curTickValue + PROGRESS_STEP_INTERVAL)
                {
                    this.skippedSteps++;
                    return; // skip and try to process next element
                }
                curTickValue = Environment.TickCount;
                // The step count reports how many elements this message covers: e.g. after 249
                // skipped calls the next one sends 250.
                this.RevitAccess.Observer.Message(ProgressMessage.MessageProcessElement(elementType, name, this.skippedSteps + 1));
                this.skippedSteps = 0;

            }
        }

        /// <summary>
        /// Send message that we finish transfering of some kind of SMX-elements 
        /// </summary>
        /// <param name="elementType">this meta-info pass to notification; </param>
        protected void MessageEndElementsProcess(Type elementType)
        {
            if (this.RevitAccess.Observer != null)
            {
                if (!this.RevitAccess.Observer.ShouldContinue())
                    throw new ExceptionProcessAbort();

                // Resets the throttling state so the next group starts fresh; the declared count
                // is kept and decides below whether an end message is needed.
                curTickValue = 0;
                skippedSteps = 0;

                // Sverify us if we ever send StartElements message
                // For example, there are no walls in file, we have no materials, so we don't need to send them Start
                // We also don't need to send empty list of abuts 
                if (this.RevitAccess.Observer != null && declaredTransferElementsCount > 0)
                {
                    this.RevitAccess.Observer.Message(ProgressMessage.MessageEndElementsProcess(elementType));
                }
            }
        }

        protected Curve GetAnaliticalModelCurve(Element element)
        {
            // Returns null when the element has no analytical model or when that model is not made
            // of a single curve.
            var analyticalModel = element.GetAnalyticalModel();
            if (analyticalModel == null)
                return null;

            if (!analyticalModel.IsSingleCurve())
                return null;

            return analyticalModel.GetCurve();
        }

        protected string GetValidateName(IList<Element> existingElements, string name)
        {
            // Names are compared exactly and case-sensitively; a free name is returned as is.
            var exsitingNames = new HashSet<string>(existingElements.Select(e => e.Name));
            if (!exsitingNames.Contains(name))
                return name;

            // Tries name1 to name999, so with "Beam" and "Beam1" taken the result is "Beam2".
            for (int curNum = 1; curNum < 1000; curNum++)
            {
                string newName = name + curNum.ToString();
                if (!exsitingNames.Contains(newName))
                    return newName;
            }

            // When all 999 numbered names are taken, a new GUID string is appended instead.
            return name + Guid.NewGuid().ToString();
        }

        protected string GetValidateNameUnderscorePlusNumber(IList<Element> existingElements, string name)
        {
            // Same search as GetValidateName but with an underscore before the number: with "Beam"
            // taken the result is "Beam_1".
            var exsitingNames = new HashSet<string>(existingElements.Select(e => e.Name));
            if (!exsitingNames.Contains(name))
                return name;

            for (int curNum = 1; curNum < 1000; curNum++)
            {
                string newName = name + "_" + curNum.ToString();
                if (!exsitingNames.Contains(newName))
                    return newName;
            }

            return name + Guid.NewGuid().ToString();
        }

        protected virtual void ImportElement<Tsmx>(TransferPlan plan, TransferAction action)
        {
            // Uses the SMX type itself as the base type.
            ImportElement<Tsmx, Tsmx>(plan, action);
        }

        protected virtual void ImportElement<Tsmx, TBase>(TransferPlan plan, TransferAction action)
        {
            try
            {
                ElementId recoveredElementId = null;
                int recoveredId;
                // An update in place is tried only when the action asks for it and the plan's
                // native id of the base entity parses as an integer Revit element id.
                if (action.Kind == Autodesk.SMX.Core.TransferAction.ActionKind.UpdateInPlace &&
                    int.TryParse(plan.getBaseEntityNativeId(action), out recoveredId))
                {
                    recoveredElementId = RevitExternalSmxParams.Int2ElementId(recoveredId);
                }

                var importedElements = plan.getIncomingEntities<Schema.Element>(action);
                bool createIfSingleFailed = true;
                string info = "";
                // If the stored id no longer names an element in the document, creation below runs
                // instead.
                if (recoveredElementId != null)
                {
                    var rvtElement = this.RevitAccess.RevitDocument.GetElement(recoveredElementId);
                    plan.getBaseEntity(action);
                    if (rvtElement != null)
                    {
                        // With several incoming elements for one existing Revit element, nothing
                        // is updated or created. With exactly one, it is updated only when
                        // VerifyExistingElement accepts the element; otherwise a new element is
                        // created.
                        createIfSingleFailed = importedElements.Count() == 1; // several incoming elements stand for the one existing element
                        if (importedElements.Count() == 1 && VerifyExistingElement<Tsmx>(rvtElement))
                        {
                            createIfSingleFailed = false;
                            info = rvtElement.Name;
                            var importedElement = importedElements.Single();
                            //Update Revit element from SMX-model
                            RevitExternalSmxParams.SetSmxRevitId(importedElement, recoveredElementId);
                            this.UpdateRevitElement<Tsmx>(importedElement, rvtElement);
                        }
                    }
                }

                // Creation runs once for each incoming element, each getting its own Revit
                // element.
                if (createIfSingleFailed)
                {
                    //create Revit element for every new SMX-model
                    foreach (var importedElement in importedElements)
                    {
                        bool createInSMXIffailed;
                        var revitElement = CreateNewRevitElement<Tsmx>(importedElement, out createInSMXIffailed);
                        // A successful creation stores the new Revit id; a failed creation that
                        // still must stay in SMX stores the invalid element id, and "..." is shown
                        // as its progress name.
                        if (revitElement != null || createInSMXIffailed)
                        {
                            if (revitElement != null)
                            {
                                RevitExternalSmxParams.SetSmxRevitId(importedElement, revitElement.Id);
                                info = revitElement.Name;
                            }
                            else
                            {
                                RevitExternalSmxParams.SetSmxRevitId(importedElement, new ElementId(ElementId.InvalidElementId.IntegerValue));
                                info = "...";
                            }
                        }
                    }
                }
                // One progress call per action, named after the last element handled; it may throw
                // ExceptionProcessAbort, which the catch below passes to the importer.
                MessageProcessElement(typeof(Tsmx), info);
            }
            catch (Exception exc)
            {
                // Any exception from this action, including a cancellation, is handed to the
                // importer's handler together with the plan and action.
                RevitImporter.HandleImportException(plan, action, exc);
            }
        }

        protected virtual bool VerifyExistingElement<Tsmx>(Element rvtElement)
        {
            // The base accepts every existing element, so a single incoming element always updates
            // it unless a derived tool rejects it.
            return true;
        }

        /// <summary>
        /// Get element by revitId form structure, or create it if not exist
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="TBase"></typeparam>
        /// <param name="revitId"></param>
        /// <param name="importedElement"></param>
        /// <param name="mapElem"></param>
        /// <returns>created (output) or foundelement</returns>
        protected virtual Schema.Element GetExistingElement<T, TBase>(int revitId, Schema.Element importedElement, out IdMapElem mapElem)
        {
            // The map element is not produced here and is always null.
            mapElem = null;

            // Looks up the SMX element linked to the Revit id in the exporter's current model; the
            // result is null when the session returns something that is not a Schema.Element.
            return this.RevitAccess.SessionData.GetElementOfRevitId<T, TBase>(revitId, this.RevitExporter.CurrentModelSMX.Data) as Schema.Element;
        }

        /// <summary>
        /// Creates Revit-element and returns output parameter new SMX-element of the base-type 
        /// with the same id;
        /// </summary>
        /// <param name="importedElement"></param>
        /// <param name="createInSMXIffailed">returned true if Revit global element was not created;
        /// Needed for Revit-template objects. They should not been created in Revit and intrance and they exist in SMX, but link on them depends on property of type,
        /// not on global part of element;
        /// </param>
        protected virtual Element CreateNewRevitElement<T>(Schema.Element importedElement, out bool createInSMXIffailed)
        {
            // The base creates nothing and asks for no SMX-only entry, so ImportElement stores no
            // id unless a derived tool overrides this.
            createInSMXIffailed = false;
            return null;
        }

        protected virtual void UpdateRevitElement<T>(Schema.Element importedElement, Element revitElement)
        {
        }
    }
}
