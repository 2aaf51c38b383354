/*
 * Wraps one Revit element as triangles in global coordinates plus two bounding boxes, and uses
 * them to tell which other wrapped elements touch or lie near it. The constructor tessellates the
 * element's solids, takes the global box from those triangles, picks a local frame for the element
 * and measures the local box in that frame. If requested, it widens both boxes with the analytical
 * curves. The neighbour queries read the shared BoundBoxes list, which this code never fills, so
 * it must be populated before they are called. Candidates from that list are then narrowed by
 * triangle–triangle tests or by an enlarged local box.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.SMX.RvtNewAM.Geometry
{
    /// <summary>
    /// Holds the tessellated geometry and boxes of one element; instances are compared by
    /// reference, since Equals is not overridden here.
    /// </summary>
    internal class REXBoundBoxRevitElement
    {
        #region >> getters and setters
        /// <summary>
        /// True once the constructor found triangles or added an analytical box; an element with
        /// neither still has boxes built from no points.
        /// </summary>
        public bool IsOK { get; set; }

        /// <summary>
        /// Triangles in global model coordinates, built once in the constructor; the intersection
        /// tests read them as they are.
        /// </summary>
        internal List<REXTriangle> Triangles { get; set; }

        public ElementId Id { get; set; }

        public Element GetElement(Document doc) => doc.GetElement(Id);

        public string Name { get; private set; }

        /// <summary>
        /// Axis-aligned box of Triangles in global coordinates, widened by the analytical curves
        /// when they were used.
        /// </summary>
        public BoundingBoxREXxyz GlobalBoundBox { get; set; }

        /// <summary>
        /// Box of the same triangles expressed in the TransformationObject frame, so it follows the
        /// element's own orientation.
        /// </summary>
        public BoundingBoxREXxyz LocalBoundBox { get; set; }

        /// <summary>
        /// Local frame of the element, chosen by GetTransformation; LocalBoundBox and the
        /// bounding-box neighbour test both depend on it.
        /// </summary>
        public TransformREXxyz TransformationObject { get; set; }

        /// <summary>
        /// Boxes shared with other elements; GetPotentialNeighbors casts each entry to
        /// REXBoundBoxExtended, so entries of any other type throw during that loop.
        /// </summary>
        public List<BoundingBoxREXxyz> BoundBoxes { get; set; }
        #endregion

        /// <summary>
        /// Builds from the physical geometry only, without analytical curves.
        /// </summary>
        public REXBoundBoxRevitElement(Element el, ViewDetailLevel detLevel) : this(el, false, detLevel) { }

        public REXBoundBoxRevitElement(Element el, bool analyticalModel, ViewDetailLevel detLevel)
        {
            this.IsOK = false;
            this.BoundBoxes = new List<BoundingBoxREXxyz>();

            this.Id = el.Id;
            // Order matters: the global box needs the triangles, and the local box needs both the
            // triangles and the transformation computed on the next line.
            this.Triangles = BuildGeometry(el, detLevel);
            this.GlobalBoundBox = GetBoundingBox(this.Triangles);
            this.TransformationObject = GetTransformation(el, detLevel);
            this.LocalBoundBox = GetBoundingBox(this.Triangles, this.TransformationObject);

            bool analyticalBox = false;
            // The analytical boxes are merged into the existing boxes in place; any exception from
            // the analytical API is swallowed, so the element is still built from its triangles.
            if (analyticalModel)
            {
                try
                {
                    IList<Curve> anCurves = GetAnalyticalCurves(el);
                    if (anCurves != null && anCurves.Count > 0)
                    {
                        BoundingBoxREXxyz addBoundBoxG = GetBoundingBox(anCurves, null);
                        BoundingBoxREXxyz addBoundBoxL = GetBoundingBox(anCurves, this.TransformationObject);
                        // Both boxes must exist before either is merged, so the global and local
                        // boxes are widened together or not at all.
                        if (addBoundBoxG != null && addBoundBoxL != null)
                        {
                            this.GlobalBoundBox.AddBoundingBox(addBoundBoxG);
                            this.LocalBoundBox.AddBoundingBox(addBoundBoxL);
                            analyticalBox = true;
                        }
                    }
                }
                catch { }
            }

            this.Name = el.Name;
            // An element with no solid faces still counts as valid when its analytical curves gave
            // a box.
            this.IsOK = this.Triangles.Count > 0 || analyticalBox;
        }

        /// <summary>
        /// Collects every other element that shares at least one box with this one, without any
        /// geometric check.
        /// </summary>
        public List<REXBoundBoxRevitElement> GetPotentialNeighbors()
        {
            List<REXBoundBoxRevitElement> list = new List<REXBoundBoxRevitElement>();
            foreach (REXBoundBoxExtended bb in this.BoundBoxes)
            {
                foreach (REXBoundBoxRevitElement el in bb.Elements)
                {
                    // Skips this element by its id value and drops repeats, since one neighbour
                    // can sit in several shared boxes.
                    if (el.Id.Value != this.Id.Value && !list.Contains(el))
                    {
                        list.Add(el);
                    }
                }
            }
            return list;
        }

        public List<ElementId> GetPotentialNeighborsIds()
        {
            List<REXBoundBoxRevitElement> list = this.GetPotentialNeighbors();
            return this.GetElementIds(list);
        }

        /// <summary>
        /// Narrows the potential neighbours to those whose triangles actually intersect this
        /// element's triangles.
        /// </summary>
        public List<REXBoundBoxRevitElement> GetDetailedNeighbors()
        {
            List<REXBoundBoxRevitElement> list = this.GetPotentialNeighbors();
            // Walks backwards so RemoveAt does not shift the entries that are still to be checked.
            for (int i = list.Count - 1; i >= 0; i--)
            {
                if (!this.IntersectDetailed(list[i]))
                {
                    list.RemoveAt(i);
                }
            }
            return list;
        }

        public List<ElementId> GetDetailedNeighborsIds()
        {
            List<REXBoundBoxRevitElement> list = this.GetDetailedNeighbors();
            return this.GetElementIds(list);
        }

        /// <summary>
        /// Returns all neighbors that also have intersections with this element. This method is NOT exact but
        /// only returns roughly all found intersections
        /// </summary>
        /// <returns>A list of correctly identified neighbors. Neighbors that intersect with this element outside
        /// of a roughly given distance will not be returned.</returns>
        public List<REXBoundBoxRevitElement> GetBoundingBoxNeighbors(BoundBoxAnalysisSetting settings)
        {
            // A neighbour is kept if any of its vertices falls inside the enlarged local box, or
            // if any of its triangles crosses the box's twelve surface triangles; the second test
            // catches neighbours that pass through the box without a vertex inside.
            List<REXBoundBoxRevitElement> neighbors = GetPotentialNeighbors();
            // For example, a local X range of 0 to 2 with LeftEpsilon and RightEpsilon of 0.5
            // becomes -0.5 to 2.5; the box stays in local coordinates.
            BoundingBoxREXxyz boundBox = EnlargeBoundingBox(this.LocalBoundBox, settings);
            List<REXTriangle> triangles = TriangulateBoundBox(boundBox);
            // The surface triangles are moved to global coordinates so they can be compared with
            // the neighbours' global triangles.
            TransformGeometry2Global(triangles, this.TransformationObject);

            for (int i = neighbors.Count - 1; i >= 0; i--)
            {

                if (!IsGeometryInsideBoundBox(neighbors[i].Triangles, boundBox, this.TransformationObject, 1e-07)
                    && !IntersectDetailed(neighbors[i], triangles))
                {
                    neighbors.RemoveAt(i);
                }
            }

            return neighbors;
        }

        public List<ElementId> GetBoundingBoxNeighborsIds(BoundBoxAnalysisSetting settings)
        {
            List<REXBoundBoxRevitElement> list = this.GetBoundingBoxNeighbors(settings);
            return this.GetElementIds(list);
        }

        /// <summary>
        /// Stops at the first vertex inside the box; an empty triangle list gives false.
        /// </summary>
        private bool IsGeometryInsideBoundBox(List<REXTriangle> geometry, BoundingBoxREXxyz boundBox, TransformREXxyz trans, double epsilon)
        {
            foreach (REXTriangle tri in geometry)
            {
                for (int i = 0; i < 3; i++)
                {
                    if (IsPointInsideBoundBox(tri.Points[i], boundBox, trans, epsilon)) { return true; }
                }
            }

            return false;
        }

        /// <summary>
        /// Moves a global point into the local frame before the box test, because the box is
        /// expressed in that frame.
        /// </summary>
        private bool IsPointInsideBoundBox(REXxyz pt, BoundingBoxREXxyz boundBox, TransformREXxyz trans, double epsilon)
        {
            REXxyz convPt = REXGeometry.TransformSinglePt2Local(pt, trans);
            return IsPointInsideBoundBox(convPt, boundBox, epsilon);
        }

        /// <summary>
        /// The epsilon widens the box on every side, so with Min.x = 0 and epsilon 1e-07 a point at
        /// x = -5e-08 still counts as inside.
        /// </summary>
        private bool IsPointInsideBoundBox(REXxyz pt, BoundingBoxREXxyz boundBox, double epsilon)
        {
            if (boundBox.Min.x - epsilon > pt.x || boundBox.Min.y - epsilon > pt.y || boundBox.Min.z - epsilon > pt.z) { return false; }
            if (boundBox.Max.x + epsilon < pt.x || boundBox.Max.y + epsilon < pt.y || boundBox.Max.z + epsilon < pt.z) { return false; }
            return true;
        }

        private static BoundingBoxREXxyz GetBoundingBox(List<REXTriangle> triangles)
        {
            return GetBoundingBox(triangles, null);
        }

        /// <summary>
        /// With a null transform the box is global; otherwise each triangle is added in the frame
        /// of trans. With no triangles the new, empty box is returned as it is.
        /// </summary>
        private static BoundingBoxREXxyz GetBoundingBox(List<REXTriangle> triangles, TransformREXxyz trans)
        {
            BoundingBoxREXxyz boundBox = new BoundingBoxREXxyz();
            foreach (REXTriangle tri in triangles)
            {
                if (trans == null)
                {
                    tri.Add2BoundingBox(boundBox);
                }
                else
                {
                    tri.AddToLocalBoundingBox(boundBox, trans);
                }
            }

            return boundBox;
        }

        /// <summary>The analytical curves of an element: a member's curve or a panel's outline.</summary>
        private static IList<Curve> GetAnalyticalCurves(Element el)
        {
            if (el is AnalyticalMember member)
                return new List<Curve> { member.GetCurve() };
            // The outer contour is a CurveLoop, which is enumerable, so ToList turns it into the
            // curve list used for the box.
            if (el is AnalyticalPanel panel)
                return panel.GetOuterContour().ToList();
            return null;
        }

        /// <summary>
        /// Joins the box of each tessellated curve; the points go into the frame of trans when it
        /// is given.
        /// </summary>
        private static BoundingBoxREXxyz GetBoundingBox(IList<Curve> curves, TransformREXxyz trans)
        {
            BoundingBoxREXxyz boundBox = new BoundingBoxREXxyz();
            foreach (Curve curve in curves)
            {
                boundBox.AddBoundingBox(GetBoundingBox(curve, trans));
            }
            return boundBox;
        }

        /// <summary>
        /// Uses the tessellation points, so a curved segment is bounded by its sampled points
        /// rather than by its exact extreme values.
        /// </summary>
        private static BoundingBoxREXxyz GetBoundingBox(Curve curve, TransformREXxyz trans)
        {
            BoundingBoxREXxyz boundBox = new BoundingBoxREXxyz();
            foreach (XYZ point in curve.Tessellate())
            {
                REXxyz pt = new REXxyz(point.X, point.Y, point.Z);
                if (trans != null)
                {
                    pt = REXGeometry.TransformSinglePt2Local(pt, trans);
                }
                boundBox.AddPoint(pt);
            }

            return boundBox;
        }

        /// <summary>
        /// Box of a single point, moved into the local frame when trans is given.
        /// </summary>
        private static BoundingBoxREXxyz GetBoundingBox(XYZ pt, TransformREXxyz trans)
        {
            BoundingBoxREXxyz boundBox = new BoundingBoxREXxyz();
            REXxyz convPt = new REXxyz(pt.X, pt.Y, pt.Z);
            if (trans != null)
            {
                convPt = REXGeometry.TransformSinglePt2Local(convPt, trans);
            }
            boundBox.AddPoint(convPt);

            return boundBox;
        }

        /// <summary>
        /// The offsets are applied to a new box filled from the argument rather than to the
        /// argument itself, so LocalBoundBox is left alone. Left and right act on X, back and front
        /// on Y, and bottom and top on Z.
        /// </summary>
        private static BoundingBoxREXxyz EnlargeBoundingBox(BoundingBoxREXxyz boundBox, BoundBoxAnalysisSetting settings)
        {
            BoundingBoxREXxyz newBoundBox = new BoundingBoxREXxyz();
            newBoundBox.AddBoundingBox(boundBox);
            newBoundBox.Min.x -= settings.LeftEpsilon;
            newBoundBox.Min.y -= settings.BackEpsilon;
            newBoundBox.Min.z -= settings.BottomEpsilon;
            newBoundBox.Max.x += settings.RightEpsilon;
            newBoundBox.Max.y += settings.FrontEpsilon;
            newBoundBox.Max.z += settings.TopEpsilon;

            return newBoundBox;
        }

        /// <summary>
        /// Turns a box into twelve triangles, two for each of its six faces, so that
        /// box-versus-geometry checks can reuse the triangle intersection test.
        /// </summary>
        private static List<REXTriangle> TriangulateBoundBox(BoundingBoxREXxyz boundBox)
        {
            List<REXTriangle> triangles = new List<REXTriangle>();

            double xMin = boundBox.Min.x;
            double yMin = boundBox.Min.y;
            double zMin = boundBox.Min.z;
            double xMax = boundBox.Max.x;
            double yMax = boundBox.Max.y;
            double zMax = boundBox.Max.z;

            // A to D are the bottom corners at zMin, running counterclockwise from (xMin, yMin); E
            // to H are the top corners above them in the same order.
            REXxyz A = new REXxyz(xMin, yMin, zMin);
            REXxyz B = new REXxyz(xMax, yMin, zMin);
            REXxyz C = new REXxyz(xMax, yMax, zMin);
            REXxyz D = new REXxyz(xMin, yMax, zMin);
            REXxyz E = new REXxyz(xMin, yMin, zMax);
            REXxyz F = new REXxyz(xMax, yMin, zMax);
            REXxyz G = new REXxyz(xMax, yMax, zMax);
            REXxyz H = new REXxyz(xMin, yMax, zMax);

            // The pairs in order cover the faces at yMin, xMax, yMax, xMin, zMin and zMax. Each
            // corner is passed as a new REXxyz, so no two triangles share a point object.
            triangles.Add(new REXTriangle(new REXxyz(A), new REXxyz(B), new REXxyz(E)));
            triangles.Add(new REXTriangle(new REXxyz(B), new REXxyz(F), new REXxyz(E)));
            triangles.Add(new REXTriangle(new REXxyz(B), new REXxyz(C), new REXxyz(F)));
            triangles.Add(new REXTriangle(new REXxyz(C), new REXxyz(G), new REXxyz(F)));
            triangles.Add(new REXTriangle(new REXxyz(C), new REXxyz(D), new REXxyz(H)));
            triangles.Add(new REXTriangle(new REXxyz(C), new REXxyz(G), new REXxyz(H)));
            triangles.Add(new REXTriangle(new REXxyz(A), new REXxyz(D), new REXxyz(E)));
            triangles.Add(new REXTriangle(new REXxyz(D), new REXxyz(H), new REXxyz(E)));
            triangles.Add(new REXTriangle(new REXxyz(A), new REXxyz(B), new REXxyz(D)));
            triangles.Add(new REXTriangle(new REXxyz(B), new REXxyz(C), new REXxyz(D)));
            triangles.Add(new REXTriangle(new REXxyz(E), new REXxyz(F), new REXxyz(H)));
            triangles.Add(new REXTriangle(new REXxyz(F), new REXxyz(G), new REXxyz(H)));

            return triangles;
        }

        /// <summary>
        /// Family instances use their own instance transform and walls use their location line.
        /// Every other element derives a frame from its largest face.
        /// </summary>
        private static TransformREXxyz GetTransformation(Element element, ViewDetailLevel detLevel)
        {
            if (element is FamilyInstance fI)
            {
                return GetFamilyInstanceTransformation(fI, detLevel);
            }
            if (element is Wall wall)
            {
                return GetWallTransformation(wall, detLevel);
            }

            return GetGeometryTransformation(element, detLevel);
        }

        /// <summary>
        /// Builds the frame from the largest solid face. X runs along the first edge of its first
        /// loop, and the origin is that edge's start point. When no face is found, the new
        /// transformation is returned without changes.
        /// </summary>
        private static TransformREXxyz GetGeometryTransformation(Element element, ViewDetailLevel detLevel)
        {
            TransformREXxyz trans = new TransformREXxyz();

            // instTrans is set only when the largest face came from a family symbol, whose
            // geometry is in symbol coordinates.
            Face face = GetLargestFace(element.get_Geometry(new Options() { DetailLevel = detLevel }), out TransformREXxyz instTrans);

            if (face != null)
            {
                // The normal is taken at parameter (0, 0) of the face.
                REXxyz normal = GetXYZ(face.ComputeNormal(new UV())).GetUnitVector();
                REXxyz vectorX = null;
                if (instTrans != null)
                {
                    // The normal is a direction, so it is transformed like a point and then has
                    // the transformed origin subtracted, which leaves only the rotation.
                    normal = REXGeometry.TransformSinglePt2Global(normal, instTrans).Subtract(instTrans.Origin).GetUnitVector();
                }

                // Only the first edge of the first loop is used; the two breaks leave both loops
                // after it.
                foreach (EdgeArray eArray in face.EdgeLoops)
                {
                    foreach (Edge edge in eArray)
                    {
                        Curve curve = edge.AsCurve();
                        REXxyz p1 = GetXYZ(curve.GetEndPoint(0));
                        REXxyz p2 = GetXYZ(curve.GetEndPoint(1));
                        if (instTrans != null)
                        {
                            p1 = REXGeometry.TransformSinglePt2Global(p1, instTrans);
                            p2 = REXGeometry.TransformSinglePt2Global(p2, instTrans);
                        }

                        vectorX = p2.Subtract(p1).GetUnitVector();
                        trans.Origin = new REXxyz(p1);
                        break;
                    }
                    break;
                }

                // When the face normal is parallel to the default BasisZ, Z is kept and only X and
                // Y are set, with Y = Z × X. For a planar face the edge lies in the face, so X is
                // perpendicular to Z.
                if (REXGeometry.IsEqual(Math.Abs(trans.BasisZ.DotProduct(normal)), 1))
                {
                    if (vectorX != null)
                    {
                        trans.BasisX = vectorX;
                        trans.BasisY = trans.BasisZ.CrossProduct(trans.BasisX);
                    }
                    else
                    {
                        trans.BasisX = new REXxyz(1, 0, 0);
                        trans.BasisY = new REXxyz(0, 1, 0);
                    }
                }
                else if (vectorX != null)
                {
                    // In this branch the face normal becomes the local Y axis, and Z is the cross
                    // product of the edge direction and that normal.
                    trans.BasisX = vectorX;
                    trans.BasisY = normal;
                    trans.BasisZ = trans.BasisX.CrossProduct(trans.BasisY);
                }
                else
                {
                    // This case is reached only when the face had no edge; the plane's frame is
                    // then taken from the normal alone.
                    TransformREXxyz anyTrans = REXGeometry.GetAnyTransformOfPlane(new REXxyz(), normal);
                    trans.BasisX = anyTrans.BasisX;
                    trans.BasisY = anyTrans.BasisY;
                    trans.BasisZ = anyTrans.BasisZ;

                }
            }

            return trans;
        }

        /// <summary>
        /// Falls back to the largest-face frame when Revit returns no instance transform.
        /// </summary>
        private static TransformREXxyz GetFamilyInstanceTransformation(FamilyInstance element, ViewDetailLevel detLevel)
        {
            Transform trans = element.GetTransform();
            if (trans == null)
            {
                return GetGeometryTransformation(element, detLevel);
            }
            else
            {
                return ConvertTransformRex(trans);
            }
        }

        private static TransformREXxyz GetWallTransformation(Wall element, ViewDetailLevel detLevel)
        {
            return GetLocationLineTransformation(element, detLevel);
        }

        /// <summary>
        /// X points from the start to the end of the location curve; for an arc this is the chord.
        /// With X = (1, 0, 0) and reference (0, 0, 1), Y = (0, 1, 0) and Z = (0, 0, 1).
        /// </summary>
        private static TransformREXxyz GetLocationLineTransformation(Element element, ViewDetailLevel detLevel)
        {
            LocationCurve lC = element.Location as LocationCurve;
            TransformREXxyz trans = null;
            if (lC != null)
            {
                REXxyz pt1 = REXGeometryRvt.REXxyzConvert(lC.Curve.GetEndPoint(0));
                REXxyz dir = REXGeometryRvt.REXxyzConvert(lC.Curve.GetEndPoint(1)).Subtract(pt1).GetUnitVector();
                REXxyz dirZ = new REXxyz(0, 0, 1);

                // A vertical location line would make the cross product with the Z axis vanish, so
                // the Y axis serves as the reference instead.
                if (REXGeometry.IsEqual(Math.Abs(dir.DotProduct(dirZ)), 1))
                {
                    dirZ = new REXxyz(0, 1, 0);
                }
                // Y is built first from the reference and X, and Z is then rebuilt from X and Y,
                // so Z is perpendicular to both.
                REXxyz dirY = dirZ.CrossProduct(dir);
                dirZ = dir.CrossProduct(dirY);

                trans = new TransformREXxyz();
                trans.BasisX = dir;
                trans.BasisY = dirY;
                trans.BasisZ = dirZ;
                trans.Origin = pt1;
            }

            if (trans == null)
            {
                return GetGeometryTransformation(element, detLevel);
            }
            else { return trans; }
        }

        /// <summary>
        /// Builds a frame on a horizontal plane through the location point, and falls back to the
        /// face frame when the element has no point location.
        /// </summary>
        private static TransformREXxyz GetLocationPoinTransformation(Element element, ViewDetailLevel detLevel)
        {
            LocationPoint lP = element.Location as LocationPoint;
            TransformREXxyz trans = null;
            if (lP != null)
            {
                trans = REXGeometry.GetAnyTransformOfPlane(REXGeometryRvt.REXxyzConvert(lP.Point), new REXxyz(0, 0, 1));
            }

            if (trans == null)
            {
                return GetGeometryTransformation(element, detLevel);
            }
            else { return trans; }
        }

        /// <summary>
        /// Returns triangles in global coordinates. For a family instance this includes the
        /// triangles of each subcomponent, appended through the same method.
        /// </summary>
        private static List<REXTriangle> BuildGeometry(Element element, ViewDetailLevel detLevel)
        {
            Options opt = new Options { DetailLevel = detLevel };
            GeometryElement geomElement = null;
            TransformREXxyz transform = null;

            FamilyInstance fI = element as FamilyInstance;
            if (fI != null)
            {
                // The original geometry is in family coordinates, so the instance transform is
                // kept and applied once the triangles are built.
                geomElement = fI.GetOriginalGeometry(opt);
                transform = ConvertTransformRex(fI.GetTransform());
            }
            else
            {
                geomElement = element.get_Geometry(opt);
            }

            // No geometry yields an empty list, which the constructor then treats as having no
            // triangles.
            if (geomElement == null) { return new List<REXTriangle>(); }
            List<REXTriangle> triangles = BuildGeometry(geomElement);
            // ConvertTransformRex always returns an object, so for a family instance this step
            // always runs, even when GetTransform gave null.
            if (transform != null) { TransformGeometry2Global(triangles, transform); }

            if (fI != null)
            {
                foreach (ElementId id in fI.GetSubComponentIds())
                {
                    List<REXTriangle> subComp = BuildGeometry(element.Document.GetElement(id), detLevel);
                    triangles.AddRange(subComp);
                }
            }

            return triangles;
        }

        /// <summary>
        /// Reads solids at the top level and solids one level down inside a geometry instance;
        /// other geometry objects and deeper nesting are not read.
        /// </summary>
        private static List<REXTriangle> BuildGeometry(GeometryElement geometryElement)
        {
            List<REXTriangle> triangles = new List<REXTriangle>();

            if (geometryElement != null)
            {
                foreach (GeometryObject geomObj in geometryElement)
                {
                    Solid solid = geomObj as Solid;
                    //the instance geometry may be the slolid itself...
                    if(null != solid)
                    {
                        foreach (Face face in solid.Faces)
                        {
                            Mesh mesh = face.Triangulate();
                            if (mesh != null)
                            {
                                for (int i = 0; i < mesh.NumTriangles; i++)
                                {
                                    MeshTriangle meshTri = mesh.get_Triangle(i);
                                    REXxyz pt1 = GetXYZ(meshTri.get_Vertex(0));
                                    REXxyz pt2 = GetXYZ(meshTri.get_Vertex(1));
                                    REXxyz pt3 = GetXYZ(meshTri.get_Vertex(2));

                                    triangles.Add(new REXTriangle(pt1, pt2, pt3));
                                }
                            }
                        }
                    }
                    else
                    {
                        //...or the geomery instance contains the solid
                        GeometryInstance geomInst = geomObj as GeometryInstance;

                        if (null != geomInst && geomInst.SymbolGeometry != null)
                        {
                            foreach (GeometryObject geomObj2 in geomInst.SymbolGeometry)
                            {
                                solid = geomObj2 as Solid;
                                if (solid != null)
                                {
                                    foreach (Face face in solid.Faces)
                                    {
                                        Mesh mesh = face.Triangulate();
                                        if (mesh != null)
                                        {
                                            // Symbol geometry is in symbol coordinates, so the
                                            // mesh is moved by the instance transform before its
                                            // triangles are read.
                                            mesh = mesh.get_Transformed(geomInst.Transform);
                                        }
                                        if (mesh != null)
                                        {
                                            for (int i = 0; i < mesh.NumTriangles; i++)
                                            {
                                                MeshTriangle meshTri = mesh.get_Triangle(i);
                                                REXxyz pt1 = GetXYZ(meshTri.get_Vertex(0));
                                                REXxyz pt2 = GetXYZ(meshTri.get_Vertex(1));
                                                REXxyz pt3 = GetXYZ(meshTri.get_Vertex(2));

                                                triangles.Add(new REXTriangle(pt1, pt2, pt3));
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return triangles;
        }

        /// <summary>
        /// Replaces each triangle's points in place with their global position; a null transform
        /// leaves the list as it was.
        /// </summary>
        private static void TransformGeometry2Global(List<REXTriangle> triangles, TransformREXxyz trans)
        {
            if (trans != null)
            {
                foreach (REXTriangle tri in triangles)
                {
                    for (int i = 0; i < tri.Points.Length; i++)
                    {
                        tri.Points[i] = REXGeometry.TransformSinglePt2Global(tri.Points[i], trans);
                    }
                }
            }
        }

        #region >> Helpers
        /// <summary>
        /// Keeps the order of the input list.
        /// </summary>
        private List<ElementId> GetElementIds(List<REXBoundBoxRevitElement> elements)
        {
            List<ElementId> list = new List<ElementId>();
            foreach (REXBoundBoxRevitElement el in elements)
            {
                list.Add(el.Id);
            }
            return list;
        }

        private static REXxyz GetXYZ(XYZ pt)
        {
            return new REXxyz(pt.X, pt.Y, pt.Z);
        }

        /// <summary>
        /// A null transform yields a new TransformRvt with its properties left unset.
        /// </summary>
        private static TransformRvt ConvertTransformRvt(Transform transform)
        {
            TransformRvt trans = new TransformRvt();
            if (transform != null)
            {
                trans.BasisX = transform.BasisX;
                trans.BasisY = transform.BasisY;
                trans.BasisZ = transform.BasisZ;
                trans.Origin = transform.Origin;
            }

            return trans;
        }

        /// <summary>
        /// Copies each basis vector and the origin into new REXxyz values; a null input yields a
        /// new TransformREXxyz with no values copied in.
        /// </summary>
        private static TransformREXxyz ConvertTransformRex(Transform transform)
        {
            TransformREXxyz trans = new TransformREXxyz();
            if (transform != null)
            {
                trans.BasisX = new REXxyz(transform.BasisX.X, transform.BasisX.Y, transform.BasisX.Z);
                trans.BasisY = new REXxyz(transform.BasisY.X, transform.BasisY.Y, transform.BasisY.Z);
                trans.BasisZ = new REXxyz(transform.BasisZ.X, transform.BasisZ.Y, transform.BasisZ.Z);
                trans.Origin = new REXxyz(transform.Origin.X, transform.Origin.Y, transform.Origin.Z);
            }

            return trans;
        }

        /// <summary>
        /// Only a strictly larger area replaces the current face, so among equal areas the first
        /// one wins and zero-area faces are never chosen. The out transform is set only when the
        /// winner came from a geometry instance.
        /// </summary>
        private static Face GetLargestFace(GeometryElement geometryElement, out TransformREXxyz transform)
        {
            Face myFace = null;
            Transform autoTrans = null;
            transform = null;
            double area = 0.0;
            if (geometryElement != null)
            {
                foreach (GeometryObject geomObj in geometryElement)
                {
                    Solid solid = geomObj as Solid;
                    if (null != solid)
                    {
                        foreach (Face face in solid.Faces)
                        {
                            if (area < face.Area)
                            {
                                area = face.Area;
                                myFace = face;
                                autoTrans = null;
                            }
                        }
                    }
                    else
                    {
                        GeometryInstance geomInst = geomObj as GeometryInstance;

                        if (null != geomInst && geomInst.SymbolGeometry != null)
                        {
                            foreach (GeometryObject geom2 in geomInst.SymbolGeometry)
                            {
                                solid = geom2 as Solid;
                                if (solid != null)
                                {
                                    foreach (Face face in solid.Faces)
                                    {
                                        if (area < face.Area)
                                        {
                                            area = face.Area;
                                            myFace = face;
                                            // Stores the instance transform along with the face,
                                            // and a later top-level winner clears it.
                                            autoTrans = geomInst.Transform;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // Stays null for top-level faces, which GetGeometryTransformation reads as already
            // being in global coordinates.
            if (autoTrans != null)
            {
                transform = ConvertTransformRex(autoTrans);
            }

            return myFace;
        }

        /// <summary>
        /// Tests the segment against every triangle and collects one point for each triangle that
        /// reports a hit, in triangle order.
        /// </summary>
        public List<REXxyz> GetIntersectionsWithLine(REXxyz pt1, REXxyz pt2)
        {
            List<REXxyz> intersPts = new List<REXxyz>();
            foreach (REXTriangle tri in this.Triangles)
            {
                if (tri.LineIntersect(pt1, pt2, out REXxyz pt))
                {
                    intersPts.Add(pt);
                }
            }

            return intersPts;
        }

        /// <summary>
        /// Tests this element's own global triangles against the other element's triangles.
        /// </summary>
        private bool IntersectDetailed(REXBoundBoxRevitElement elem)
        {
            return IntersectDetailed(elem, this.Triangles);
        }

        /// <summary>
        /// Compares every pair of triangles and returns on the first hit, so the cost is the
        /// product of the two triangle counts when nothing intersects.
        /// </summary>
        private static bool IntersectDetailed(REXBoundBoxRevitElement elem, List<REXTriangle> triangles)
        {
            foreach (REXTriangle tri in triangles)
            {
                foreach (REXTriangle tri2 in elem.Triangles)
                {
                    if (tri.TriangleIntersect(tri2))
                    {
                        return true;
                    }
                }
            }

            return false;
        }
        #endregion
    }
}
