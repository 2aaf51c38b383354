/*
 * Synchronises structural supports between a Revit document and an SMX model in both directions.
 * On export, ExportToSMX collects boundary-condition elements (and footings, if enabled) from the
 * exporter's element set, sorts them into point, line and area kinds, and updates or creates
 * matching SMX supports, using session id maps to find supports made by earlier exports. The three
 * deletion sets are the shared state of an export: they are seeded with every existing SMX support
 * id before the Add helpers run, shrink as those helpers reuse supports, and whatever remains is
 * removed at the end, so seeding must precede export and removal must follow it. On import,
 * ImportFromSMX walks a transfer plan's add and replace actions and, through the base-class hooks
 * overridden here, creates Revit boundary conditions attached to references on analytical members
 * or panels, falling back to a structural footing for point supports.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.Core.Schema.Derived;
using Autodesk.SMX.RvtNewAM.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using XYZ = Autodesk.Revit.DB.XYZ;
using Element = Autodesk.Revit.DB.Element;
using Curve = Autodesk.SMX.Core.Schema.Curve;
using Panel = Autodesk.SMX.Core.Schema.Panel;
using Schema = Autodesk.SMX.Core.Schema;
using Level = Autodesk.Revit.DB.Level;

namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    /// <summary>
    /// The deletion sets are reassigned at the start of every export run that passes the settings
    /// check, so ids left over from an earlier run never carry into the next one.
    /// </summary>
    public class RevitSupports : RevitBaseTool
    {
        #region Private Fields

        /// <summary>
        /// Ids of the point supports that will be deleted in the end.
        /// </summary>
        private HashSet<long> _pointSupportsToDelete;

        /// <summary>
        /// Ids of the line supports that will be deleted in the end.
        /// </summary>
        private HashSet<long> _lineSupportsToDelete;

        /// <summary>
        /// Ids of the area supports that will be deleted in the end.
        /// </summary>
        private HashSet<long> _areaSupportsToDelete;

        #endregion

        #region Constructors

        /// <summary>
        /// All work is deferred to ExportToSMX and ImportFromSMX; the deletion sets stay null until
        /// an export starts.
        /// </summary>
        public RevitSupports(RevitAccess revitAccess)
            : base(revitAccess)
        {
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Exports all of the revit boundary conditions into the smx current model in the RevitExporter
        /// </summary>
        public override void ExportToSMX()
        {
            //Firstly, check if the export of boundary conditions is enabled.
            if (!RevitExporter.Settings.ExportBoundaryConditions)
            {
                // Returning here leaves the SMX model's existing supports untouched, because the
                // deletion sets are never seeded and nothing is removed.
                return;
            }

            // The LINQ queries built on this collection are lazy, so the filters below run each
            // time their results are enumerated, not once here.
            Dictionary<long, Element>.ValueCollection arrayElementsToExport = RevitExporter.Elements2Export.Values;
            // Filtering by runtime type first means the cast in Select cannot fail.
            var boundaryConditions = arrayElementsToExport.Where(e => e is BoundaryConditions).Select(l => (Autodesk.Revit.DB.Structure.BoundaryConditions)l);
            // Only family instances whose structural type is Footing count here; they later become
            // point supports derived from the geometry of members crossing them.
            var footingsCont = arrayElementsToExport.Where(e => e is FamilyInstance && ((FamilyInstance)e).StructuralType == Autodesk.Revit.DB.Structure.StructuralType.Footing).Select(l => (FamilyInstance)l);
            // Wall foundations are gathered as the line-support counterpart of the spread footings
            // above.
            var footingsMat = arrayElementsToExport.Where(e => e is WallFoundation);

            var pointSupports = new List<Autodesk.Revit.DB.Structure.BoundaryConditions>();
            var lineSupports = new List<Autodesk.Revit.DB.Structure.BoundaryConditions>();
            var areaSupports = new List<Autodesk.Revit.DB.Structure.BoundaryConditions>();

            // Get pre-existing supports to determine the ones to delete
            _pointSupportsToDelete = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.PointSupports.Select(p => p.Id));
            _lineSupportsToDelete = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.LineSupports.Select(p => p.Id));
            _areaSupportsToDelete = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.AreaSupports.Select(p => p.Id));

            // Each boundary condition lands in at most one of the three lists according to its
            // type parameter.
            foreach (Autodesk.Revit.DB.Structure.BoundaryConditions bc in boundaryConditions)
            {
                // The type parameter is read as an integer and compared with the integer values of
                // the Revit enum; a boundary condition with any other value falls to default and
                // gets no SMX support, so any support it had before is removed at the end.
                switch (bc.get_Parameter(BuiltInParameter.BOUNDARY_CONDITIONS_TYPE).AsInteger())
                {
                    case ((int)BoundaryConditionsType.Point):
                        pointSupports.Add(bc);
                        break;
                    case ((int)BoundaryConditionsType.Line):
                        lineSupports.Add(bc);
                        break;
                    case ((int)BoundaryConditionsType.Area):
                        areaSupports.Add(bc);
                        break;
                    default:
                        break;
                }
            }

            // Replacing the queries with empty lists rather than skipping the calls keeps the
            // progress totals and loops in the Export helpers uniform.
            if (!RevitExporter.Settings.ExportFootingsAsBoundaryConditions)
            {
                footingsCont = new List<FamilyInstance>();
                footingsMat = new List<Element>();
            }

            // Stored boundary conditions are handled before footing-derived supports inside
            // ExportPointSupports, and every helper prunes its own deletion set, so these calls
            // must all complete before the removals below.
            ExportPointSupports(pointSupports, footingsCont);
            ExportLineSupports(lineSupports, footingsMat);
            ExportAreaSupports(areaSupports);

            // Removal runs only after all three exports so that every support reused in this run
            // has already been taken out of its deletion set and survives.
            RevitExporter.CurrentModelSMX.Data.RemovePointSupports(_pointSupportsToDelete);
            RevitExporter.CurrentModelSMX.Data.RemoveLineSupports(_lineSupportsToDelete);
            RevitExporter.CurrentModelSMX.Data.RemoveAreaSupports(_areaSupportsToDelete);
        }

        #endregion

        /// <summary>
        /// Reports progress per element and hands each area boundary condition to AddSupportAreaBC,
        /// which may touch the same SMX support once per host face.
        /// </summary>
        private void ExportAreaSupports(List<Autodesk.Revit.DB.Structure.BoundaryConditions> areaSupports)
        {
            MessageStartElementsProcess(typeof(AreaSupport), areaSupports.Count);
            foreach (var areaBC in areaSupports)
            {
                MessageProcessElement(typeof(AreaSupport), areaBC.Name);
                AddSupportAreaBC(areaBC);
            }

            MessageEndElementsProcess(typeof(AreaSupport));
        }

        /// <summary>
        /// Each line boundary condition is converted by AddSupportLineBC, which tessellates its
        /// curve into SMX nodes.
        /// </summary>
        private void ExportLineSupports(List<Autodesk.Revit.DB.Structure.BoundaryConditions> lineSupports, IEnumerable<Element> footingCont)
        {
            MessageStartElementsProcess(typeof(LineSupport), lineSupports.Count + footingCont.Count());
            foreach (var lineBC in lineSupports)
            {
                MessageProcessElement(typeof(LineSupport), lineBC.Name);
                AddSupportLineBC(lineBC);
            }

            MessageEndElementsProcess(typeof(LineSupport));
        }

        /// <summary>
        /// Stored boundary conditions are exported before the geometry-based footing supports, so
        /// when a footing's crossing node already carries a support from a boundary condition,
        /// AddSpreadFootingSupportGeometryBased sees it through GetPointSupportOfNode and adds no
        /// second one.
        /// </summary>
        private void ExportPointSupports(List<Autodesk.Revit.DB.Structure.BoundaryConditions> pointSupports, IEnumerable<FamilyInstance> footingsSpread)
        {
            MessageStartElementsProcess(typeof(PointSupport), pointSupports.Count + footingsSpread.Count());
            foreach (var pointBC in pointSupports)
            {
                MessageProcessElement(typeof(PointSupport), pointBC.Name);
                AddSupportPointBC(pointBC);
            }
            foreach (var footing in footingsSpread)
            {
                MessageProcessElement(typeof(PointSupport), footing.Name);
                AddSpreadFootingSupportGeometryBased(footing);
            }

            MessageEndElementsProcess(typeof(PointSupport));
        }

        /// <summary>
        /// Looks up the SMX point support previously mapped to a Revit element, telling apart
        /// several supports of one element by the connected element recorded on each. A
        /// connectedElementId of -1 or less selects a support with no connected id; a non-negative
        /// id selects the support whose recorded connected id equals it. Returns null and leaves
        /// elem null when the element has no map entry or no entry matches. Example: a footing
        /// mapped to supports for bars 10 and 12, queried with 12, returns the second.
        /// </summary>
        private PointSupport GetPointSupport(long elementId, long connectedElementId, out IdMapElem elem)
        {
            elem = null;
            if (RevitAccess.SessionData.PointSupportsIdMap.ByNativeId.ContainsKey(elementId))
            {
                IEnumerable<IdMapElem> maps = RevitAccess.SessionData.PointSupportsIdMap.ByNativeId[elementId];
                if (maps != null)
                {
                    foreach (var elemMap in maps)
                    {
                        // The first map that satisfies the connected-id rule wins; later maps for
                        // the same element are not examined.
                        PointSupport ps = RevitExporter.CurrentModelSMX.Data.PointSupportsById[elemMap.SmxId];
                        int? connectedRevitId = RevitExternalSmxParams.GetSmxSupportedRevitId(ps);
                        if (connectedElementId > -1)
                        {
                            if (connectedRevitId != null && connectedElementId == connectedRevitId.Value)
                            {
                                elem = elemMap;
                                return ps;
                            }
                        }
                        else
                        {
                            if (connectedRevitId == null)
                            {
                                elem = elemMap;
                                return ps;
                            }
                        }
                    }
                }
            }
            return null;
        }

        private void AddPointSupport(long pointSupportType, long node, Element element, Element connectedElement, BoundaryConditionOrigin origin)
        {
            IdMapElem map;
            // -1 is the sentinel for no connected element and is the value GetPointSupport treats
            // as selecting supports without a connected id.
            long connectedId = connectedElement != null ? connectedElement.Id.Value : -1;
            PointSupport elemInTgtModel = GetPointSupport(element.Id.Value, connectedId, out map);

            PointSupport ps = null;
            // Reusing the existing support keeps its SMX id stable across exports, and taking it
            // out of the deletion set stops the final cleanup from removing it.
            if (elemInTgtModel != null)
            {
                ps = elemInTgtModel;
                ps.PointSupportTypeId = pointSupportType;
                ps.Node = node;
                ps.Origin = origin;
                _pointSupportsToDelete.Remove(ps.Id);
            }
            else
            {
                // Only a newly created support has the connected element id written; for a reused
                // one that id was already part of the match in GetPointSupport.
                ps = RevitExporter.CurrentModelSMX.Data.AddPointSupport(pointSupportType, node, origin);
                if (connectedElement != null)
                {
                    RevitExternalSmxParams.SetSmxSupportedRevitId(ps, connectedElement.Id);
                }
                // Registering the new support in the session map is what lets the next export find
                // it again through GetPointSupport instead of creating a duplicate.
                RevitAccess.SessionData.AddPointSupport(element.Id.Value, ps);
            }

            // The Revit id and selection state are refreshed for both reused and new supports.
            RevitExternalSmxParams.SetSmxRevitId(ps, element.Id);
            ps.Selected = RevitAccess.IsSelected(element, true);
        }

        /// <summary>
        /// Single-curve overload: curve index 0 means no curve id is stored, and GetLineSupport
        /// matches index 0 against supports with no curve id or a stored 0.
        /// </summary>
        private void AddLineSupport(long lineSupportTypeId, IEnumerable<long> nodes, Element element, BoundaryConditionOrigin origin)
        {
            AddLineSupport(lineSupportTypeId, nodes, element, origin, 0);
        }

        /// <summary>
        /// Finds or creates the SMX line support for one curve of a Revit element. When reused, its
        /// type, node list and origin are overwritten with the current values.
        /// </summary>
        private void AddLineSupport(long lineSupportTypeId, IEnumerable<long> nodes, Element element, BoundaryConditionOrigin origin, int curveIndex)
        {
            // A null result means the element was never mapped, so a new support is created
            // without searching the maps.
            var existingMaps = RevitExporter.SessionData.LineSupportsIdMap.ByNativeId[element.Id.Value];

            LineSupport ls = null;
            if (existingMaps == null)
            {
                ls = RevitExporter.CurrentModelSMX.Data.AddLineSupport(lineSupportTypeId, nodes, origin);
                RevitAccess.SessionData.AddLineSupport(element.Id.Value, ls);
            }
            else
            {
                IdMapElem map;
                ls = GetLineSupport(element.Id.Value, curveIndex, out map);
                if (ls == null)
                {
                    ls = RevitExporter.CurrentModelSMX.Data.AddLineSupport(lineSupportTypeId, nodes, origin);
                    RevitAccess.SessionData.AddLineSupport(element.Id.Value, ls);
                }
                else
                {
                    ls.LineSupportTypeId = lineSupportTypeId;
                    // Nodes are replaced wholesale so the support follows the current
                    // tessellation; each long id is narrowed to int for this collection.
                    ls.Nodes.Clear();
                    foreach (long nd in nodes)
                    {
                        int node = (int)nd;
                        ls.Nodes.Add(node);
                    }
                    ls.Origin = origin;
                    // Taking the id out of the deletion set keeps this support through the final
                    // cleanup.
                    _lineSupportsToDelete.Remove(ls.Id);
                }
            }

            RevitExternalSmxParams.SetSmxRevitId(ls, element.Id);
            ls.Selected = RevitAccess.IsSelected(element, true);
            // Storing the curve id only for positive indices keeps single-curve supports free of
            // the parameter, which is what lets GetLineSupport match them with index 0.
            if (curveIndex > 0)
            {
                RevitExternalSmxParams.SetSmxRevitCurveId(ls, curveIndex);
            }
        }

        /// <summary>
        /// Returns the mapped line support whose stored curve id matches curveIndex, or null. For
        /// index 0 a support with no curve id or curve id 0 matches; for any other index the stored
        /// id must be present and equal. Example: maps for supports with no curve id and curve id
        /// 2; querying 2 returns the second, querying 0 returns the first.
        /// </summary>
        private LineSupport GetLineSupport(long elementId, int curveIndex, out IdMapElem elem)
        {
            LineSupport ls = null;
            elem = null;
            if (RevitAccess.SessionData.LineSupportsIdMap.ByNativeId.ContainsKey(elementId))
            {

                foreach (var map in RevitAccess.SessionData.LineSupportsIdMap.ByNativeId[elementId])
                {
                    ls = RevitExporter.CurrentModelSMX.Data.LineSupportsById[map.SmxId];
                    int? crv = RevitExternalSmxParams.GetSmxRevitCurveId(ls);
                    if (curveIndex == 0)
                    {
                        if (crv == null || crv.Value == curveIndex)
                        {
                            elem = map;
                            break;
                        }
                    }
                    else
                    {
                        if (crv != null && crv.Value == curveIndex)
                        {
                            elem = map;
                            break;
                        }
                    }
                    // Resetting after each non-matching map means ls is non-null after the loop
                    // only when a break happened on a match, so a miss on the last map returns
                    // null.
                    ls = null;
                }
            }
            return ls;
        }

        /// <summary>
        /// Creates or updates the area support mapped to a boundary condition. When the element is
        /// already mapped and multiFace is set, the nodes of the incoming face are appended to the
        /// existing contour, skipping nodes already present, so several panel faces merge into one
        /// support; otherwise the contour is replaced. Example: existing nodes {1,2,3} and incoming
        /// face {3,4,5} with multiFace give {1,2,3,4,5}.
        /// </summary>
        private void AddAreaSupport(Autodesk.Revit.DB.Structure.BoundaryConditions areaBC, AreaSupportType areaSupportType, Contour contour, bool multiFace)
        {
            var map = RevitExporter.SessionData.AreaSupportsIdMap.ByNativeId[areaBC.Id.Value];
            AreaSupport asup;
            if (map == null)
            {
                asup = RevitExporter.CurrentModelSMX.Data.AddAreaSupport(areaSupportType.Id, contour);
                RevitAccess.SessionData.AddAreaSupport(areaBC.Id.Value, asup);
            }
            else
            {
                // The existing support is fetched through the single SMX id held by the map entry.
                asup = RevitExporter.CurrentModelSMX.Data.AreaSupportsById[map.SmxId];
                if (multiFace)
                {
                    foreach (var nd in contour.Nodes)
                    {
                        if (!asup.Contour.Nodes.Contains(nd))
                        {
                            asup.Contour.Nodes.Add(nd);
                        }
                    }
                }
                else
                {
                    asup.Contour = contour;
                }
                // Taking the id out of the deletion set keeps this support through the final
                // cleanup; repeated removals for later faces are harmless on a HashSet.
                _areaSupportsToDelete.Remove(asup.Id);
            }

            RevitExternalSmxParams.SetSmxRevitId(asup, areaBC.Id);
            asup.Selected = RevitAccess.IsSelected(areaBC, true);
        }

        /// <summary>
        /// Builds the point support type from six freedom flags and six spring values; a missing
        /// freedom parameter defaults to Fixed and a missing spring to 0.0, with translational and
        /// rotational springs read under different unit types.
        /// </summary>
        private void AddSupportPointBC(Autodesk.Revit.DB.Structure.BoundaryConditions pointBC)
        {
            PointSupportType psType = RevitExporter.CurrentModelSMX.Data.EnsurePointSupportType(SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_X, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamBCFreedom(pointBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_X, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltion),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_Y, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltion),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_Z, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltion),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X, 0.0, Autodesk.REX.Framework.EUnitType.utSpringRotational),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y, 0.0, Autodesk.REX.Framework.EUnitType.utSpringRotational),
                                                                                                SafeGetParamDouble(pointBC, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z, 0.0, Autodesk.REX.Framework.EUnitType.utSpringRotational));
            var rvtPt = pointBC.Point;
            // The Revit point is transformed into the SMX coordinate system before a node is
            // obtained for it.
            long node = RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(rvtPt)).Id;
            // Passing null as the connected element gives connected id -1, so only supports
            // without a connected element can be reused; the Stored origin separates these from
            // the Calculated supports derived from footings.
            AddPointSupport(psType.Id, node, pointBC, null, BoundaryConditionOrigin.Stored);
        }

        /// <summary>
        /// Line supports take four freedoms (three translations and rotation about X) and their
        /// springs are read with per-unit-length unit types.
        /// </summary>
        private void AddSupportLineBC(Autodesk.Revit.DB.Structure.BoundaryConditions lineBC)
        {
            LineSupportType lineSupportType = RevitExporter.CurrentModelSMX.Data.EnsureLineSupportType(SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_X, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamBCFreedom(lineBC, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_X, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerUnitLength),
                                                                                                        SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Y, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerUnitLength),
                                                                                                        SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_Z, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerUnitLength),
                                                                                                        SafeGetParamDouble(lineBC, BuiltInParameter.BOUNDARY_LINEAR_RESTRAINT_ROT_X, 0.0, Autodesk.REX.Framework.EUnitType.utSpringRotationalPerUnitLength));
            // A boundary condition with no curve, or whose tessellation is null, produces no
            // support here, so any SMX support it had stays in the deletion set and is removed at
            // the end of the export.
            var curve = lineBC.GetCurve();
            if (curve != null)
            {
                var pt = curve.Tessellate();
                if (pt != null)
                {
                    // Each tessellation vertex becomes an SMX node in SMX coordinates; the query
                    // is lazy and runs when the nodes are enumerated inside AddLineSupport.
                    IEnumerable<long> nodes = pt.Select(p => RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id);
                    nodes = PurgeDoubleIds(nodes);
                    AddLineSupport(lineSupportType.Id, nodes, lineBC, BoundaryConditionOrigin.Stored);
                }
                else
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Returns the SMX panel mapped to an analytical panel, floor or wall; any other element
        /// type, or one with no mapped panel, gives null.
        /// </summary>
        private object GetHostForSupport(Element elem)
        {
            if (elem is AnalyticalPanel)
            {
                Panel p = RevitAccess.SessionData.GetPanelOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                return (p != null) ? p : null;
            }
            else if (elem is Floor || elem is Wall)
            {
                Panel p = RevitAccess.SessionData.GetPanelOfRevitId(elem.Id.Value, RevitExporter.CurrentModelSMX);
                return (p != null) ? p : null;
            }
            return null;
        }

        /// <summary>
        /// Wraps GetLoops so an exception becomes a false result; Loops then stays the empty list
        /// assigned first, so callers can iterate it without a null check.
        /// </summary>
        private bool SafeGetLoops4BoundaryCondition(Autodesk.Revit.DB.Structure.BoundaryConditions BC, out IList<CurveLoop> Loops)
        {
            Loops = new List<CurveLoop>();
            try
            {
                Loops = BC.GetLoops();
                return true;
            }
            catch (System.Exception ex)
            {
                ex.Message.ToString();
                return false;
            }
        }

        /// <summary>
        /// Area supports take three translational freedoms with per-area spring units; the Revit
        /// curves are turned into an SMX contour by CreateSmxContour and passed on to
        /// AddAreaSupport together with the multiface flag.
        /// </summary>
        private void AddSupportArea(CurveArray curveArray, Autodesk.Revit.DB.Structure.BoundaryConditions areaBC, bool multiface)
        {
            AreaSupportType areaSupportType = RevitExporter.CurrentModelSMX.Data.EnsureAreaSupportType(SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_X, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_Y, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamBCFreedom(areaBC, BuiltInParameter.BOUNDARY_DIRECTION_Z, (int)BoundaryConditionsDegreesOfFreedom.Fixed),
                                                                                                        SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_X, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerArea),
                                                                                                        SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Y, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerArea),
                                                                                                        SafeGetParamDouble(areaBC, BuiltInParameter.BOUNDARY_AREA_RESTRAINT_Z, 0.0, Autodesk.REX.Framework.EUnitType.utSpringTransaltionPerArea));

            Contour contour = CreateSmxContour(curveArray);
            IEnumerable<long> nodes = new List<Autodesk.Revit.DB.XYZ>().Select(p => RevitExporter.CurrentModelSMX.Data.EnsureNode(RevitExporter.CSTransform.GetPointInCoordSystemSMX(p)).Id);
            nodes = PurgeDoubleIds(nodes);
            AddAreaSupport(areaBC, areaSupportType, contour, multiface);
        }

        /// <summary>
        /// Prefers the host panel's faces: every face that yields a Revit contour is added, with
        /// multiFace true when the panel has more than one face so later faces merge into the
        /// first. If there is no host panel or no face converts, falls back to the boundary
        /// condition's own loops, flattened into one curve array; if GetLoops fails, an empty array
        /// is passed on.
        /// </summary>
        private void AddSupportAreaBC(Autodesk.Revit.DB.Structure.BoundaryConditions areaBC)
        {
            CurveArray curveArray = null;

            if (areaBC.HostElementId != null)
            {
                Panel panel = null;
                var hostElement = RevitExporter.RevitDocument.GetElement(areaBC.HostElementId);
                panel = GetHostForSupport(hostElement) as Panel;
                if (panel != null)
                {
                    bool founded = false;
                    foreach (var face in panel.Faces)
                    {
                        curveArray = CreateRevitContour(face, RevitExporter.CurrentModelSMX.Data);
                        if (curveArray != null)
                        {
                            founded = true;
                            // multiFace is decided by the panel's face count, not by how many
                            // faces convert, so every face of a multi-face panel goes through the
                            // merge path once the support exists.
                            AddSupportArea(curveArray, areaBC, (panel.Faces.Count > 1));
                        }
                    }

                    if (founded)
                    {
                        // Returning here skips the loop-based fallback once at least one host face
                        // produced a contour.
                        return;
                    }
                }
            }

            if (curveArray == null)
            {
                curveArray = new Autodesk.Revit.DB.CurveArray();
                IList<CurveLoop> loops;
                if (SafeGetLoops4BoundaryCondition(areaBC, out loops))
                {
                    // All loops, outer and inner alike, are appended into one curve array with no
                    // separation between them.
                    foreach (CurveLoop loop in loops)
                    {
                        foreach (Autodesk.Revit.DB.Curve loopCurve in loop)
                        {
                            curveArray.Append(loopCurve);
                        }
                    }
                }
            }

            // multiFace is false here, so an existing support's contour is replaced by these loops
            // rather than merged.
            AddSupportArea(curveArray, areaBC, false);
        }

        /// <summary>
        /// Reads an integer parameter and casts it straight to the SMX freedom enum, so the Revit
        /// integer encoding and the enum values are treated as the same; a missing parameter yields
        /// the given default.
        /// </summary>
        private BoundaryConditionsDegreesOfFreedom SafeGetParamBCFreedom(Element element, BuiltInParameter builtInParameter, int defaultValue)
        {
            var p = element.get_Parameter(builtInParameter);
            if (p != null)
            {
                return (BoundaryConditionsDegreesOfFreedom)p.AsInteger();
            }
            return (BoundaryConditionsDegreesOfFreedom)defaultValue;
        }

        /// <summary>
        /// Derives point supports for a footing from the analytical members crossing it. For each
        /// potential neighbor that is an analytical member mapped to an SMX bar, it tests the bar's
        /// tessellation segment by segment (or the single start-end segment when there is no
        /// tessellation) and supports the segment endpoint nearer the first intersection. The
        /// member is recorded as the connected element, so one footing can hold one support per
        /// crossing member.
        /// </summary>
        private void AddSpreadFootingSupportGeometryBased(Autodesk.Revit.DB.FamilyInstance footing)
        {
            REXBoundBoxRevitElement elem;
            // A footing absent from the OctanElements lookup yields no support at all.
            bool elemFound = RevitAccess.CSTransform.OctanElements.TryGetValue(footing.Id.Value, out elem);

            if (elemFound)
            {
                var neighbors = elem.GetPotentialNeighbors();
                foreach (var item in neighbors)
                {
                    Element rvtEl = item.GetElement(RevitAccess.RevitDocument);
                    if (rvtEl != null && rvtEl is AnalyticalMember)
                    {
                        Bar bar = RevitAccess.SessionData.GetBarOfRevitId(rvtEl.Id.Value, RevitExporter.CurrentModelSMX);
                        if (bar != null)
                        {
                            Node crossingNode;
                            if (bar.Tessellation != null)
                            {
                                // Count - 1 iterations cover consecutive vertex pairs; four
                                // vertices give segments 0-1, 1-2 and 2-3.
                                for (int i = 0; i < bar.Tessellation.Count - 1; i++)
                                {
                                    crossingNode = IsSegmentCrossingGeometry(GetNode(bar.Tessellation[i]), GetNode(bar.Tessellation[i + 1]), elem);
                                    if (crossingNode != null)
                                    {
                                        // A support is added only when the node has none yet,
                                        // which avoids stacking a calculated support on a stored
                                        // one.
                                        if (RevitExporter.CurrentModelSMX.Data.GetPointSupportOfNode(crossingNode) == null)
                                        {
                                            AddPointSupport(-1, crossingNode.Id, footing, rvtEl, BoundaryConditionOrigin.Calculated);
                                        }
                                        // Stops at the first crossing segment even when no support
                                        // was added, so each member contributes at most one node
                                        // from its tessellation.
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                Node n = IsSegmentCrossingGeometry(GetNode(bar.StartNode), GetNode(bar.EndNode), elem);
                                if (n != null)
                                {
                                    if (RevitExporter.CurrentModelSMX.Data.GetPointSupportOfNode(n) == null)
                                    {
                                        AddPointSupport(-1, n.Id, footing, rvtEl, BoundaryConditionOrigin.Calculated);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Converts both nodes to Revit coordinates, intersects the segment with the element's
        /// geometry and returns whichever node lies closer to the first intersection point, or null
        /// when there is none. Example: endpoints at z=0 and z=10 with the first hit at z=1 return
        /// node1; a tie returns node2 because the comparison is strict.
        /// </summary>
        private Node IsSegmentCrossingGeometry(Node node1, Node node2, REXBoundBoxRevitElement element)
        {
            XYZ pt0 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(node1, true);
            XYZ pt1 = RevitAccess.CSTransform.GetCoordsOfNodeInRevitCS(node2, true);

            REXxyz p1 = new REXxyz(pt0.X, pt0.Y, pt0.Z);
            REXxyz p2 = new REXxyz(pt1.X, pt1.Y, pt1.Z);

            var inter = element.GetIntersectionsWithLine(p1, p2);
            if (inter.Count > 0)
            {
                XYZ iPoint = new XYZ(inter[0].x, inter[0].y, inter[0].z);
                return (iPoint.DistanceTo(pt0) < iPoint.DistanceTo(pt1)) ? node1 : node2;
            }
            return null;
        }

        /// <summary>
        /// Imports supports from base plan
        /// </summary>
        public void ImportFromSMX(TransferPlan plan)
        {
            // Footing symbols are cached before the point supports are imported because
            // CreateStructuralFooting picks its symbol from CachedFootingSymbols; the cache is
            // reset once all three kinds are done.
            RevitAccess.CachedFootingSymbolsCreate();

            ImportPointSupportsFromSmx(plan);
            ImportLineSupportsFromSmx(plan);
            ImportAreaSupportsFromSmx(plan);

            RevitAccess.CachedFootingSymbolsReset();
        }

        private void ImportAreaSupportsFromSmx(TransferPlan plan)
        {
            // Only add and replace actions on the area-support table are handled; every other kind
            // is ignored here.
            var sps = plan.Actions.Where(a => a.AffectedTable == ETable.kAreaSupport && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Replace)).ToList();

            MessageStartElementsProcess(typeof(AreaSupport), RevitImporter.ImportedModelSMX.Data.AreaSupports.Count);

            foreach (TransferAction ta in sps)
            {
                AreaSupport ps = (AreaSupport)plan.getIncomingEntity(ta);
                foreach (Curve c in ps.Contour.Curves)
                {
                    // An empty tessellation list is turned into null before import, so later code
                    // sees a single representation for a curve without tessellation.
                    if ((c.Tessellation != null) && (c.Tessellation.Count == 0))
                    {
                        c.Tessellation = null;
                    }
                }

                // Supports whose origin is ConnectedElement are not imported; the tessellation
                // clean-up above still applies to them.
                if (ps.Origin != BoundaryConditionOrigin.ConnectedElement)
                {
                    base.ImportElement<AreaSupport>(plan, ta);
                }
            }

            MessageEndElementsProcess(typeof(AreaSupport));
        }

        private void ImportLineSupportsFromSmx(TransferPlan plan)
        {
            // Line supports are imported for every add or replace action, with no origin filter,
            // unlike points and areas.
            var sps = plan.Actions.Where(a => a.AffectedTable == ETable.kLineSupport && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Replace)).ToList();

            MessageStartElementsProcess(typeof(LineSupport), RevitImporter.ImportedModelSMX.Data.LineSupports.Count);

            foreach (TransferAction ta in sps)
            {
                base.ImportElement<LineSupport>(plan, ta);
            }

            MessageEndElementsProcess(typeof(LineSupport));
        }

        private void ImportPointSupportsFromSmx(TransferPlan plan)
        {
            var sps = plan.Actions.Where(a => a.AffectedTable == ETable.kPointSupport && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Replace)).ToList();

            MessageStartElementsProcess(typeof(PointSupport), RevitImporter.ImportedModelSMX.Data.PointSupports.Count);

            foreach (TransferAction ta in sps)
            {
                // An action is imported only when none of its incoming point supports has the
                // ConnectedElement origin.
                if (!plan.getIncomingEntities<PointSupport>(ta).Any(ps => ps.Origin == BoundaryConditionOrigin.ConnectedElement))
                {
                    base.ImportElement<PointSupport>(plan, ta);
                }
            }

            MessageEndElementsProcess(typeof(PointSupport));
        }

        /// <summary>
        /// Accepts any existing Revit element that is a BoundaryConditions, whatever Tsmx is; a
        /// footing or any other element gives false.
        /// </summary>
        protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
        {
            if (rvtElement is BoundaryConditions)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Routes the lookup by SMX type: line supports match on their stored curve id, point
        /// supports on their stored connected element id, with -1 when absent, and area supports
        /// use the base lookup. Any other type yields no existing element and a null map entry.
        /// </summary>
        protected override Schema.Element GetExistingElement<T, TBase>(int revitId, Schema.Element importedElement, out IdMapElem mapElem)
        {
            if (typeof(T) == typeof(LineSupport))
            {
                int? curveIndex = RevitExternalSmxParams.GetSmxRevitCurveId(importedElement);
                int crvIdx = (curveIndex == null) ? -1 : curveIndex.Value;
                return GetLineSupport(revitId, crvIdx, out mapElem);
            }

            if (typeof(T) == typeof(PointSupport))
            {
                int? connectedElem = RevitExternalSmxParams.GetSmxSupportedRevitId(importedElement);
                int connectedRevitId = (connectedElem != null) ? connectedElem.Value : -1;
                return GetPointSupport(revitId, connectedRevitId, out mapElem);
            }

            if (typeof(T) == typeof(AreaSupport))
            {
                return base.GetExistingElement<T, TBase>(revitId, importedElement, out mapElem);
            }

            mapElem = null;
            return null;
        }

        /// <summary>
        /// For point supports, first tries a point boundary condition on a mapped analytical member
        /// and, if none can be made, returns a footing from EnsureStructuralFooting. Line and area
        /// supports return a boundary condition or null. createInSMXIffailed is false for all three
        /// kinds. If the imported element does not cast to the expected type, control falls through
        /// to the base implementation.
        /// </summary>
        protected override Element CreateNewRevitElement<T>(Schema.Element importedElement, out bool createInSMXIffailed)
        {
            if (typeof(T) == typeof(PointSupport))
            {
                createInSMXIffailed = false;
                PointSupport pointSupport = importedElement as PointSupport;
                if (pointSupport != null)
                {
                    int? connectedElem = RevitExternalSmxParams.GetSmxSupportedRevitId(pointSupport);
                    int connectedRevitId = (connectedElem != null) ? connectedElem.Value : -1;
                    Element boundaryCondition = CreatePointBoundaryCondition(pointSupport, connectedRevitId);
                    if (boundaryCondition != null)
                    {
                        return boundaryCondition;
                    }

                    return EnsureStructuralFooting(pointSupport);
                }
            }
            else if (typeof(T) == typeof(LineSupport))
            {
                createInSMXIffailed = false;
                LineSupport lineSupport = importedElement as LineSupport;
                if (lineSupport != null)
                {
                    int? connectedElem = RevitExternalSmxParams.GetSmxSupportedRevitId(lineSupport);
                    int connectedRevitId = (connectedElem != null) ? connectedElem.Value : -1;
                    return CreateLineBoundaryCondition(lineSupport, connectedRevitId);
                }
            }
            else if (typeof(T) == typeof(AreaSupport))
            {
                createInSMXIffailed = false;
                AreaSupport areaSupport = importedElement as AreaSupport;
                if (areaSupport != null)
                {
                    int? connectedElem = RevitExternalSmxParams.GetSmxSupportedRevitId(areaSupport);
                    int connectedRevitId = (connectedElem != null) ? connectedElem.Value : -1;
                    return CreateAreaBoundaryCondition(areaSupport, connectedRevitId);
                }
            }

            return base.CreateNewRevitElement<T>(importedElement, out createInSMXIffailed);
        }

        /// <summary>
        /// Only point supports paired with an existing boundary condition are updated; other
        /// support types, and point supports backed by a footing, are left unchanged.
        /// </summary>
        protected override void UpdateRevitElement<T>(Schema.Element importedElement, Element revitElement)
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

        /// <summary>
        /// Finds an analytical member to attach to: the one mapped from the bar of the connected
        /// element, or else a bar that starts or ends at the support's node, found through a box
        /// query around the node. When several bars share the node, the last one enumerated wins.
        /// Returns null when no member or reference is found, which makes the caller fall back to a
        /// footing.
        /// </summary>
        private BoundaryConditions CreatePointBoundaryCondition(PointSupport pointSupport, int connectedElemId)
        {
            AnalyticalMember analyticalMember = null;
            Node node = RevitImporter.ImportedModelSMX.Data.NodesById[pointSupport.Node];
            XYZ point = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z));

            if (connectedElemId > -1)
            {
                Bar bar = RevitImporter.ImportedSessionData.GetBarOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                if (bar != null)
                {
                    analyticalMember = RevitAccess.Bars.GetMappedImportedElementAM(bar.Id);
                }
            }
            else
            {
                foreach (var b in RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Bar>(node.GetBox3D()))
                {
                    if (b.StartNode == node.Id || b.EndNode == node.Id)
                    {
                        analyticalMember = RevitImporter.Bars.GetMappedImportedElementAM(b.Id);
                    }
                }
            }

            if (analyticalMember != null)
            {
                // The reference is taken at the member end nearer the support point.
                Autodesk.Revit.DB.Reference reference = PickPointReference(analyticalMember, point);
                if (reference != null)
                {
                    PointSupportType pointSupportType;
                    if(RevitImporter.ImportedModelSMX.Data.PointSupportTypesById.ContainsKey(pointSupport.PointSupportTypeId))
                        pointSupportType = RevitImporter.ImportedModelSMX.Data.PointSupportTypesById[pointSupport.PointSupportTypeId];
                    else
                    {
                        // A missing support type falls back to all six directions Fixed, with the
                        // spring values left at their defaults.
                        pointSupportType = new PointSupportType()
                        {
                            UX = BoundaryConditionsDegreesOfFreedom.Fixed,
                            UY = BoundaryConditionsDegreesOfFreedom.Fixed,
                            UZ = BoundaryConditionsDegreesOfFreedom.Fixed,
                            RX = BoundaryConditionsDegreesOfFreedom.Fixed,
                            RY = BoundaryConditionsDegreesOfFreedom.Fixed,
                            RZ = BoundaryConditionsDegreesOfFreedom.Fixed
                        };
                    }
                    // Each freedom is converted with GetTransRotValue and passed alongside its
                    // spring value.
                    return RevitAccess.RevitDocument.Create.NewPointBoundaryConditions(reference,
                        GetTransRotValue(pointSupportType.UX), pointSupportType.UXSpring,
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
        /// Walks consecutive node pairs and returns the boundary condition made for the first pair
        /// that can be matched to a panel reference; remaining pairs are not looked at. Without a
        /// connected element, a panel qualifies when it lies near both nodes and one of its face
        /// contours has the two nodes as adjacent vertices in either order. Returns null when no
        /// pair matches or the support has fewer than two nodes.
        /// </summary>
        private BoundaryConditions CreateLineBoundaryCondition(LineSupport lineSupport, int connectedElemId)
        {
            // The (i + 1) < Count test keeps the pair inside the list; with three nodes the pairs
            // are 0-1 and 1-2.
            for (int i = 0; (i + 1) < lineSupport.Nodes.Count; i++)
            {
                Element elementLine = null;
                Node node1 = RevitImporter.ImportedModelSMX.Data.NodesById[lineSupport.Nodes[i]];
                Node node2 = RevitImporter.ImportedModelSMX.Data.NodesById[lineSupport.Nodes[i + 1]];

                XYZ point1 = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node1.X, node1.Y, node1.Z));
                XYZ point2 = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node2.X, node2.Y, node2.Z));

                if (connectedElemId > -1)
                {
                    Panel panel = RevitImporter.ImportedSessionData.GetPanelOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                    if (panel != null)
                    {
                        elementLine = RevitAccess.Panels.GetMappedImportedElement(panel.Id);
                    }
                }
                else
                {
                    var panels1 = new HashSet<long>(RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node1.GetBox3D()).Select(b => b.Id));
                    IEnumerable<long> panels2 = RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node2.GetBox3D()).Select(b => b.Id);
                    // Keeping only panels near both nodes shrinks the candidates before the
                    // contour scan below.
                    panels1.IntersectWith(panels2);

                    foreach (Panel panel in panels1.Select(id => RevitImporter.ImportedModelSMX.Data.PanelsById[id]))
                    {
                        foreach (Contour contour in panel.Faces)
                        {
                            for (int j = 0; j < contour.Nodes.Count; j++)
                            {
                                // The modulo wraps the last vertex to the first, so for contour
                                // [4,7,9] the step j=2 pairs 9 with 4; since && binds tighter than
                                // ||, each side tests one direction of the edge.
                                if (contour.Nodes[j] == node1.Id && contour.Nodes[(j + 1) % contour.Nodes.Count] == node2.Id ||
                                    contour.Nodes[j] == node2.Id && contour.Nodes[(j + 1) % contour.Nodes.Count] == node1.Id)
                                {
                                    elementLine = RevitImporter.Panels.GetMappedImportedElement(panel.Id);
                                    if (elementLine != null)
                                    {
                                        break;
                                    }
                                }
                            }
                            if (elementLine != null)
                            {
                                break;
                            }
                        }
                        if (elementLine != null)
                        {
                            break;
                        }
                    }
                }

                if (elementLine != null)
                {
                    // PickLineReference chooses the panel's outer-contour curve closest to the two
                    // points.
                    Autodesk.Revit.DB.Reference reference = PickLineReference(elementLine, point1, point2);
                    if (reference != null)
                    {
                        LineSupportType lineSupportType;
                        if (RevitImporter.ImportedModelSMX.Data.LineSupportTypesById.ContainsKey(lineSupport.LineSupportTypeId))
                            lineSupportType = RevitImporter.ImportedModelSMX.Data.LineSupportTypesById[lineSupport.LineSupportTypeId];
                        else
                        {
                            lineSupportType = new LineSupportType()
                            {
                                UX = BoundaryConditionsDegreesOfFreedom.Fixed,
                                UY = BoundaryConditionsDegreesOfFreedom.Fixed,
                                UZ = BoundaryConditionsDegreesOfFreedom.Fixed,
                                RX = BoundaryConditionsDegreesOfFreedom.Fixed
                            };
                        }
                        return RevitAccess.RevitDocument.Create.NewLineBoundaryConditions(reference,
                            GetTransRotValue(lineSupportType.UX), lineSupportType.UXSpring,
                            GetTransRotValue(lineSupportType.UY), lineSupportType.UYSpring,
                            GetTransRotValue(lineSupportType.UZ), lineSupportType.UZSpring,
                            GetTransRotValue(lineSupportType.RX), lineSupportType.RXSpring);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Without a connected element, a panel is chosen when it lies near the first two contour
        /// nodes and one of its faces has exactly the same node set as the support's contour.
        /// Contours with fewer than two nodes return null at once, since the first two nodes are
        /// needed for the panel search and PickAreaReference sums two distances.
        /// </summary>
        private BoundaryConditions CreateAreaBoundaryCondition(AreaSupport areaSupport, int connectedElemId)
        {
            if (areaSupport.Contour.Nodes.Count < 2)
            {
                return null;
            }

            Element elementArea = null;

            if (connectedElemId > -1)
            {
                Panel panel = RevitImporter.ImportedSessionData.GetPanelOfRevitId(connectedElemId, RevitImporter.ImportedModelSMX);
                if (panel != null)
                {
                    elementArea = RevitAccess.Panels.GetMappedImportedElement(panel.Id);
                }
            }
            else
            {
                Node node1 = RevitImporter.ImportedModelSMX.Data.NodesById[areaSupport.Contour.Nodes[0]];
                Node node2 = RevitImporter.ImportedModelSMX.Data.NodesById[areaSupport.Contour.Nodes[1]];

                HashSet<long> panels1 = new HashSet<long>(RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node1.GetBox3D()).Select(b => b.Id));
                IEnumerable<long> panels2 = RevitImporter.ImportedModelSMX.Data.GetElementsIntersectBox<Panel>(node2.GetBox3D()).Select(b => b.Id);
                panels1.IntersectWith(panels2);

                IEnumerable<Panel> panels = panels1.Select(id => RevitImporter.ImportedModelSMX.Data.PanelsById[id]);
                var contourNds = new HashSet<long>(areaSupport.Contour.Nodes);

                foreach (Panel panel in panels)
                {
                    foreach (Contour contour in panel.Faces)
                    {
                        var contourNds2 = new HashSet<long>(contour.Nodes);
                        // SetEquals ignores order and duplicates, so contour {1,2,3} matches a
                        // face listed as [3,1,2].
                        if (contourNds2.SetEquals(contourNds))
                        {
                            elementArea = RevitImporter.Panels.GetMappedImportedElement(panel.Id);
                        }
                        if (elementArea != null)
                        {
                            break;
                        }
                    }
                    if (elementArea != null)
                    {
                        break;
                    }
                }
            }

            if (elementArea != null)
            {
                // All contour nodes are converted to Revit coordinates so PickAreaReference can
                // compare them with the panel's curves.
                var ptsInRevitCs = areaSupport.Contour.Nodes.Select(
                        nodeId =>
                        {
                            var nd = RevitImporter.ImportedModelSMX.Data.NodesById[nodeId];
                            return RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(nd.X, nd.Y, nd.Z));
                        }).ToList();

                Autodesk.Revit.DB.Reference reference = PickAreaReference(elementArea, ptsInRevitCs);

                if (reference != null)
                {
                    AreaSupportType areaSupportType;
                    if (RevitImporter.ImportedModelSMX.Data.AreaSupportTypesById.ContainsKey(areaSupport.AreaSupportTypeId))
                        areaSupportType = RevitImporter.ImportedModelSMX.Data.AreaSupportTypesById[areaSupport.AreaSupportTypeId];
                    else
                    {
                        // A missing support type falls back to all three translations Fixed, with
                        // default spring values.
                        areaSupportType = new AreaSupportType()
                        {
                            UX = BoundaryConditionsDegreesOfFreedom.Fixed,
                            UY = BoundaryConditionsDegreesOfFreedom.Fixed,
                            UZ = BoundaryConditionsDegreesOfFreedom.Fixed
                        };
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
        /// Reuses the Revit footing recorded on the base model's point support at the same
        /// location, if there is one; otherwise creates a new footing at the node.
        /// </summary>
        private FamilyInstance EnsureStructuralFooting(PointSupport pointSupport)
        {
            FamilyInstance structuralFooting = null;
            Node node = RevitImporter.ImportedModelSMX.Data.NodesById[pointSupport.Node];
            XYZ point = RevitAccess.CSTransform.GetPointInCoordSystemRevit(new Point3D(node.X, node.Y, node.Z));

            // The base model node is looked up by the imported node's position, so a match needs a
            // node at that point in the base model.
            Node existingNode = RevitImporter.CurrentPlan.BaseModel.Data.GetExistingNode(node.GetPoint3D());
            PointSupport ps = existingNode != null ? RevitImporter.CurrentPlan.BaseModel.Data.GetPointSupportOfNode(existingNode) : null;
            if (ps != null)
            {
                long? revitId = RevitExternalSmxParams.GetSmxRevitId(ps);
                if (revitId != null)
                {
                    // The stored Revit id is wrapped in an ElementId to fetch the element from the
                    // current document.
                    structuralFooting = (FamilyInstance)RevitAccess.RevitDocument.GetElement(new ElementId(revitId.Value));
                }
            }

            if (structuralFooting == null)
            {
                structuralFooting = CreateStructuralFooting(pointSupport, point);
            }

            return structuralFooting;
        }

        /// <summary>
        /// Places a footing at the point's X and Y with Z set to zero, on the level nearest the
        /// original point, using the first cached symbol in the structural foundation category. A
        /// missing symbol or level, or any exception, yields null.
        /// </summary>
        private FamilyInstance CreateStructuralFooting(PointSupport pointSupport, XYZ pt)
        {
            FamilyInstance structuralFooting = null;
            try
            {
                //Set footing pos and base level
                XYZ pos = new Autodesk.Revit.DB.XYZ(pt.X, pt.Y, 0);
                Level baseLevel = null;
                // Level with smaller distance to footing
                baseLevel = this.RevitAccess.Levels.NearestLevel(pt);

                // Get Structural Footing symbol from var (CachedFootingSymbol)    
                FamilySymbol symb = null;
                if (RevitAccess.CachedFootingSymbols.Count() > 0)
                {
                    foreach (FamilySymbol s in RevitAccess.CachedFootingSymbols)
                    {
                        if (s != null)
                        {
                            if (s.Category != null)
                            {
                                // The category id is compared as a long value against the built-in
                                // structural foundation category.
                                if (s.Category.Id.Value == (long)BuiltInCategory.OST_StructuralFoundation)
                                {
                                    symb = s;
                                    break;
                                }
                            }
                        }
                    }
                }


                // Both a symbol and a level are required; the symbol is activated before
                // NewFamilyInstance, which Revit requires when placing an inactive symbol.
                if ((symb != null) && (baseLevel != null))
                {
                    // Create new family instance
                    symb.Activate();
                    structuralFooting = RevitAccess.RevitDocument.Create.NewFamilyInstance(pos, symb, baseLevel, Autodesk.Revit.DB.Structure.StructuralType.Footing);
                }
            }
            catch
            {
                structuralFooting = null;
            }
            return structuralFooting;
        }

        #region Converters of SMX data types to Revit data types.

        /// <summary>
        /// Maps SMX freedoms to Revit translation and rotation values: Free becomes Release, and
        /// any unlisted value falls back to Fixed.
        /// </summary>
        private TranslationRotationValue GetTransRotValue(BoundaryConditionsDegreesOfFreedom boundCondDOF)
        {
            switch (boundCondDOF)
            {
                case BoundaryConditionsDegreesOfFreedom.Fixed: return TranslationRotationValue.Fixed;
                case BoundaryConditionsDegreesOfFreedom.Free: return TranslationRotationValue.Release;
                case BoundaryConditionsDegreesOfFreedom.Spring: return TranslationRotationValue.Spring;
                default: return TranslationRotationValue.Fixed;
            }
        }

        #endregion

        #region Pick elements of the model (needed by BoundaryConditions creation method)

        /// <summary>
        /// Chooses the member end nearer the point, with ties going to the end point, and returns
        /// the member's reference for that end through an analytical selector.
        /// </summary>
        private Autodesk.Revit.DB.Reference PickPointReference(AnalyticalMember analyticalMember, XYZ point)
        {
            Autodesk.Revit.DB.Reference reference = null;

            Autodesk.Revit.DB.Curve curve = analyticalMember.GetCurve();
            XYZ startPoint = curve.GetEndPoint(0);
            XYZ endPoint = curve.GetEndPoint(1);
            if (point.DistanceTo(startPoint) < point.DistanceTo(endPoint))
            {
                reference = curve.GetEndPointReference(0);
                var am = new AnalyticalModelSelector(curve, AnalyticalCurveSelector.StartPoint);
                reference = analyticalMember.GetReference(am);
                return reference;
            }
            reference = curve.GetEndPointReference(1);
            AnalyticalModelSelector am2 = new AnalyticalModelSelector(curve, AnalyticalCurveSelector.EndPoint);
            reference = analyticalMember.GetReference(am2);
            return reference;
        }

        /// <summary>
        /// Scores each outer-contour curve by the smaller of the two endpoint pairings' summed
        /// distances, so a curve drawn in either direction can match; the lowest score wins and its
        /// whole-curve reference is returned. Example: points (0,0) and (5,0) against a curve from
        /// (5,0) to (0,0) score 0 through the swapped pairing. Non-panel elements give null.
        /// </summary>
        private Autodesk.Revit.DB.Reference PickLineReference(Element element, XYZ point0, XYZ point1)
        {
            AnalyticalPanel panel = element as AnalyticalPanel;
            if (panel != null)
            {
                Autodesk.Revit.DB.Curve closestCurve = null;
                var curves = panel.GetOuterContour().ToList();
                double minDist = double.MaxValue;

                foreach (var curve in curves)
                {
                    var startPoint = curve.GetEndPoint(0);
                    var endPoint = curve.GetEndPoint(1);
                    double endpointDistance = Math.Min(point0.DistanceTo(startPoint) + point1.DistanceTo(endPoint),
                                                     point0.DistanceTo(endPoint) + point1.DistanceTo(startPoint));
                    if (endpointDistance < minDist)
                    {
                        closestCurve = curve;
                        minDist = endpointDistance;
                    }
                }

                var am = new AnalyticalModelSelector(closestCurve, AnalyticalCurveSelector.WholeCurve);
                return panel.GetReference(am);
            }
            return null;
        }

        /// <summary>
        /// For each outer-contour curve, takes every point's distance to the nearer curve endpoint
        /// and sums the two smallest; the lowest sum wins and its whole-curve reference is
        /// returned. Example: points (0,0), (4,0), (4,3) against the curve (0,0)-(4,0) give
        /// distances 0, 0 and 3, so the sum is 0.
        /// </summary>
        private Autodesk.Revit.DB.Reference PickAreaReference(Element element, List<XYZ> pts)
        {
            AnalyticalPanel panel = element as AnalyticalPanel;
            if (panel != null)
            {
                Autodesk.Revit.DB.Curve closestCurve = null;
                var curves = panel.GetOuterContour().ToList();
                double minDist = double.MaxValue;

                foreach (var curve in curves)
                {
                    var startPoint = curve.GetEndPoint(0);
                    var endPoint = curve.GetEndPoint(1);
                    var distsToSegment = new List<double>();
                    foreach (var pt in pts)
                    {
                        double endpointDistance = Math.Min(pt.DistanceTo(startPoint), pt.DistanceTo(endPoint));
                        distsToSegment.Add(endpointDistance);
                    }
                    // Sorting ascending puts the two smallest distances at indexes 0 and 1; at
                    // least two points are needed for that.
                    distsToSegment.Sort();
                    double distanceSum = distsToSegment[0] + distsToSegment[1];
                    if (distanceSum < minDist)
                    {
                        closestCurve = curve;
                        minDist = distanceSum;
                    }
                }

                var am = new AnalyticalModelSelector(closestCurve, AnalyticalCurveSelector.WholeCurve);
                return panel.GetReference(am);
            }

            return null;
        }

        #endregion

        /// <summary>
        /// Sets the preset by testing the support type against the fixed, pinned and roller
        /// patterns in that order, writing 0, 1 or 2; any other pattern writes 3 and then sets
        /// every direction and spring explicitly. Spring values are not written for the three
        /// patterns. The support type is read directly by its id from the given model.
        /// </summary>
        private void UpdatePointBoundaryCondition(PointSupport pointSupport, SMXModel model, BoundaryConditions boundaryCondition)
        {
            PointSupportType pointSupportType = model.PointSupportTypesById[pointSupport.PointSupportTypeId];
            if (IsSupportFixed(pointSupportType))
            {
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_PARAM_PRESET, 0);
            }
            else if (IsSupportPinned(pointSupportType))
            {
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_PARAM_PRESET, 1);
            }
            else if (IsSupportRoller(pointSupportType))
            {
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_PARAM_PRESET, 2);
            }
            else
            {
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_PARAM_PRESET, 3);
                // Freedoms are written as their enum integer values, the reverse of the cast in
                // SafeGetParamBCFreedom.
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_X, (int)pointSupportType.UX);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_Y, (int)pointSupportType.UY);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_Z, (int)pointSupportType.UZ);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_ROT_X, (int)pointSupportType.RX);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Y, (int)pointSupportType.RY);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_DIRECTION_ROT_Z, (int)pointSupportType.RZ);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_X, pointSupportType.UXSpring);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_Y, pointSupportType.UYSpring);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_Z, pointSupportType.UZSpring);
                // Rotational springs are divided by a constant before being written, while the
                // translational springs above are written unchanged.
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_X, pointSupportType.RXSpring / 0.09290304);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Y, pointSupportType.RYSpring / 0.09290304);
                REXGeometryRvt.SetParameter(boundaryCondition, BuiltInParameter.BOUNDARY_RESTRAINT_ROT_Z, pointSupportType.RZSpring / 0.09290304);
            }
        }

        /// <summary>
        /// True only when all six directions are Fixed; spring values play no part.
        /// </summary>
        private bool IsSupportFixed(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.Fixed)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// True when all three rotations are Free and all three translations are Fixed.
        /// </summary>
        private bool IsSupportPinned(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.Fixed
                && pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.Fixed)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// True when all three rotations and the X and Y translations are Free and only the Z
        /// translation is Fixed.
        /// </summary>
        private bool IsSupportRoller(PointSupportType pointSupportType)
        {
            if (pointSupportType.RX == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.RY == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.RZ == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.UX == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.UY == BoundaryConditionsDegreesOfFreedom.Free
                && pointSupportType.UZ == BoundaryConditionsDegreesOfFreedom.Fixed)
            {
                return true;
            }
            return false;
        }
    }
}
