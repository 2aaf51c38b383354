/*
 * Moves structural supports between a Revit document and an SMX model in both directions. Export
 * sorts boundary conditions into point, line and area kinds and adds supports derived from
 * footings when enabled. Each one either updates an SMX support found through the session id maps
 * or creates and registers a new one, and earlier supports left unmatched are removed at the end.
 * Import filters a transfer plan's create and update actions per support table and passes them to
 * the base class, which calls back into the overrides here. New Revit boundary conditions attach
 * to analytical references of nearby bars or panels, with a footing as fallback for point
 * supports.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Geometry;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RST.Geometry;
using Autodesk.SMX.RST.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Element = Autodesk.Revit.DB.Element;
using Curve = Autodesk.Revit.DB.Curve;
using Panel = Autodesk.SMX.Core.Schema.Panel;
using EUnitType = Autodesk.REX.Framework.EUnitType;

namespace Autodesk.SMX.RST.ElementUtils
{
    /// <summary>
    /// Export and import tool for supports. The three deletion sets below are rebuilt at the start
    /// of each ExportToSMX call and only carry meaning during that call.
    /// </summary>
    public class RevitSupports : RevitBaseTool
    {
        public RevitSupports(RevitAccess revitAccess) : base(revitAccess)
        {
        }

        /// <summary>
        /// Ids of SMX point supports present before the current export. AddPointSupport takes out
        /// each support it reuses, and whatever is still here after the export methods run is
        /// removed from the model.
        /// </summary>
        private HashSet<int> _pointSupportsToDelete;
        /// <summary>
        /// Same bookkeeping for line supports; AddLineSupport takes out each id it reuses.
        /// </summary>
        private HashSet<int> _lineSupportsToDelete;
        /// <summary>
        /// Same bookkeeping for area supports; AddAreaSupport takes out each id it reuses.
        /// </summary>
        private HashSet<int> _areaSupportsToDelete;

        /// <summary>
        /// Runs only when boundary-condition export is enabled in the settings. The deletion sets
        /// must be filled before the three export calls, because the Add helpers remove reused ids
        /// from them. The removal calls must come last, otherwise supports that are about to be
        /// matched and updated would be deleted first.
        /// </summary>
        public override void ExportToSMX()
        {
            if (!RevitExporter.Settings.ExportBoundaryConditions)
                return;

            // Candidates come only from the elements chosen for export: boundary conditions,
            // family instances whose structural type is Footing, and wall foundations. The three
            // queries are lazy and run only when the export methods enumerate them.
            ICollection<Element> allElements = RevitExporter.Elements2Export.Values;
            IEnumerable<BoundaryConditions> boundryConditions = from e in allElements where e is BoundaryConditions select (BoundaryConditions)e;
            IEnumerable<FamilyInstance> footingsSpread = from e in allElements where e is FamilyInstance && ((FamilyInstance)e).StructuralType == StructuralType.Footing select (FamilyInstance)e;
            IEnumerable<Element> footingsCont = from e in allElements where e is WallFoundation select e;

            List<BoundaryConditions> pointSupports = new List<BoundaryConditions>();//Point
            List<BoundaryConditions> lineSupports = new List<BoundaryConditions>();//Line
            List<BoundaryConditions> areaSupports = new List<BoundaryConditions>();//Area
            //Old supports
            _pointSupportsToDelete = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.PointSupports.Select(p => p.Id));
            _lineSupportsToDelete = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.LineSupports.Select(p => p.Id));
            _areaSupportsToDelete = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.AreaSupports.Select(p => p.Id));

            foreach (BoundaryConditions bc in boundryConditions)
            {
                // The type parameter decides the list: 0 point, 1 line, 2 area. A boundary
                // condition with any other value is silently left out of the export.
                int type = bc.get_Parameter(BuiltInParameter.BOUNDARY_CONDITIONS_TYPE).AsInteger();
                switch (type)
                {
                    //Point BC: type 0
                    case (0):
                        pointSupports.Add(bc);
                        break;
                    //Line BC: type 1
                    case (1):
                        lineSupports.Add(bc);
                        break;
                    //Area BC: type 2
                    case (2):
                        areaSupports.Add(bc);
                        break;
                }
            }

            // When footings are not to be exported as supports, the footing queries are swapped
            // for empty lists, so the export methods below still run and only handle native
            // boundary conditions.
            if (!RevitExporter.Settings.ExportFootingsAsBoundaryConditions)
            {
                footingsSpread = new List<FamilyInstance>();
                footingsCont = new List<Element>();
            }
            
            // All three kinds are always exported in this order, even when a list is empty, so the
            // progress messages for each kind are still sent.
            ExportPointSupports(pointSupports, footingsSpread);
            ExportLineSupports(lineSupports, footingsCont);
            ExportAreaSupports(areaSupports);

            // Every id left in the sets belonged to a support that no exported element matched in
            // this run.
            RevitExporter.CurrentModelSMX.Data.RemovePointSupports(_pointSupportsToDelete);
            RevitExporter.CurrentModelSMX.Data.RemoveLineSupports(_lineSupportsToDelete);
            RevitExporter.CurrentModelSMX.Data.RemoveAreaSupports(_areaSupportsToDelete);
        }

        /// <summary>
        /// Reports progress for each area boundary condition and hands it to AddSupportAreaBC. The
        /// progress total is the number of area boundary conditions only.
        /// </summary>
        private void ExportAreaSupports(List<BoundaryConditions> areaSupports)
        {
            MessageStartElementsProcess(typeof(AreaSupport), areaSupports.Count);
            foreach (BoundaryConditions areaBC in areaSupports)
            {
                MessageProcessElement(typeof(AreaSupport), areaBC.Name);
                AddSupportAreaBC(areaBC);
            }
            MessageEndElementsProcess(typeof(AreaSupport));
        }

        /// <summary>
        /// The progress total counts line boundary conditions plus continuous footings. A footing
        /// without an analytical model is still reported but produces no support.
        /// </summary>
        private void ExportLineSupports(List<BoundaryConditions> lineSupports, IEnumerable<Element> footingCont)
        {
            MessageStartElementsProcess(typeof(LineSupport), lineSupports.Count + footingCont.Count());
            foreach (BoundaryConditions lineBC in lineSupports)
            {
                MessageProcessElement(typeof(LineSupport), lineBC.Name);
                AddSupportLineBC(lineBC);
            }
            foreach (Element elem in footingCont)
            {
                MessageProcessElement(typeof(LineSupport), elem.Name);
                // AddContinousFootingSupport checks the analytical model again, so this test only
                // avoids the call.
                if (elem.GetAnalyticalModel() != null)
                {
                    AddContinousFootingSupport(elem as WallFoundation);
                }
            }
            MessageEndElementsProcess(typeof(LineSupport));
        }

        /// <summary>
        /// Native point boundary conditions are handled first, then spread footings, with one
        /// progress total covering both lists.
        /// </summary>
        private void ExportPointSupports(List<BoundaryConditions> pointSupports, IEnumerable<FamilyInstance> footingsSpread)
        {
            MessageStartElementsProcess(typeof(PointSupport), pointSupports.Count + footingsSpread.Count());
            foreach (BoundaryConditions pointBC in pointSupports)
            {
                MessageProcessElement(typeof(PointSupport), pointBC.Name);
                AddSupportPointBC(pointBC);
            }


            foreach (FamilyInstance structuralFooting in footingsSpread)
            {
                MessageProcessElement(typeof(PointSupport), structuralFooting.Name);
                // A footing nested in another family (non-null SuperComponent) or without an
                // analytical model is reported in the progress but gets no support.
                if (structuralFooting.SuperComponent == null && structuralFooting.GetAnalyticalModel() != null)
                {
                    AddSpreadFootingSupport(structuralFooting);
                }
            }
            MessageEndElementsProcess(typeof(PointSupport));
        }

        /// <summary>
        /// Get existent pointSupport in the current model
        /// </summary>
        /// <param name="elementId">Revit id of the support element</param>
        /// <param name="connectedElementId">Revit id of the supported element, or -1</param>
        /// <param name="elem">Output id map entry of the found point support (can be null)</param>
        /// <returns>The point support, or null</returns>
        private PointSupport GetPointSupport(int elementId, int connectedElementId, out IdMapElem elem)
        {
            // Looks up the SMX point supports mapped to the Revit element and returns the first
            // that fits. With a supported element id above -1, the candidate must carry that same
            // supported id. With -1, only a candidate without a supported id qualifies. Example: a
            // footing mapped to supports tagged with elements 101 and 205, searched with 205,
            // returns the second; searched with -1 it returns null.
            elem = null;
            if (RevitAccess.SessionData.PointSupportsIdMap.ByNativeId.ContainsKey(elementId))
            {
                IEnumerable<IdMapElem> pointSprtImpElmIds = RevitAccess.SessionData.PointSupportsIdMap.ByNativeId[elementId];
                if (pointSprtImpElmIds != null)
                {
                    foreach (IdMapElem pointSprtImpElmId in pointSprtImpElmIds)
                    {
                        // The map stores only SMX ids, so each entry is resolved to the support
                        // object in the current model before its tag is read.
                        PointSupport pointSprt = RevitExporter.CurrentModelSMX.Data.PointSupportsById[pointSprtImpElmId.SmxId];

                        int? structuralSupportId = pointSprt.GetSmxSupportedRevitId();

                        if (connectedElementId > -1)
                        {
                            //search with structuralSupportId
                            if (!structuralSupportId.HasValue || connectedElementId != structuralSupportId.Value) 
                                continue;
                            elem = pointSprtImpElmId;
                            return pointSprt;
                        }
                        else //search with elementId
                        {
                            // For the untagged search a tagged candidate is skipped and the loop
                            // continues with the next entry.
                            if (!structuralSupportId.HasValue) //point support without supported element
                            {
                                elem = pointSprtImpElmId;
                                return pointSprt;
                            }
                        }
                    }
                }
            }
            return null;
        }


        /// <summary>
        /// Reuses the point support matched by GetPointSupport or creates one. Footing-derived
        /// supports pass -1 as the type id. In both branches the Revit id and the selection state
        /// are written last, so they always reflect the element of this call.
        /// </summary>
        private void AddPointSupport(int pointSupportType, int node, Element element, Element connectedElement, BoundaryConditionOrigin origin)
        {
            IdMapElem pointSupportDB;
            // -1 stands for no supported element and steers GetPointSupport to the untagged match.
            int connectedElementId = connectedElement != null ? connectedElement.Id.IntegerValue : -1;
            PointSupport pointSupport = GetPointSupport(element.Id.IntegerValue, connectedElementId, out pointSupportDB);
            PointSupport modifiedPointSupport = null;

            if (pointSupport != null)
            {
                //Modification of the existing point support
                modifiedPointSupport = pointSupport as PointSupport;
                modifiedPointSupport.PointSupportTypeId = pointSupportType;
                modifiedPointSupport.Node = node;
                modifiedPointSupport.Origin = origin;
                
                // Taking the id out of the deletion set keeps this reused support alive when
                // ExportToSMX removes leftovers.
                _pointSupportsToDelete.Remove(modifiedPointSupport.Id);
            }
            else
            {
                //Create new point support
                modifiedPointSupport = RevitExporter.CurrentModelSMX.Data.AddPointSupport(pointSupportType, node, origin);
                if (connectedElement != null)
                {
                    // The supported-element tag is written only at creation. A reused support was
                    // matched on that same tag, or on its absence, so it needs no rewrite.
                    modifiedPointSupport.SetSmxSupportedRevitId(connectedElement.Id);
                }
                // Registering under the Revit element id lets GetPointSupport find this support on
                // the next export.
                RevitAccess.SessionData.AddPointSupport(element.Id.IntegerValue, modifiedPointSupport);
            }

            modifiedPointSupport.SetSmxRevitId(element.Id);
            modifiedPointSupport.Selected = RevitAccess.IsSelected(element, true);
        }

        /// <summary>
        /// Overload for supports that come from a single curve. Index 0 makes the support match the
        /// untagged or zero-tagged entries in GetLineSupport.
        /// </summary>
        private void AddLineSupport(int pointSupportType, IEnumerable<int> nodes, Element element, BoundaryConditionOrigin origin)
        {
            AddLineSupport(pointSupportType, nodes, element, origin, 0);
        }

        /// <summary>
        /// Creates or updates the line support for one curve of the element. A reused support keeps
        /// its id but gets its type, nodes and origin replaced, and it leaves the deletion set.
        /// </summary>
        private void AddLineSupport(int pointSupportType, IEnumerable<int> nodes, Element element, BoundaryConditionOrigin origin, int curveIndex)
        {
            // A null entry list means nothing is mapped to this element yet, so a new support is
            // created and registered without a lookup.
            IEnumerable<IdMapElem> lineIds = RevitExporter.SessionData.LineSupportsIdMap.ByNativeId[element.Id.IntegerValue];
            LineSupport lineSupport = null;
            if (lineIds == null)
            {
                lineSupport = RevitExporter.CurrentModelSMX.Data.AddLineSupport(pointSupportType, nodes, origin);
                RevitAccess.SessionData.AddLineSupport(element.Id.IntegerValue, lineSupport);
            }
            else
            {
                IdMapElem lineSupportDB;
                lineSupport = GetLineSupport(element.Id.IntegerValue, curveIndex, out lineSupportDB);

                // The element has mapped supports, but none for this curve index, so another
                // support is added under the same element id.
                if (lineSupport == null)
                {
                    lineSupport = RevitExporter.CurrentModelSMX.Data.AddLineSupport(pointSupportType, nodes, origin);
                    RevitAccess.SessionData.AddLineSupport(element.Id.IntegerValue, lineSupport);
                }
                else
                {
                    //Modification of the existing line support
                    lineSupport.LineSupportTypeId = pointSupportType;
                    // The node list is cleared and refilled in the given order, so the stored
                    // order follows the current tessellation.
                    lineSupport.Nodes.Clear();
                    foreach (int id in nodes)
                    {
                        lineSupport.Nodes.Add(id);
                    }
                    lineSupport.Origin = origin;
                    _lineSupportsToDelete.Remove(lineSupport.Id);
                }
            }
            lineSupport.SetSmxRevitId(element.Id);
            lineSupport.Selected = RevitAccess.IsSelected(element, true);
            // The curve tag is written only for indices above 0. Example: a continuous footing
            // with three analytical curves gives supports tagged none, 1 and 2. On the next export
            // index 0 matches the untagged one, and indices 1 and 2 match their tags.
            if (curveIndex > 0)
            {
                lineSupport.SetSmxRevitCurveId(curveIndex);
            }
        }


        /// <summary>
        /// Walks the line supports mapped to the element and returns the first whose curve tag fits
        /// the index. Index 0 accepts a support without a tag or one tagged 0. Any other index
        /// needs an equal tag. lineSp is reset after each rejected candidate, so the result is null
        /// when nothing fits, and elem is set only on a hit.
        /// </summary>
        private LineSupport GetLineSupport(int elementId, int curveIndex, out IdMapElem elem)
        {
            LineSupport lineSp = null;
            elem = null;
            if (RevitAccess.SessionData.LineSupportsIdMap.ByNativeId.ContainsKey(elementId))
            {
                IEnumerable<IdMapElem> lineSprtImpElmIds = RevitAccess.SessionData.LineSupportsIdMap.ByNativeId[elementId];
                foreach (IdMapElem lineSprtImpElmId in lineSprtImpElmIds)
                {
                    lineSp = RevitExporter.CurrentModelSMX.Data.LineSupportsById[lineSprtImpElmId.SmxId];
                    int? smxRevitCurveId = lineSp.GetSmxRevitCurveId();
                    // For index 0 a missing tag counts as a match. The check below handles every
                    // tagged case, index 0 included.
                    if (curveIndex == 0)
                    {
                        if (!smxRevitCurveId.HasValue || smxRevitCurveId.Value == curveIndex)
                        {
                            elem = lineSprtImpElmId;
                            break;
                        }
                    }
                    if(smxRevitCurveId.HasValue && smxRevitCurveId.Value == curveIndex)
                    {
                        elem = lineSprtImpElmId;
                        break;
                    }
                    lineSp = null;
                }
            }
            return lineSp;
        }

        /// <summary>
        /// The area id map holds a single entry per boundary condition. Without an entry a new
        /// support is added and registered. With one, the existing support is updated and leaves
        /// the deletion set.
        /// </summary>
        private void AddAreaSupport(BoundaryConditions areaBC, AreaSupportType areaSupportType, Contour contour, bool multiFace)
        {
            IdMapElem areaIds = RevitExporter.SessionData.AreaSupportsIdMap.ByNativeId[areaBC.Id.IntegerValue];
            AreaSupport areaSupport = null;
            if (areaIds == null)
            {
                areaSupport = RevitExporter.CurrentModelSMX.Data.AddAreaSupport(areaSupportType.Id, contour);
                RevitAccess.SessionData.AddAreaSupport(areaBC.Id.IntegerValue, areaSupport);
            }
            else
            {
                areaSupport = RevitExporter.CurrentModelSMX.Data.AreaSupportsById[areaIds.SmxId];
                // Within one export the first face of a multi-face host creates and registers the
                // support, so each later face arrives here. It only adds the node ids that are not
                // yet in the contour, and it adds none of that face's curves. A single-face export
                // replaces the whole contour instead.
                if (multiFace)
                {
                    foreach (int id in contour.Nodes)
                    {
                        if(!areaSupport.Contour.Nodes.Contains(id))
                            areaSupport.Contour.Nodes.Add(id);
                    }
                }
                else
                    areaSupport.Contour = contour;
                _areaSupportsToDelete.Remove(areaSupport.Id);
            }

            // The Revit id and selection state are refreshed on both paths, like for point and
            // line supports.
            areaSupport.SetSmxRevitId(areaBC.Id);
            areaSupport.Selected = RevitAccess.IsSelected(areaBC, true);
        }

        /// <summary>
        /// Adds a PointBC
        /// </summary>
        /// <param name="pointBC"></param>
        private void AddSupportPointBC(BoundaryConditions pointBC)
        {
            // Builds or reuses a point support type from the six freedom codes and six spring
            // values of the boundary condition. Each value defaults to 0 when its parameter is
            // missing. Translational springs are read as force per length and rotational ones as
            // force-length per angle.
            PointSupportType pointSupportType = RevitExporter.CurrentModelSMX.Data.EnsurePointSupportType(
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_X, 0), 
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, 0), 
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, 0), 
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, 0), 
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y, 0), 
                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z, 0),
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_X, 0, EUnitType.FORCE_PER_LENGTH),  
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_Y, 0, EUnitType.FORCE_PER_LENGTH),  
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_Z, 0, EUnitType.FORCE_PER_LENGTH), 
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X, 0, EUnitType.FORCE_LENGTH_PER_ANGLE), 
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y, 0, EUnitType.FORCE_LENGTH_PER_ANGLE), 
                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z, 0, EUnitType.FORCE_LENGTH_PER_ANGLE));
           
            XYZ location = pointBC.Point;

            // The point is converted to SMX coordinates and mapped to an existing or new node. No
            // supported element is passed, so on later exports this support is matched as untagged
            // under the boundary condition's id.
            AddPointSupport(pointSupportType.Id, RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(location)).Id, pointBC, null, BoundaryConditionOrigin.Native);
        }

        /// <summary>
        /// Adds a LineBC
        /// </summary>
        /// <param name="lineBC"></param>
        private void AddSupportLineBC(BoundaryConditions lineBC)
        {
            // Line types carry three translational freedoms and one rotational freedom, with
            // springs read in the linear per-length units.
            LineSupportType lineSupportType = RevitExporter.CurrentModelSMX.Data.EnsureLineSupportType(
                SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_X, 0), 
                SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, 0), 
                SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, 0), 
                SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, 0),
                SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_X, 0, EUnitType.LINEAR_FORCE_PER_LENGTH),
                SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Y, 0, EUnitType.LINEAR_FORCE_PER_LENGTH),
                SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Z, 0, EUnitType.LINEAR_FORCE_PER_LENGTH),
                SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_ROT_X, 0, EUnitType.LINEAR_FORCE_LENGTH_PER_ANGLE));

            Curve curve = lineBC.GetCurve();
            if (curve != null)
            {
                // The curve is tessellated into points and each point is mapped to an SMX node.
                // The id list goes through PurgeDoubleIds before it is stored. A missing curve or
                // tessellation produces no support and leaves any old one in the deletion set.
                IList<XYZ> points = curve.Tessellate();
                if (points != null)
                {
                    IEnumerable<int> nodes = from p in points select RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id;
                    nodes = PurgeDoubleIds(nodes);
                    AddLineSupport(lineSupportType.Id, nodes, lineBC, BoundaryConditionOrigin.Native);
                }
            }
        }

        /// <summary>
        /// Search if the host of the element is in the sessionData
        /// </summary>
        /// <param name="elem">Element to verify</param>
        /// <returns>host if exist, else null</returns>
        private object GetHostForSupport(Element elem)
        {
            // Floors and walls are looked up as panels of the current model through the session
            // data. An analytical model is resolved to the element it belongs to, and the lookup
            // repeats on that element. Anything else, or a floor or wall without a panel, yields
            // null.
            if (elem is Floor || elem is Wall)
            {
                Panel panel = RevitAccess.SessionData.GetPanelOfRevitId(elem.Id.IntegerValue, RevitExporter.CurrentModelSMX);
                if (panel != null)
                {
                    return panel;
                }
            }
            else if (elem is AnalyticalModel)
            {
                ElementId hostId = ((AnalyticalModel)elem).GetElementId();
                if (hostId != null)
                {
                    Element host = RevitAccess.RevitDocument.GetElement(hostId);
                    return GetHostForSupport(host);
                }
            }
            return null;
        }

        /// <summary>
        /// Allows get Bc areas without fails
        /// </summary>
        /// <param name="BC">Bc to compute</param>
        /// <param name="Loops">Loops compute</param>
        /// <returns>True if the bc is register, false if us volatile</returns>
        private bool SafeGetLoops4BoundaryCondition(BoundaryConditions BC, out IList<CurveLoop> Loops)
        {
            // Loops starts as an empty list, so callers can still iterate it when GetLoops throws.
            // Any exception turns into a false return.
            Loops = new List<CurveLoop>();
            try
            {
                Loops = BC.GetLoops();
                return true;
            }
            catch (System.Exception error)
            {
                error.Message.GetHashCode();
                return false;
            }
        }

        /// <summary>
        /// Adds the surface support based on:
        ///     - The curves
        ///     - The actual BoundaryCondition.
        ///     - If is only one face per AreaBC
        /// </summary>
        /// <param name="curveArray"></param>
        /// <param name="areaBC"></param>
        /// <param name="multiface"></param>
        private void AddSupportArea(CurveArray curveArray, BoundaryConditions areaBC, bool multiface)
        {
            // Area types carry three translational freedoms and three springs in area per-length
            // units.
            AreaSupportType areaSupportType = RevitExporter.CurrentModelSMX.Data.EnsureAreaSupportType(
                SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_X, 0), 
                SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, 0), 
                SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, 0), 
                SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_X, 0, EUnitType.AREA_FORCE_PER_LENGTH), 
                SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Y, 0, EUnitType.AREA_FORCE_PER_LENGTH), 
                SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Z, 0, EUnitType.AREA_FORCE_PER_LENGTH));

            //Export the contour
            Contour contour = CreateSmxContour(curveArray);
            IEnumerable<int> areaTempPoints = from p in new List<XYZ>() select RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id;
            areaTempPoints = PurgeDoubleIds(areaTempPoints);
            // The contour built from the curve array is passed on with the multi-face flag, and
            // AddAreaSupport chooses between create, replace and merge.
            AddAreaSupport(areaBC, areaSupportType, contour, multiface);
        }

        /// <summary>
        /// Export the corresponding areabc
        /// </summary>
        /// <param name="areaBC">Area to export</param>
        private void AddSupportAreaBC(BoundaryConditions areaBC)
        {
            // Prefers the geometry of the host panel. Each face is turned back into a Revit curve
            // array and exported separately, flagged multi-face when the panel has more than one
            // face. If any face converts, the method ends there.
            CurveArray curveArray = null;
            if (areaBC.HostElement != null)
            {
                Panel panelHost = null;
                panelHost = GetHostForSupport(areaBC.HostElement) as Panel;

                if(panelHost != null)
                {
                    bool used = false;
                    foreach (Contour face in panelHost.Faces)
                    {
                        curveArray = CreateRevitContour(face, RevitExporter.CurrentModelSMX.Data);
                        if (curveArray != null)
                        {
                            used = true;
                            // With several faces every call reaches the same map entry, so the
                            // faces accumulate into one area support instead of creating one per
                            // face.
                            AddSupportArea(curveArray, areaBC, panelHost.Faces.Count > 1);
                        }
                    }
                    if(used)
                    {
                        return;
                    }
                }
            }

            // Reached when there is no host, no panel, or no face that converts. All curves of all
            // loops of the boundary condition go into one array. If GetLoops fails, the array
            // stays empty and is still passed on.
            if (curveArray == null)
            {
                curveArray = new CurveArray();

                IList<CurveLoop> loops;
                if (SafeGetLoops4BoundaryCondition(areaBC, out loops))
                {
                    foreach (CurveLoop loop in loops)
                    {
                        foreach (Curve loopCurve in loop)
                        {
                            curveArray.Append(loopCurve);
                        }
                    }
                }
            }
            AddSupportArea(curveArray, areaBC, false);
        }

        /// <summary>
        /// Get Freedom Float from a building element
        /// </summary>
        /// <param name="element">Buildingelement</param>
        /// <param name="builtInParameter">Parameter to check</param>
        /// <param name="defaultValue">Value to return if not found</param>
        /// <returns></returns>
        private BoundaryConditionsDegreesOfFreedom SafeGetParamBCFreedom(Element element, BuiltInParameter builtInParameter, int defaultValue)
        {
            // The freedom code is the integer value of the parameter, cast directly to the SMX
            // enum. The default is used only when the element lacks the parameter.
            Parameter parameter = element.get_Parameter(builtInParameter);
            if (parameter != null)
            {
                // return calcule caracteristic
                return (BoundaryConditionsDegreesOfFreedom)parameter.AsInteger();
            }
            return (BoundaryConditionsDegreesOfFreedom)defaultValue;
        }

        /// <summary>
        /// Adds resuctrion depending of the dimensions of the footing.
        /// </summary>
        /// <param name="footing">Footin to add transformation</param>
        private void AddSpreadFootingSupport(FamilyInstance footing)
        {
            // Only enabled analytical models count. A single-point model supplies its point
            // directly. Any other model is handled by intersecting the footing's box with
            // neighboring bars.
            AnalyticalModel analyticalModel = footing.GetAnalyticalModel();
            if (analyticalModel != null && analyticalModel.IsEnabled())
            {
                if (analyticalModel.IsSinglePoint())
                {
                    AddSpreadFootingSupportAnalyticalModelBased(footing);
                }
                else
                {
                    AddSpreadFootingSupportGeometryBased(footing);
                }
            }
        }

        /// <summary>
        /// Add support to revit elements that do not have support node (usually single footings)
        /// </summary>
        /// <param name="footing">Footing element to create support node</param>
        private void AddSpreadFootingSupportAnalyticalModelBased(FamilyInstance footing)
        {
            // Checks the model again, then places the support at the analytical point converted to
            // SMX coordinates.
            AnalyticalModel analyticalModel = footing.GetAnalyticalModel();

            if (analyticalModel != null && analyticalModel.IsSinglePoint() && analyticalModel.IsEnabled())
            {
                XYZ location = analyticalModel.GetPoint();
                Point3D stracturePoint = RevitExporter.CSTransform.GetPointInCoordSystemSMX(location);

                Node existingNode = RevitExporter.CurrentModelSMX.Data.GetExistingNode(stracturePoint);

                // An existing node that already has a point support is left alone, so a footing
                // under a node with another support adds nothing.
                if (existingNode != null)
                {
                    if (RevitExporter.CurrentModelSMX.Data.GetPointSupportOfNode(existingNode) == null)
                        AddPointSupport(-1, existingNode.Id, footing, null, BoundaryConditionOrigin.Added);
                }
                else
                {
                    // Otherwise a node is created, and it is used only when its id is not
                    // negative.
                    int nodeId = RevitExporter.CurrentModelSMX.Data.EnsureNode(stracturePoint).Id;
                    if (nodeId >= 0)
                        AddPointSupport(-1, nodeId, footing, null, BoundaryConditionOrigin.Added);
                }
            }
        }

        /// <summary>
        /// Looks the footing up in RevitAccess.CSTransform.OctanElements and checks each potential
        /// neighbor that is a family instance mapped to an SMX bar. For a tessellated bar, segments
        /// are tried in order and the first one crossing the footing box decides. Its nearer
        /// endpoint receives a support tagged with the bar's element, unless that node already has
        /// a point support. In both cases the remaining segments are skipped.
        /// </summary>
        private void AddSpreadFootingSupportGeometryBased(FamilyInstance footing)
        {
            if (RevitAccess.CSTransform.OctanElements.TryGetValue(footing.Id.IntegerValue, out REXBoundBoxRevitElement oboxfooting))
            {
                List<REXBoundBoxRevitElement> potentialNeighbors = oboxfooting.GetPotentialNeighbors();
                foreach (REXBoundBoxRevitElement potentialNeighbor in potentialNeighbors)
                {
                    Element elem = potentialNeighbor.GetElement(RevitAccess.RevitDocument);
                    if (elem != null && elem is FamilyInstance)
                    {
                        Bar bar = RevitAccess.SessionData.GetBarOfRevitId(elem.Id.IntegerValue, RevitExporter.CurrentModelSMX);
                        if (bar != null)
                        {
                            if (bar.Tessellation != null)
                            {
                                // Pairs of consecutive tessellation nodes form the segments, so a
                                // list of n nodes gives n - 1 segments.
                                for (int i = 0; i < bar.Tessellation.Count - 1; i++)
                                {
                                    Node crossingNode = IsSegmentCrossingGeometry(GetNode(bar.Tessellation[i]), GetNode(bar.Tessellation[i + 1]), oboxfooting);
                                    if (crossingNode != null)
                                    {
                                        if (RevitExporter.CurrentModelSMX.Data.GetPointSupportOfNode(crossingNode) != null)
                                        {
                                            break;
                                        }
                                        AddPointSupport(-1, crossingNode.Id, footing, elem, BoundaryConditionOrigin.Added);
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // Without a tessellation the bar is treated as one segment from
                                // its start node to its end node.
                                Node crossingNode = IsSegmentCrossingGeometry(GetNode(bar.StartNode), GetNode(bar.EndNode), oboxfooting);
                                if (crossingNode != null && RevitExporter.CurrentModelSMX.Data.GetPointSupportOfNode(crossingNode) == null)
                                {
                                    AddPointSupport(-1, crossingNode.Id, footing, elem, BoundaryConditionOrigin.Added);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Converts both nodes to Revit coordinates and intersects the segment with the element's
        /// box. If there is any intersection, it returns the endpoint nearer to the first one
        /// reported, and equal distances return node2. Example: endpoints 10 apart with the first
        /// intersection 3 from node1 give node1; at 7 from node1 they give node2. No intersection
        /// gives null.
        /// </summary>
        private Node IsSegmentCrossingGeometry(Node node1, Node node2, REXBoundBoxRevitElement element)
        {
            XYZ xyz1 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(node1, true);
            XYZ xyz2 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(node2, true);
            REXxyz rex1 = new REXxyz(xyz1.X, xyz1.Y, xyz1.Z);
            REXxyz rex2 = new REXxyz(xyz2.X, xyz2.Y, xyz2.Z);
            List<REXxyz> intersections = element.GetIntersectionsWithLine(rex1,rex2);

            if (intersections.Count > 0)
            {
                XYZ intersection = new XYZ(intersections[0].x, intersections[0].y, intersections[0].z);
                if (intersection.DistanceTo(xyz1) < intersection.DistanceTo(xyz2))
                {
                    return node1;
                }
                return node2;
            }
            return null;
        }

        /// <summary>
        /// Each active analytical curve becomes its own line support. It is tessellated into SMX
        /// nodes and tagged by its position in the curve list, so on repeated exports curve i pairs
        /// with the same support.
        /// </summary>
        private void AddContinousFootingSupport(WallFoundation footing)
        {
            AnalyticalModel analyticalModel = footing.GetAnalyticalModel();
            if (analyticalModel != null)
            {
                IList<Curve> curves = analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves);
                if (curves != null && curves.Count > 0)
                {
                    int index = 0;
                    foreach (Curve curve in curves)
                    {
                        IEnumerable<int> nodes = from p in curve.Tessellate() select RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id;
                        nodes = PurgeDoubleIds(nodes);
                        AddLineSupport(-1, nodes, footing, BoundaryConditionOrigin.Added, index);
                        index++;
                    }
                }
            }
        }

        /// <summary>
        /// The footing-symbol cache is built before point supports, whose import can place
        /// footings, and reset after all three tables. Point supports are imported before line and
        /// area supports.
        /// </summary>
        public void ImportFromSMX(TransferPlan plan)
        {
            RevitAccess.CachedFootingSymbolsCreate();
            ImportPointSupportsFromSmx(plan);
            ImportLineSupportsFromSmx(plan);
            ImportAreaSupportsFromSmx(plan);
            RevitAccess.CachedFootingSymbolsReset();
        }

        private void ImportAreaSupportsFromSmx(TransferPlan plan)
        {
            // Only create and update actions on the area table are handled here. The progress
            // total is the number of area supports in the imported model, not the number of
            // actions.
            List<TransferAction> actions = plan.Actions.Where(a => a.AffectedTable == ETable.AREA_SUPPORTS && (a.Kind == TransferAction.ActionKind.CreateNew || a.Kind == TransferAction.ActionKind.Update)).ToList();
            MessageStartElementsProcess(typeof(AreaSupport), RevitImporter.ImportedModelSMX.Data.AreaSupports.Count);
            foreach (TransferAction action in actions)
            {
                AreaSupport areaSupport = (AreaSupport)plan.getIncomingEntity(action);
                foreach (Autodesk.SMX.Core.Schema.Curve contourCurve in areaSupport.Contour.Curves)
                {
                    // An empty tessellation list on any contour curve of the incoming support is
                    // replaced by null before the import.
                    if (contourCurve.Tessellation != null && contourCurve.Tessellation.Count == 0)
                        contourCurve.Tessellation = null;
                }
                // Discard the imported ones
                if (areaSupport.Origin != BoundaryConditionOrigin.Imported)
                    ImportElement<AreaSupport>(plan, action);
            }
            MessageEndElementsProcess(typeof(AreaSupport));
        }

        private void ImportLineSupportsFromSmx(TransferPlan plan)
        {
            // Every create or update action on the line table is imported, with no origin filter.
            List<TransferAction> actions = plan.Actions.Where(a => a.AffectedTable == ETable.LINE_SUPPORTS && (a.Kind == TransferAction.ActionKind.CreateNew || a.Kind == TransferAction.ActionKind.Update)).ToList();
            MessageStartElementsProcess(typeof(LineSupport), RevitImporter.ImportedModelSMX.Data.LineSupports.Count);
            foreach (TransferAction action in actions)
            {
                ImportElement<LineSupport>(plan, action);
            }
            MessageEndElementsProcess(typeof(LineSupport));
        }

        private void ImportPointSupportsFromSmx(TransferPlan plan)
        {
            List<TransferAction> actions = plan.Actions.Where(a => a.AffectedTable == ETable.POINT_SUPPORTS && (a.Kind == TransferAction.ActionKind.CreateNew || a.Kind == TransferAction.ActionKind.Update)).ToList();
            MessageStartElementsProcess(typeof(PointSupport), RevitImporter.ImportedModelSMX.Data.PointSupports.Count);
            foreach (TransferAction action in actions)
            {
                // An action is skipped when any of its incoming point supports has origin
                // Imported.
                if (!plan.getIncomingEntities<PointSupport>(action).Any(ps => ps.Origin == BoundaryConditionOrigin.Imported))
                    ImportElement<PointSupport>(plan, action);
            }
            MessageEndElementsProcess(typeof(PointSupport));
        }

        /// <summary>
        /// Any Revit boundary condition is accepted as an existing counterpart, whatever the SMX
        /// type argument.
        /// </summary>
        protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
        {
            return rvtElement is BoundaryConditions;
        }

        /// <summary>
        /// Line and point supports are matched with the same helpers used by export, so the tags
        /// written there also drive the import. A missing curve tag becomes index 0 and a missing
        /// supported id becomes -1. Area supports use the base lookup, and other types find
        /// nothing.
        /// </summary>
        protected override Autodesk.SMX.Core.Schema.Element GetExistingElement<T, TBase>(int revitId, Autodesk.SMX.Core.Schema.Element importedElement, out IdMapElem mapElem)
        {
            if (typeof(T) == typeof(LineSupport))
            {
                int? curveId = importedElement.GetSmxRevitCurveId();
                int countourId = curveId == null ? 0 : curveId.Value;
                return GetLineSupport(revitId, countourId, out mapElem);
            }
            else if (typeof(T) == typeof(PointSupport))
            {
                int? connectedId = importedElement.GetSmxSupportedRevitId();
                int connectedRevitId = connectedId == null ? -1 : connectedId.Value;
                return GetPointSupport(revitId, connectedRevitId, out mapElem);
            }
            else if(typeof(T) == typeof(AreaSupport))
            {
               return base.GetExistingElement<T, TBase>(revitId, importedElement, out mapElem);
            }

            mapElem = null;
            return null;
        }

        /// <summary>
        /// All three support kinds set the out flag to false. Line and area supports only try to
        /// create boundary conditions. Other types, or a support that fails its cast, go to the
        /// base implementation.
        /// </summary>
        protected override Element CreateNewRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
        {
            if (typeof(T) == typeof(PointSupport))
            {
                createInSMXIffailed = false;
                PointSupport pointSupport = importedElement as PointSupport;
                if (pointSupport != null)
                {
                    int? connectedId = pointSupport.GetSmxSupportedRevitId();
                    int connectedRevitId = connectedId == null ? -1 : connectedId.Value;
                    BoundaryConditions boundaryCondition = CreatePointBoundaryCondition(pointSupport, connectedRevitId);
                    if (boundaryCondition != null)
                    {
                        return boundaryCondition;
                    }
                    // When no point boundary condition can be attached to a bar, an existing or
                    // new footing stands in for the support.
                    return EnsureStructuralFooting(pointSupport);
                }
            }
            else if (typeof(T) == typeof(LineSupport))
            {
                createInSMXIffailed = false;
                LineSupport lineSupport = importedElement as LineSupport;
                if (lineSupport != null)
                {
                    int? connectedId = lineSupport.GetSmxSupportedRevitId();
                    int connectedRevitId = connectedId == null ? -1 : connectedId.Value;
                    return CreateLineBoundaryCondition(lineSupport, connectedRevitId);
                }
            }
            else if (typeof(T) == typeof(AreaSupport))
            {
                createInSMXIffailed = false;
                AreaSupport areaSupport = importedElement as AreaSupport;
                if (areaSupport != null)
                {
                    int? connectedId = areaSupport.GetSmxSupportedRevitId();
                    int connectedRevitId = connectedId == null ? -1 : connectedId.Value;
                    return CreateAreaBoundaryCondition(areaSupport, connectedRevitId);
                }
            }
            
            return base.CreateNewRevitElement<T>(importedElement, out createInSMXIffailed);
        }

        /// <summary>
        /// Only point supports are updated, and only when the Revit element is a boundary
        /// condition. For line and area supports this override changes nothing.
        /// </summary>
        protected override void UpdateRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, Element revitElement)
        {
            if (typeof(T) == typeof(PointSupport))
            {
                BoundaryConditions boundaryCondition = revitElement as BoundaryConditions;
                PointSupport pointSupport = importedElement as PointSupport;
                if (boundaryCondition != null && pointSupport != null)
                {
                    UpdatePointBoundaryCondition(pointSupport, RevitImporter.ImportedModelSMX.Data, boundaryCondition);
                }
            }
        }

        #region Create Boundary Conditions

        /// <summary>
        /// Finds the Revit family instance the support should attach to and places a point boundary
        /// condition on its analytical end nearest the node. With a supported id, the bar mapped to
        /// that id is used. Without one, bars hit by the box query around the node that start or
        /// end there are tried in turn until one maps to a Revit element. No attachment or no
        /// reference gives null.
        /// </summary>
        private BoundaryConditions CreatePointBoundaryCondition(PointSupport pointSupport, int connectedElemId)
        {
            FamilyInstance attachedFamilyInstance = null;
            // Get location
            Node node = RevitImporter.ImportedModelSMX.Data.NodesById[pointSupport.Node];
            XYZ location = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z));
            if (connectedElemId > -1)
            {
                Bar bar = RevitImporter.ImportedSessionData.GetBarOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                if (bar != null)
                {
                    attachedFamilyInstance = RevitAccess.Bars.GetMappedImportedElement(bar.Id);
                }
            }
            else
            {
                foreach (Bar bar in RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Bar>(node.GetBox3D()))
                {
                    if (bar.StartNode == node.Id || bar.EndNode == node.Id)
                    {
                        attachedFamilyInstance = RevitImporter.Bars.GetMappedImportedElement(bar.Id);
                        if (attachedFamilyInstance != null)
                        {
                            break;
                        }
                    }
                }
            }

            if (attachedFamilyInstance != null)
            {
                Reference reference = PickPointReference(attachedFamilyInstance, location);
                if (reference != null)
                {
                    // Read the SMX object to be created (type)
                    PointSupportType pointSupportType;
                    // An unknown type id falls back to a type with all six freedoms fixed. Its
                    // spring values are not set here.
                    if (RevitImporter.ImportedModelSMX.Data.PointSupportTypesById.ContainsKey(pointSupport.PointSupportTypeId))
                    {
                        pointSupportType = RevitImporter.ImportedModelSMX.Data.PointSupportTypesById[pointSupport.PointSupportTypeId];
                    }
                    else
                    {
                        //Bad definition of SupportType id
                        pointSupportType = new PointSupportType() { UX = BoundaryConditionsDegreesOfFreedom.FIXED, UY = BoundaryConditionsDegreesOfFreedom.FIXED, UZ = BoundaryConditionsDegreesOfFreedom.FIXED, RX = BoundaryConditionsDegreesOfFreedom.FIXED, RY = BoundaryConditionsDegreesOfFreedom.FIXED, RZ = BoundaryConditionsDegreesOfFreedom.FIXED };
                    }

                    //Create in revit counterpart
                    return RevitAccess.RevitDocument.Create.NewPointBoundaryConditions(reference, GetTransRotValue(pointSupportType.UX), pointSupportType.UXSpring,
                                                                                                  GetTransRotValue(pointSupportType.UY), pointSupportType.UYSpring,
                                                                                                  GetTransRotValue(pointSupportType.UZ), pointSupportType.UZSpring,
                                                                                                  GetTransRotValue(pointSupportType.RX), pointSupportType.RXSpring,
                                                                                                  GetTransRotValue(pointSupportType.RY), pointSupportType.RYSpring,
                                                                                                  GetTransRotValue(pointSupportType.RZ), pointSupportType.RZSpring);
                }
            }
            return null;
        }

        /// <summary>
        /// Walks consecutive node pairs of the support and returns the first boundary condition it
        /// can create, so at most one Revit element results even for a multi-segment support. A
        /// support with fewer than two nodes, or with no pair that yields a reference, gives null.
        /// The attached panel is looked up again for each pair.
        /// </summary>
        private BoundaryConditions CreateLineBoundaryCondition(LineSupport lineSupport, int connectedElemId)
        {
            for (int i = 0; i + 1 < lineSupport.Nodes.Count; i++)
            {
                Element attachedElement = null; ;
                Node startNode = RevitImporter.ImportedModelSMX.Data.NodesById[lineSupport.Nodes[i]];
                Node endNode = RevitImporter.ImportedModelSMX.Data.NodesById[lineSupport.Nodes[i + 1]];

                XYZ startLocation = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(startNode.X, startNode.Y, startNode.Z));
                XYZ endLocation   = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(endNode.X, endNode.Y, endNode.Z));
                if (connectedElemId > -1)
                {
                    Panel panel = RevitImporter.ImportedSessionData.GetPanelOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                    if(panel !=null)
                        attachedElement = RevitAccess.Panels.GetMappedImportedElement(panel.Id);
                }
                else 
                {
                    //Search in intersection of nodes 
                    HashSet<int> intersectionPaneldsId = new HashSet<int>(RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(startNode.GetBox3D()).Select(b => b.Id));
                    // Candidates are panels hit by the box queries around both endpoints. Only
                    // panels found by both queries are kept.
                    IEnumerable<int> endSet = RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(endNode.GetBox3D()).Select(b => b.Id);
                    intersectionPaneldsId.IntersectWith(endSet);

                    var panels = intersectionPaneldsId.Select(id => RevitImporter.ImportedModelSMX.Data.PanelsById[id]);

                    foreach (Panel panel in panels)
                    {
                        foreach (Contour face in panel.Faces)
                        {
                            for (int j = 0; j < face.Nodes.Count; j++)
                            {
                                // A face matches when the two nodes are adjacent in its node list,
                                // in either order, and the modulo closes the loop from last to
                                // first. Example: face nodes [4, 7, 9] with start 9 and end 4
                                // match at j = 2, since (2 + 1) % 3 = 0.
                                if ((face.Nodes[j] == startNode.Id && face.Nodes[(j + 1) % face.Nodes.Count] == endNode.Id) ||
                                    (face.Nodes[j] == endNode.Id && face.Nodes[(j + 1) % face.Nodes.Count] == startNode.Id))
                                {
                                    attachedElement = RevitImporter.Panels.GetMappedImportedElement(panel.Id);
                                    if (attachedElement != null)
                                    {
                                        break;
                                    }
                                }
                            }
                            if (attachedElement != null)
                            {
                                break;
                            }
                        }
                        if (attachedElement != null)
                        {
                            break;
                        }
                    }
                }
                if (attachedElement != null)
                {
                    // PickLineReference chooses the analytical curve of the panel that lies
                    // closest to this segment.
                    Reference reference = PickLineReference(attachedElement, startLocation, endLocation);
                    if (reference != null)
                    {
                        // Read the SMX object to be created (type)
                        LineSupportType lineSupportType;
                        // Unknown line type ids fall back to three fixed translations and a fixed
                        // rotation.
                        if (RevitImporter.ImportedModelSMX.Data.LineSupportTypesById.ContainsKey(lineSupport.LineSupportTypeId))
                        {
                            lineSupportType = RevitImporter.ImportedModelSMX.Data.LineSupportTypesById[lineSupport.LineSupportTypeId];
                        }
                        else
                        {
                            //Bad definition of SupportType id
                            lineSupportType = new LineSupportType() { UX = BoundaryConditionsDegreesOfFreedom.FIXED, UY = BoundaryConditionsDegreesOfFreedom.FIXED, UZ = BoundaryConditionsDegreesOfFreedom.FIXED, RX = BoundaryConditionsDegreesOfFreedom.FIXED };
                        }

                        // Create in revit counterpart
                        return RevitAccess.RevitDocument.Create.NewLineBoundaryConditions(reference, GetTransRotValue(lineSupportType.UX), lineSupportType.UXSpring,
                                                                                                     GetTransRotValue(lineSupportType.UY), lineSupportType.UYSpring,
                                                                                                     GetTransRotValue(lineSupportType.UZ), lineSupportType.UZSpring,
                                                                                                     GetTransRotValue(lineSupportType.RX), lineSupportType.RXSpring);
                    }
                }
            }


            return null;
        }


        private BoundaryConditions CreateAreaBoundaryCondition(AreaSupport areaSupport, int connectedElemId)
        {

            // At least two contour nodes are needed, because the panel search below uses the first
            // two.
            if (areaSupport.Contour.Nodes.Count < 2)
                return null;

            Element attachedElement = null;
            if (connectedElemId > -1)
            {
                Panel panel = RevitImporter.ImportedSessionData.GetPanelOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                if (panel != null)
                    attachedElement = RevitAccess.Panels.GetMappedImportedElement(panel.Id);
            }
            else
            {

                //Search in intersection of nodes faces
                Node node1 = RevitImporter.ImportedModelSMX.Data.NodesById[areaSupport.Contour.Nodes[0]];
                Node node2 = RevitImporter.ImportedModelSMX.Data.NodesById[areaSupport.Contour.Nodes[1]];

                HashSet<int> intersectionPaneldsId = new HashSet<int>(RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node1.GetBox3D()).Select(b => b.Id));
                IEnumerable<int> endSet = RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node2.GetBox3D()).Select(b => b.Id);
                intersectionPaneldsId.IntersectWith(endSet);

                var panels = intersectionPaneldsId.Select(id => RevitImporter.ImportedModelSMX.Data.PanelsById[id]);

                // The whole contour's node set is compared with each face's node set. Order and
                // repeats are ignored, so a contour matches a face that lists the same nodes in
                // another order or direction.
                HashSet<int> nodesInDirectionPositive = new HashSet<int>(areaSupport.Contour.Nodes);

                foreach (Panel panel in panels)
                {
                    foreach (Contour face in panel.Faces)
                    {
                        //Check same set of nodes
                        HashSet<int> nodesInFace = new HashSet<int>(face.Nodes);
                        if(nodesInFace.SetEquals(nodesInDirectionPositive))
                        {
                            attachedElement = RevitImporter.Panels.GetMappedImportedElement(panel.Id);
                        }
                        if (attachedElement != null)
                        {
                            break;
                        }
                    }
                    if (attachedElement != null)
                    {
                        break;
                    }
                }
            }
            if (attachedElement != null)
            {
                // Get location
                List<XYZ> contourNodesLocation = (from nodeId in areaSupport.Contour.Nodes
                                                  let node = RevitImporter.ImportedModelSMX.Data.NodesById[nodeId]
                                                  select RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z))).ToList();

                // Every contour node is converted to Revit coordinates, and PickAreaReference
                // chooses the panel's analytical curve nearest to them.
                Reference reference = PickAreaReference(attachedElement, contourNodesLocation);

                if (reference != null)
                {
                    // Read the SMX object to be created (type)
                    AreaSupportType areaSupportType;
                    // Unknown area type ids fall back to three fixed translations.
                    if (RevitImporter.ImportedModelSMX.Data.AreaSupportTypesById.ContainsKey(areaSupport.AreaSupportTypeId))
                    {
                        areaSupportType = RevitImporter.ImportedModelSMX.Data.AreaSupportTypesById[areaSupport.AreaSupportTypeId];
                    }
                    else
                    {
                        //Bad definition of SupportType id
                        areaSupportType = new AreaSupportType() { UX = BoundaryConditionsDegreesOfFreedom.FIXED, UY = BoundaryConditionsDegreesOfFreedom.FIXED, UZ = BoundaryConditionsDegreesOfFreedom.FIXED };
                    }
                  
                    return RevitAccess.RevitDocument.Create.NewAreaBoundaryConditions(reference,
                            GetTransRotValue(areaSupportType.UX), areaSupportType.UXSpring,
                            GetTransRotValue(areaSupportType.UY), areaSupportType.UYSpring,
                            GetTransRotValue(areaSupportType.UZ), areaSupportType.UZSpring);
                }
                
            }
            
            return null;
        }

        /// <summary>
        /// Checks the plan's base model for a node at the same point that carries a point support
        /// whose Revit id still resolves to a family instance. If there is one, that element is
        /// returned instead of creating another. Otherwise a new footing is placed at the node's
        /// Revit location.
        /// </summary>
        private FamilyInstance EnsureStructuralFooting(PointSupport pointSupport)
        {
            FamilyInstance result = null;
            // Get location
            Node node = RevitImporter.ImportedModelSMX.Data.NodesById[pointSupport.Node];
            XYZ location = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z));

            Node railNode = RevitImporter.CurrentPlan.BaseModel.Data.GetExistingNode(node.GetPoint3D());
            PointSupport railPointSupport = railNode != null ? RevitImporter.CurrentPlan.BaseModel.Data.GetPointSupportOfNode(railNode) : null;

            if (railPointSupport != null)
            {
                int? smxRevitId = railPointSupport.GetSmxRevitId();
                if (smxRevitId != null)
                {
                    result = RevitAccess.RevitDocument.GetElement(new ElementId(smxRevitId.Value)) as FamilyInstance;
                }
            }
            if (result == null)
            {
                result = CreateStructuralFooting(pointSupport, location);
            }
            return result;
        }

        /// <summary>
        /// Places the footing at the point projected to Z = 0 on the level nearest the original
        /// point. It uses the first cached symbol in the structural foundation category and
        /// activates it before placement. Without a symbol or level, or on any exception, the
        /// result is null.
        /// </summary>
        private FamilyInstance CreateStructuralFooting(PointSupport pointSupport, XYZ pt)
        {
            FamilyInstance result = null;

            try
            {
                XYZ flattedPoint = new XYZ(pt.X, pt.Y, 0.0);

                Level level = null;
                level = RevitAccess.Levels.NearestLevel(pt);

                FamilySymbol footingSymbol = null;
                if (RevitAccess.CachedFootingSymbols.Count() > 0)
                {
                    foreach (FamilySymbol symbol in RevitAccess.CachedFootingSymbols)
                    {
                        try
                        {
                            if (symbol != null && symbol.Category != null && symbol.Category.Id.IntegerValue == (int)BuiltInCategory.OST_StructuralFoundation)
                            {
                                footingSymbol = symbol;
                                break;
                            }
                        }
                        finally
                        {

                        }
                    }
                }

                if (footingSymbol != null && level != null)
                {
                    footingSymbol.Activate();
                    result = RevitAccess.RevitDocument.Create.NewFamilyInstance(flattedPoint, footingSymbol, level, StructuralType.Footing);
                }
            }
            catch
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Maps SMX freedom codes to Revit values. Any code outside the three handled ones becomes
        /// Fixed.
        /// </summary>
        private TranslationRotationValue GetTransRotValue(BoundaryConditionsDegreesOfFreedom boundCondDOF)
        {
            switch (boundCondDOF)
            {
                case BoundaryConditionsDegreesOfFreedom.FIXED: return TranslationRotationValue.Fixed;
                case BoundaryConditionsDegreesOfFreedom.FREE: return TranslationRotationValue.Release;
                case BoundaryConditionsDegreesOfFreedom.WITH_SPRING: return TranslationRotationValue.Spring;
                default: return TranslationRotationValue.Fixed;
            }
        }

        /// <summary>
        /// Only the first active analytical curve is used. The reference is its start point when
        /// the given point is strictly closer to the start, otherwise its end point, ties included.
        /// A model without curves gives null.
        /// </summary>
        private Reference PickPointReference(FamilyInstance familyInstance, XYZ point)
        {
            AnalyticalModel analyticalModel = familyInstance.GetAnalyticalModel();
            IList<Curve> curves = analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves);
            if (curves.Count > 0)
            {
                Curve curve = curves.First();
                XYZ endPoint0 = curve.GetEndPoint(0);
                XYZ endPoint1 = curve.GetEndPoint(1);
                if (point.DistanceTo(endPoint0) < point.DistanceTo(endPoint1))
                {
                    return analyticalModel.GetReference(new AnalyticalModelSelector(AnalyticalCurveSelector.StartPoint));
                }
                return analyticalModel.GetReference(new AnalyticalModelSelector(AnalyticalCurveSelector.EndPoint));
            }
            return null;
        }

        /// <summary>
        /// Scores each curve by the summed distances from the segment ends to the curve ends. It
        /// takes the better of the two pairings, so direction does not matter, and the lowest score
        /// wins. Example: a segment from (0,0,0) to (5,0,0) scores 0 against a curve from (5,0,0)
        /// to (0,0,0).
        /// </summary>
        private Reference PickLineReference(Element element, XYZ point0, XYZ point1)
        {
            AnalyticalModel analyticalModel = element.GetAnalyticalModel();
            IList<Curve> curves = analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves);
            if (curves.Count > 0)
            {
                Curve selectedCurve = null;
                double minDigest = double.MaxValue;
                foreach (Curve curve in curves)
                {
                    XYZ endPoint0 = curve.GetEndPoint(0);
                    XYZ endPoint1 = curve.GetEndPoint(1);
                    double relationAB = Math.Min(point0.DistanceTo(endPoint0) + point1.DistanceTo(endPoint1), point0.DistanceTo(endPoint1) + point1.DistanceTo(endPoint0));
                    if (relationAB < minDigest)
                    {
                        selectedCurve = curve;
                        minDigest = relationAB;
                    }
                }
                return analyticalModel.GetReference(new AnalyticalModelSelector(selectedCurve));
            }
            return null;
        }

        /// <summary>
        /// For each curve, takes every contour point's distance to the nearer curve end, sorts
        /// these values and adds the two smallest. The curve with the lowest sum wins. Example: a
        /// curve whose ends coincide with two contour corners scores 0. At least one curve and two
        /// points are required, otherwise null.
        /// </summary>
        private Reference PickAreaReference(Element element, List<XYZ> pts)
        {
            AnalyticalModel analyticalModel = element.GetAnalyticalModel();
            IList<Curve> curves = analyticalModel.GetCurves(AnalyticalCurveType.ActiveCurves);
            if (curves.Count > 0 && pts.Count > 1)
            {
                Curve selectedCurve = null;
                double minDigest = double.MaxValue;
                foreach (Curve curve in curves)
                {
                    XYZ endPoint0 = curve.GetEndPoint(0);
                    XYZ endPoint1 = curve.GetEndPoint(1);
                    List<double> digests = new List<double>();
                    foreach (XYZ pt in pts)
                    {
                        double digest = Math.Min(pt.DistanceTo(endPoint0), pt.DistanceTo(endPoint1));
                        digests.Add(digest);
                    }
                    digests.Sort();

                    double relationAB = digests[0] + digests[1];
                    if (relationAB < minDigest)
                    {
                        selectedCurve = curve;
                        minDigest = relationAB;
                    }
                }
                return analyticalModel.GetReference(new AnalyticalModelSelector(selectedCurve));
            }
            return null;
        }

        #endregion

        #region Update existing Revit elements

        /// <summary>
        /// Writes one of Revit's presets when the type matches it: 0 when all six freedoms are
        /// fixed, 1 when translations are fixed and rotations free, 2 when only the Z translation
        /// is fixed. The checks run in that order and the first match returns. Any other
        /// combination is written as preset 3, with each freedom and spring set explicitly.
        /// </summary>
        private void UpdatePointBoundaryCondition(PointSupport pointSupport, SMXModel model, BoundaryConditions boundaryCondition)
        {
            // The type id is looked up directly in the model's dictionary, without the all-fixed
            // fallback used on creation.
            PointSupportType pointSupportType = model.PointSupportTypesById[pointSupport.PointSupportTypeId];

            //Detect of predefined types of supports
            if(IsSupportFixed(pointSupportType))
            {
                boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_PARAM_PRESET, 0);
                return;
            }
            if(IsSupportPinned(pointSupportType))
            {
                boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_PARAM_PRESET, 1);
                return;
            }
            if(IsSupportRoller(pointSupportType))
            {
                boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_PARAM_PRESET, 2);
                return;
            }

            //Custom suppoert.
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_PARAM_PRESET, 3);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_X, (int)pointSupportType.UX);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_Y, (int)pointSupportType.UY);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_Z, (int)pointSupportType.UZ);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, (int)pointSupportType.RX);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y, (int)pointSupportType.RY);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z, (int)pointSupportType.RZ);
            
            // Translational springs are written unchanged, while each rotational spring is divided
            // by 0.09290304 before it is written.
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_X, pointSupportType.UXSpring);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_Y, pointSupportType.UYSpring);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_Z, pointSupportType.UZSpring);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X, pointSupportType.RXSpring / 0.09290304);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y, pointSupportType.RYSpring / 0.09290304);
            boundaryCondition.SetParameter(BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z, pointSupportType.RZSpring / 0.09290304);
        }

        /// <summary>
        /// True only when all three rotations and all three translations are fixed.
        /// </summary>
        private bool IsSupportFixed(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.FIXED && //0
                pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.FIXED &&
                pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.FIXED &&

                pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.FIXED && //0
                pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.FIXED &&
                pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.FIXED)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Pinned means translations fixed and rotations free. A spring in any direction rules it
        /// out.
        /// </summary>
        private bool IsSupportPinned(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.FREE && //1
                pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.FREE &&
                pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.FREE &&

                pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.FIXED && //0
                pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.FIXED &&
                pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.FIXED)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Roller means rotations free, X and Y translations free and only the Z translation fixed.
        /// </summary>
        private bool IsSupportRoller(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.FREE && //1
                pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.FREE &&
                pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.FREE &&

                pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.FREE && //1
                pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.FREE &&
                pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.FIXED)
            {
                return true;
            }
            return false;
        }
        #endregion
    }
}
