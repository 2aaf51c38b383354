/*
 * Adapts the double-array geometry routines inherited from REXGeometry to Revit's XYZ and
 * transform types, and adds Revit helpers for element parameters, planar faces, rebar bar types
 * and filtered element queries. Most geometry methods convert each XYZ argument with getDblArray,
 * call the base overload of the same name, and convert the result back with getXYZ or getXYZArray,
 * so the arithmetic itself lives in the base class. The transform helpers treat a null
 * TransformRvt as identity and give the input back. Parameter helpers return 0.0, "", ElementId(0)
 * or false when nothing matches, rather than throwing. All members are static and share no state
 * apart from the constant ABS_EPS.
 */
#region Using directives

using System.Collections.Generic;
using System;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core; 
using Autodesk.SMX.Core.REXCommon;

#endregion

namespace Autodesk.SMX.RvtNewAM.Geometry
{
    /// <summary>
    /// Static facade over REXGeometry: each overload here takes Revit types and forwards to an
    /// inherited array overload, so the two sets can be told apart only by their parameter types.
    /// </summary>
    internal class REXGeometryRvt: REXGeometry
    {
        /// <summary>
        /// Absolute tolerance used by SamePlane when comparing plane offsets returned by GetD; a
        /// difference of 1E-6 or more counts as a different plane.
        /// </summary>
        public const double ABS_EPS = 1E-6;
        public static double GetDistance(XYZ p1, XYZ p2)
        {
            return GetDistance(p1.getDblArray(), p2.getDblArray());
        }
        public static double GetLength(XYZ vector)
        {
            return GetLength(vector.getDblArray());
        }
        public static double AngleBetween(XYZ vector1, XYZ vector2)
        {
            return AngleBetween(vector1.getDblArray(), vector2.getDblArray());
        }
        /// <summary>
        /// Argument order is passed unchanged to the base Subtract, so swapping pEnd and pStart
        /// changes the result.
        /// </summary>
        public static XYZ Subtract(XYZ pEnd, XYZ pStart)
        {
            return Subtract(pEnd.getDblArray(), pStart.getDblArray()).getXYZ();
        }
        public static XYZ Add(XYZ p1, XYZ p2)
        {
            return Add(p1.getDblArray(), p2.getDblArray()).getXYZ();
        }
        public static XYZ Multiply(XYZ vector, double ratio)
        {
            return Multiply(vector.getDblArray(), ratio).getXYZ();
        }

        public static XYZ CrossProduct(XYZ vector1, XYZ vector2)
        {
            return CrossProduct(vector1.getDblArray(), vector2.getDblArray()).getXYZ();
        }
        public static double  DotProduct(XYZ vector1, XYZ vector2)
        {
            return DotProduct(vector1.getDblArray(), vector2.getDblArray());
        }
        public static XYZ GetUnitVector(XYZ vector)
        {
            return GetUnitVector(vector.getDblArray()).getXYZ();
        }
        /// <summary>
        /// The result is built only from origin and normal, so the directions of the in-plane axes
        /// are whatever the base overload picks; callers can rely only on the origin and the plane.
        /// </summary>
        public static TransformRvt GetAnyTransformOfPlane(XYZ origin, XYZ normal)
        {
            return new TransformRvt(GetAnyTransformOfPlane(origin.getDblArray(), normal.getDblArray()));
        }
        /// <summary>
        /// Returns the first planar face, in enumeration order, whose normal has a dot product with
        /// basisZ that IsZero accepts, i.e. a face whose normal is perpendicular to basisZ. Solids
        /// at the top level of the instance geometry are tested directly; for a GeometryInstance
        /// the faces are in symbol coordinates, so basisZ is first rotated into that frame. Faces
        /// found that way keep symbol coordinates, not the instance's placed position. Returns null
        /// when no face qualifies.
        /// </summary>
        public static PlanarFace GetAnyFaceWithNormalOrthogonalToZ(FamilyInstance fi, XYZ basisZ)
        {
            // ComputeReferences makes the returned face carry a Reference, which Revit needs
            // before the face can be used for dimensions or hosting.
            Options opt = new Options();
            opt.DetailLevel = Autodesk.Revit.DB.ViewDetailLevel.Medium;
            opt.ComputeReferences = true;
            GeometryElement geomElement = fi.get_Geometry(opt);
            XYZ zVec = basisZ.Clone();
            
            foreach (GeometryObject gObj1 in geomElement)
            {
                Solid solid = gObj1 as Solid;
                if (null != solid)
                {
                    foreach (Face f in solid.Faces)
                    {
                        PlanarFace pFace = f as PlanarFace;
                        // Faces that are not planar are skipped because only a PlanarFace has a
                        // single FaceNormal to test.
                        if ((null != pFace ) && IsZero(DotProduct(zVec, pFace.FaceNormal)))
                        {
                            return pFace;
                        }
                    }
                }
                else
                {
                    GeometryInstance geomInst = gObj1 as GeometryInstance;
                    if (null != geomInst)
                    {
                        // Copies only the rotation part of the instance transform and zeroes the
                        // origin, so converting zVec to local coordinates rotates it without
                        // shifting it; with the real origin, the direction vector would be offset
                        // by the instance position and the dot test would be meaningless.
                        TransformRvt locTrans = new TransformRvt();
                        locTrans.BasisX = geomInst.Transform.BasisX;
                        locTrans.BasisY = geomInst.Transform.BasisY;
                        locTrans.BasisZ = geomInst.Transform.BasisZ;
                        locTrans.Origin = new XYZ();
                        // For example, an instance rotated only about Z leaves (0,0,1) unchanged,
                        // while a tilted instance gives a different local vector, so the face
                        // chosen matches the instance's world orientation.
                        XYZ normalVector = TransformSinglePt2Local(zVec, locTrans);
                        // SymbolGeometry can be null, and enumerating it without this check would
                        // throw.
                        if (geomInst.SymbolGeometry != null)
                        {
                            foreach (GeometryObject gObj2 in geomInst.SymbolGeometry)
                            {
                                solid = gObj2 as Solid;
                                if (null != solid)
                                {
                                    foreach (Face f in solid.Faces)
                                    {
                                        PlanarFace pFace = f as PlanarFace;
                                        if ((null != pFace) && IsZero(DotProduct(normalVector, pFace.FaceNormal)))
                                        {
                                            return pFace;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Uses global Z, so the face found has a horizontal normal, i.e. it is a vertical face of
        /// the instance.
        /// </summary>
        public static PlanarFace GetAnyFaceWithNormalOrthogonalToZ(FamilyInstance fi)
        {
            return GetAnyFaceWithNormalOrthogonalToZ(fi, new XYZ(0, 0, 1));
        }
        /// <summary>
        /// With a null transform the points come back untransformed in a new XYZArray built from
        /// the list.
        /// </summary>
        public static XYZArray TransformManyPt2Global(IList<XYZ> points, TransformRvt transform)
        {
            if (transform == null)
                return new XYZArray(points);
            return TransformManyPt2Global(points.getDblArray(),transform.GetTransformDbl()).getXYZArray();
         }
        /// <summary>
        /// With a null transform the same XYZ instance is returned, not a copy.
        /// </summary>
        public static XYZ TransformSinglePt2Global(XYZ point, TransformRvt transform)
        {
            if (transform == null)
                return point;
            return TransformSinglePt2Global(point.getDblArray(),transform.GetTransformDbl()).getXYZ();
        }
        public static XYZArray TransformManyPt2Local(IList<XYZ> points, TransformRvt transform)
        {
            if(transform == null)
                return new XYZArray(points);
            return TransformManyPt2Local(points.getDblArray(),transform.GetTransformDbl()).getXYZArray();
        }
        public static XYZ TransformSinglePt2Local(XYZ point, TransformRvt transform)
        {
            if (transform == null)
                return point;
            return TransformSinglePt2Local(point.getDblArray(),transform.GetTransformDbl()).getXYZ();
        }
        /// <summary>
        /// Direction vectors have their own base overload, separate from the point overloads above;
        /// a null transform returns the argument itself.
        /// </summary>
        public static XYZ TransformVector2Global(XYZ vector, TransformRvt transform)
        {
                        
            if (transform == null)
                return vector;
            else
            {
                return TransformVector2Global(vector.getDblArray(), transform.GetTransformDbl()).getXYZ();
            }
        }
        public static XYZ TransformVector2Local(XYZ vector, TransformRvt transform)
        {
                        
            if (transform == null)
                return vector;
            else
            {
                return TransformVector2Local(vector.getDblArray(),transform.GetTransformDbl()).getXYZ();
            }
        }

        public static XYZArray RotateXYAntiClockwiseManyPoints(IList<XYZ> points, double angle)
        {
            return RotateXYAntiClockwiseManyPoints(points.getDblArray(), angle).getXYZArray();
         }
        public static XYZArray RotateXYClockwiseManyPoints(IList<XYZ> points, double angle)
        {
            return RotateXYClockwiseManyPoints(points.getDblArray(),angle).getXYZArray();
          }
        public static XYZ RotateXYAntiClockwise(XYZ point, double angle)
        {
            return RotateXYAntiClockwise(point.getDblArray(), angle).getXYZ();
        }
        public static XYZ RotateXYClockwise(XYZ point, double angle)
        {
            return RotateXYClockwise(point.getDblArray(),angle).getXYZ();
       
        }
        /// <summary>
        /// Overload with an explicit centre of rotation; the other RotateXY methods take no centre
        /// argument.
        /// </summary>
        public static XYZ RotateXYClockwise(XYZ pt, XYZ center, double angle)
        {
            
            return RotateXYClockwise(pt.getDblArray(), center.getDblArray(), angle).getXYZ();
        }
        public static double AngleBetweenX(XYZ pt1, XYZ pt2)
        {
            return AngleBetweenX(pt1.getDblArray(),pt2.getDblArray());
        }
        /// <summary>
        /// The base overload can return null; that null is passed through instead of converted, so
        /// callers must check it.
        /// </summary>
        public static XYZArray GetBoundaryBox(IList<XYZ> section)
        {
            double[] boundPts = GetBoundaryBox(section.getDblArray());
            if (boundPts != null)
            {
                return boundPts.getXYZArray();
            }
            else
                return null;
        }
        /// <summary>
        /// Forwards to the base OrientPointOnFace; the int returned is the base method's code,
        /// unchanged.
        /// </summary>
        public static int OrientFreePtOnFace(XYZ pt1, XYZ pt2, XYZ pt3, XYZ pt)
        {
            return OrientPointOnFace(pt1.getDblArray(), pt2.getDblArray(), pt3.getDblArray(), pt.getDblArray());
        
        }
        /// <summary>
        /// The out point stays null when no intersection is reported; p is converted only on
        /// success, so its contents on failure are never read.
        /// </summary>
        public static bool IsIntersectionLine2D(XYZ pt11, XYZ pt12, XYZ pt21, XYZ pt22, bool check, out XYZ pt)
        {
            pt = null;
            double[] p;
            bool retval = IsIntersectionLine2D(pt11.getDblArray(), pt12.getDblArray(), pt21.getDblArray(), pt22.getDblArray(), check, out p);
            if (retval)
            {
                pt = p.getXYZ();
            }
            return retval;
        }

        /// <summary>
        /// Same as the overload above, but passes two separate check flags to the base method.
        /// </summary>
        public static bool IsIntersectionLine2D(XYZ pt11, XYZ pt12, XYZ pt21, XYZ pt22, bool check1, bool check2, out XYZ pt)
        {
            pt = null;
            double[] p;
            bool retval = IsIntersectionLine2D(pt11.getDblArray(), pt12.getDblArray(), pt21.getDblArray(), pt22.getDblArray(), check1,check2, out p);
            if (retval)
            {
                pt = p.getXYZ();
            }
            return retval;
        }
        /// <summary>
        /// computes the intersection on one line if one exists.
        /// </summary>
        /// <param name="pt11">segment one point one</param>
        /// <param name="pt12">segment one point two</param>
        /// <param name="pt21">segment two point one</param>
        /// <param name="pt22">segment two point two</param>
        /// <param name="check">if true the distance between the intersection has to be between the points</param>
        /// <param name="pt">the resulting intersection pt.</param>
        public static bool IsIntersectionLine3D(XYZ pt11, XYZ pt12, XYZ pt21, XYZ pt22, bool check, out XYZ pt)
        {
            pt = null;
            double[] p;

            // As with the 2D overloads, the out point is converted only when the base call returns
            // true, and is null otherwise.
            bool retval = IsIntersectionLine3D(pt11.getDblArray(), pt12.getDblArray(), pt21.getDblArray(), pt22.getDblArray(), check, out p);
            if (retval)
            {
                pt = p.getXYZ();
            }
            return retval;
                      
        }
        /// <summary>
        /// checks whether a point lies on the line.
        /// </summary>
        ///  <param name="pt1Line">point one of the line</param>
        /// <param name="pt2Line">point two of the line</param>
        /// <param name="pt">a point that might be on the line</param>
        /// <returns>True if the point lies on the line</returns>
        public static bool IsPointOnLine(XYZ pt1Line, XYZ pt2Line, XYZ pt)
        {
            return IsPointOnLine(pt1Line.getDblArray(), pt2Line.getDblArray(), pt.getDblArray());
       }
        public static bool PerpendicularVectors(XYZ vector1, XYZ vector2)
        {
            return PerpendicularVectors(vector1.getDblArray(), vector2.getDblArray());
        }
        public static XYZ CrossProductFace(XYZ pt1, XYZ pt2, XYZ pt3)
        {
            return CrossProductFace(pt1.getDblArray(), pt2.getDblArray(),pt3.getDblArray()).getXYZ();
        }
        public static double GetD(XYZ pt, XYZ normal)
        {
            return GetD(pt.getDblArray(), normal.getDblArray());
        }
        /// <summary>
        /// Compute the intersection of a plane and a line
        /// </summary>
        /// <returns>found intersection point. if no intersection is computed result in null</returns>
        public static XYZ IntersectionFaceAndLine(XYZ pt1Plane, XYZ pt2Plane, XYZ pt3Plane, XYZ pt1Line, XYZ pt2Line)
        {
            return IntersectionFaceAndLine(pt1Plane.getDblArray(),pt2Plane.getDblArray(),pt3Plane.getDblArray(),pt1Line.getDblArray(),pt2Line.getDblArray()).getXYZ();
        }
        public static XYZ IntersectionFaceAndLine(XYZ origin, XYZ normal, XYZ pt1Line, XYZ pt2Line)
        {
                return IntersectionFaceAndLine(origin.getDblArray(), normal.getDblArray(),pt1Line.getDblArray(),pt2Line.getDblArray()).getXYZ();
        }
      public static bool PointsAreAlmostEqual(XYZ pt1, XYZ pt2)
        {
            return PointsAreAlmostEqual(pt1.getDblArray(),pt2.getDblArray());
        }
        /// <summary>
        /// Returns the base method's integer result as is, not a bool like IsPointOnLine.
        /// </summary>
        public static int IsPointOnLineXY(XYZ pt1Line, XYZ pt2Line, XYZ pt)
        {
            return IsPointOnLineXY(pt1Line.getDblArray(), pt2Line.getDblArray(), pt.getDblArray());
         }
        public static bool InsideObjectXY(IList<XYZ> polyline, XYZ pt)
        {
            return InsideObjectXY(polyline.getDblArray(),pt.getDblArray());
        }
       public static bool IsClockwiseOrientation(IList<XYZ> polyline)
        {
            return IsClockwiseOrientation(polyline.getDblArray());
        }
        public static int OrientationXY(IList<XYZ> polyline)
        {
            return OrientationXY(polyline.getDblArray());
        }
        
        public static double GetRelativeDistance(XYZ pt1Line, XYZ pt2Line, XYZ pt)
        {
            return GetRelativeDistance(pt1Line.getDblArray(), pt2Line.getDblArray(), pt.getDblArray());
        }
        public static XYZ GetRelativePoint(XYZ pt1Line, XYZ pt2Line, double ratio)
        {
            return GetRelativePoint(pt1Line.getDblArray(), pt2Line.getDblArray(), ratio).getXYZ();
        }
        /// <summary>
        /// Normalizes the old plane's normal, then requires NewPlane.Origin, Origin+XVec and
        /// Origin+YVec to have the same GetD offset as OldPlane.Origin within ABS_EPS. Three points
        /// are tested so that a new plane that crosses the old one at its origin but is tilted
        /// still fails. Only points are compared, so planes with opposite normals can still count
        /// as the same plane.
        /// </summary>
        public static bool SamePlane(Plane NewPlane, Plane OldPlane)
        {
            XYZ normal = OldPlane.Normal.Normalize();
            double dist = GetD(OldPlane.Origin, normal);
            // The comparison is >= ABS_EPS, so a difference of exactly 1E-6 already fails.
            if (Math.Abs(dist - GetD(NewPlane.Origin, normal)) >= ABS_EPS)
            {
                return false;
            }
            if (Math.Abs(dist - GetD(NewPlane.Origin + NewPlane.XVec, normal)) >= ABS_EPS)
            {
                return false;
            }
            if (Math.Abs(dist - GetD(NewPlane.Origin + NewPlane.YVec, normal)) >= ABS_EPS)
            {
                return false;
            }
            return true;
        }

        public static bool CalculateCircle2D(XYZ pt1, XYZ pt2, XYZ pt3, out XYZ center, out double radius)
        {
            // This array is replaced by the out argument of the base call; it is not read.
            double[] cent = new double[3];
            if (CalculateCircle2D(pt1.getDblArray(), pt2.getDblArray(), pt3.getDblArray(), out cent, out radius))
            {
                center = cent.getXYZ();
                return true;
            }
            // On failure the centre is set to the origin and radius keeps whatever value the base
            // method assigned.
            center = new XYZ();
            return false;
        }
        public static double GetRadius(IList<XYZ> points)
        {
            return GetRadius(points.getDblArray());
        }
        public static double GetAngleSection(IList<XYZ> points)
        {
            return GetAngleSection(points.getDblArray());
        }

        /// <summary>
        /// indexOut and side are passed by ref straight to the base overload, which alone decides
        /// their values.
        /// </summary>
        public static double GetAngleSection(IList<XYZ> points, ref int indexOut, ref int side)
        {
            return GetAngleSection(points.getDblArray(), ref indexOut, ref side);
        }


        /// <summary>
        /// Returns the AsDouble value of the first parameter whose definition name equals
        /// parameterName with case-sensitive string equality. Revit gives that value in internal
        /// units. A null element or no match gives 0.0, which callers cannot tell apart from a
        /// parameter that really holds zero.
        /// </summary>
        public static double GetParameterDbl(Element element, string parameterName)
        {
            
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        return x.AsDouble();
                    }
                }
            }
            return 0.0;
        }

        /// <summary>
        /// Looks the parameter up by built-in id instead of scanning names; missing element or
        /// parameter gives 0.0.
        /// </summary>
        public static double GetParameterDbl(Element element, BuiltInParameter parameterName)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    return par.AsDouble();
                }
            }
            return 0.0;
        }

        /// <summary>
        /// Same name search as GetParameterDbl, returning AsString of the first match, or "" when
        /// the element is null or nothing matches.
        /// </summary>
        public static string GetParameterStr(Element element, string parameterName)
        {
            
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        return x.AsString();
                    }
                }
            }
            return "";
        }
        public static string GetParameterStr(Element element, BuiltInParameter parameterName)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    return par.AsString();
                }

            }
            return "";
        }
        /// <summary>
        /// First name match wins; when nothing matches, a new ElementId(0) is returned, so callers
        /// must compare against that value to detect absence.
        /// </summary>
        public static ElementId GetParameterId(Element element, string parameterName)
        {
           
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        return x.AsElementId();
                    }
                }
            }
            return new ElementId(0);
        }
        public static ElementId GetParameterId(Element element, BuiltInParameter parameterName)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    return par.AsElementId();
                }

            }
            return new ElementId(0);
            
        }
        /// <summary>
        /// Scans for parameters named parameterName, skips read-only matches and sets the first
        /// writable one. A later writable duplicate can therefore be set when an earlier one is
        /// read-only. Returns true once Set is called, whatever Set itself returns; false for a
        /// null element or when no writable match exists. Revit only allows Set inside an open
        /// transaction.
        /// </summary>
        public static bool SetParameter(Element element, string parameterName, double val)
        {
            
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        if (!x.IsReadOnly)
                        {
                            x.Set(val);
                            return true;
                        }
                    }
                }
            }
            return false;
        }
       
        /// <summary>
        /// Integer version of the name-based setter, with the same search and the same return
        /// rules.
        /// </summary>
        public static bool SetParameter(Element element, string parameterName, int val)
        {
         
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        if (!x.IsReadOnly)
                        {
                            x.Set(val);
                            return true;
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// String version of the name-based setter, with the same first-writable-match rule.
        /// </summary>
        public static bool SetParameter(Element element, string parameterName, string val)
        {
            if (element != null)
            {
                foreach (Parameter x in element.Parameters)
                {
                    if (x.Definition.Name == parameterName)
                    {
                        if (!x.IsReadOnly)
                        {
                            x.Set(val);
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Sets the material id on the first parameter whose data type equals parType and returns
        /// Set's own result. Unlike the public overloads it checks neither a null element nor
        /// IsReadOnly, so element must not be null. Returns false when no parameter has that data
        /// type.
        /// </summary>
        static bool SetParameter(Element element, ForgeTypeId parType, Material mat)
        {
            System.Collections.IEnumerator ie = element.Parameters.GetEnumerator();
            ie.Reset();
            while (ie.MoveNext())
            {
                Parameter par = ie.Current as Parameter;
                if (par.Definition.GetDataType() == parType)
                {
                    return par.Set(mat.Id);
                }
            }
            return false;
        }

        /// <summary>
        /// Built-in overloads: get_Parameter gives at most one parameter, and true means it
        /// existed, was writable and Set was called.
        /// </summary>
        public static bool SetParameter(Element element, BuiltInParameter parameterName, double val)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    if (!par.IsReadOnly)
                    {
                        par.Set(val);
                        return true;
                    }
                }

            }
            return false;
        }

        public static bool SetParameter(Element element, BuiltInParameter parameterName, int val)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    if (!par.IsReadOnly)
                    {
                        par.Set(val);
                        return true;
                    }
                }

            }
            return false;
        }

        public static bool SetParameter(Element element, BuiltInParameter parameterName, string val)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    if (!par.IsReadOnly)
                    {
                        par.Set(val);
                        return true;
                    }
                }

            }
            return false;
        }
        /// <summary>
        /// ElementId variant of the built-in setter, following the same checks as the double, int
        /// and string ones.
        /// </summary>
        public static bool SetParameter(Element element, BuiltInParameter parameterName, ElementId val)
        {
            if (element != null)
            {
                Parameter par = element.get_Parameter(parameterName);
                if (par != null)
                {
                    if (!par.IsReadOnly)
                    {
                        par.Set(val);
                        return true;
                    }
                }

            }
            return false;
        }
        

        /// <summary>
        /// Accepts a FamilySymbol directly, or a FamilyInstance resolved to its Symbol, and reads
        /// FAMILY_STRUCT_MATERIAL_TYPE from the owning Family. The stored integer is cast to
        /// StructuralMaterialType; any other element type, or a missing parameter, gives Undefined.
        /// </summary>
        public static StructuralMaterialType GetFamilyMaterial(Element element)
        {
            // get Element
            FamilySymbol element1 = element as FamilySymbol;
            if (element1 == null)
            {
                FamilyInstance familyInstance = element as FamilyInstance;
                if (familyInstance != null)
                {
                    element1 = familyInstance.Symbol;
                }
            }
            if (element1 != null)
            {
                Parameter para = element1.Family.get_Parameter(BuiltInParameter.FAMILY_STRUCT_MATERIAL_TYPE);
                if (para != null)
                {
                    return (StructuralMaterialType)para.AsInteger();
                }
            }
            return StructuralMaterialType.Undefined;
        }
        /// <summary>
        /// Returns the element itself when it already is a RebarBarType; otherwise it searches the
        /// document by the element's id. rebarType must not be null, because its Id is read on that
        /// path.
        /// </summary>
        public static RebarBarType CastRebarBarType(Element rebarType, Document doc)
        {
            RebarBarType barType = rebarType as RebarBarType;
            if (barType != null)
            {
                return barType;
            }
            else
            {
                return CastRebarBarType(rebarType.Id, doc);
            }
        }
        /// <summary>
        /// Scans every RebarBarType in the document and compares the numeric Id values. Returns the
        /// first match or null; the cost grows with the number of bar types in the document.
        /// </summary>
        static RebarBarType CastRebarBarType(ElementId rebarType, Document doc)
        {

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.OfClass(typeof(RebarBarType));
            
            foreach (Element element in collector.ToElements())
            {
                if (element is RebarBarType && element.Id.Value == rebarType.Value)
                {
                    return element as RebarBarType;
                }
            }
            return null;
        }
        /// <summary>
        /// Tries the rebar's type id first through doc.GetElement; when that is not a RebarBarType
        /// it falls back to the id in REBAR_ELEM_BAR_TYPE. Returns null if neither gives a bar
        /// type.
        /// </summary>
        public static RebarBarType GetRebarBarType(Autodesk.Revit.DB.Structure.Rebar rebar, Document doc)
        {
            RebarBarType barType = doc.GetElement(rebar.GetTypeId()) as RebarBarType;
            if (barType != null)
            {
                return barType;
            }
            else
            {
                Parameter para = rebar.get_Parameter(BuiltInParameter.REBAR_ELEM_BAR_TYPE);
                if (para != null)
                {
                    ElementId id = para.AsElementId();
                    if (id != null)
                    {
                        return CastRebarBarType(id, doc);
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Builds one ElementClassFilter per type and joins them with a LogicalOrFilter, so an
        /// element is returned when it is of any of the given classes.
        /// </summary>
        public static IList<Element> FilterElements(Document doc, params System.Type[] types)
        {
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            IList<ElementFilter> filters = new List<ElementFilter>();
            foreach (System.Type type in types)
            {
                filters.Add(new ElementClassFilter(type));
            }
            LogicalOrFilter lOrFilter = new LogicalOrFilter(filters);
            return collector.WherePasses(lOrFilter).ToElements();
        }
        /// <summary>
        /// Collects FamilySymbols in the given category and groups them by family name; for
        /// example, three types of one family give a single key whose list holds three symbols.
        /// </summary>
        public static Dictionary<string, List<FamilySymbol>> FindFamilyTypes(Document doc, Autodesk.Revit.DB.BuiltInCategory cat)
        {
            return new FilteredElementCollector(doc).WherePasses(
              new ElementClassFilter(typeof(FamilySymbol))).
              WherePasses(new ElementCategoryFilter(cat)).
              Cast<FamilySymbol>().
              GroupBy(e => e.Family.Name).
              ToDictionary(e => e.Key, e => e.ToList());
        }
        /// <summary>
        /// Category counterpart of the type-based FilterElements: an element is returned when it
        /// belongs to any of the given categories.
        /// </summary>
        public static IList<Element> FilterElements(Document doc, params Autodesk.Revit.DB.BuiltInCategory[] categories)
        {
            FilteredElementCollector collector = new FilteredElementCollector(doc);
            IList<ElementFilter> filters = new List<ElementFilter>();
            foreach (Autodesk.Revit.DB.BuiltInCategory cat in categories)
            {
                filters.Add(new ElementCategoryFilter(cat));
            }
            LogicalOrFilter lOrFilter = new LogicalOrFilter(filters);
            return collector.WherePasses(lOrFilter).ToElements();
        }
        /// <summary>
        /// These four converters expose the conversion extension methods as plain static calls.
        /// </summary>
        public static XYZArray DoubleArrayToXYZArray(double[] array)
        {
            return array.getXYZArray();
        }
        public static double[] XYZArrayToDoubleArray(IList<XYZ> list)
        {
            return list.getDblArray();
        }

        public static XYZ DoubleToXYZ(double[] pt)
        {
            return (pt.getXYZ());
        }
        public static double[] XYZToDouble(XYZ pt)
        {
            return (pt.getDblArray());
        }


       
        /// <summary>
        /// Returns the base method's integer code for the direction from point1 to point2
        /// unchanged.
        /// </summary>
        public static int GetLineDirection(XYZ point1, XYZ point2)
        {
            return GetLineDirection(point1.getDblArray(), point2.getDblArray());
        }

        /// <summary>
        /// Copies the points one by one, keeping their order; an empty list gives an empty result.
        /// </summary>
        public static List<REXxyz> REXxyzArrayConvert(IList<XYZ> array)
        {
            List<REXxyz> result = new List<REXxyz>();
            for (int i = 0; i < array.Count; i++)
            {
                REXxyz pt = REXxyzConvert(array[i]);
                result.Add(pt);
            }
            return result;
        }

        /// <summary>
        /// Reverse conversion of the method above, producing an XYZArray in the same order.
        /// </summary>
        public static XYZArray REXxyzArrayConvert(List<REXxyz> array)
        {
            XYZArray result = new XYZArray();
            for (int i = 0; i < array.Count; i++)
            {
                XYZ pt = REXxyzConvert(array[i]);
                result.Add(pt);
            }
            return result;
        }

        /// <summary>
        /// Copies X, Y and Z into a new REXxyz; coordinates are not scaled or converted.
        /// </summary>
        public static REXxyz REXxyzConvert(XYZ pt)
        {
            return new REXxyz() { x = pt.X, y = pt.Y, z = pt.Z };
        }

        public static XYZ REXxyzConvert(REXxyz pt)
        {
           return new XYZ(pt.x, pt.y, pt.z);
        }
    }
}
