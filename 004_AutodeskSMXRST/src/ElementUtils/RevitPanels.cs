/*
 * Moves structural panels between the Revit model and an SMX model in both directions. On export,
 * ExportToSMX takes the walls and floors queued for export and reads each one's analytical outline
 * into face and hole curve arrays through the GetRevitPanel overloads. It turns those arrays into
 * contours, then either updates the SMX panel already mapped in session data or adds a new one,
 * and finally removes SMX panels that no exported element claimed. On import, ImportFromSMX keeps
 * only panel create and update actions from the transfer plan and passes each one to the inherited
 * ImportElement. The CreateNewRevitElement and UpdateRevitElement overrides record the resulting
 * Revit element in _MappedImportedElements under its SMX id, and later lookups such as
 * GetMappedImportedElement read that map.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RST.ElementUtils;
using Autodesk.Revit.DB;
using Autodesk.SMX.Core;
using System.Globalization;
using Floor = Autodesk.Revit.DB.Floor;
using Wall = Autodesk.Revit.DB.Wall;
using Element = Autodesk.Revit.DB.Element;
using Panel = Autodesk.SMX.Core.Schema.Panel;
using Autodesk.SMX.RST.Geometry;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.SMX.RST.ElementUtils
{
    /// <summary>
    /// Uses the progress messages and the ImportElement flow of RevitBaseTool; the overrides below
    /// supply the wall and floor checks, creation and update for panels.
    /// </summary>
    public class RevitPanels : RevitBaseTool
    {
        #region Class data
        /// <summary>
        /// Maps an SMX panel id to the Revit wall or floor created or updated for it. ImportFromSMX
        /// replaces the map at its start, so it only holds pairs from the current import.
        /// Dictionary.Add throws if the same id is recorded twice in one import.
        /// </summary>
        Dictionary<int, Element> _MappedImportedElements;
        #endregion

        public RevitPanels(RevitAccess revitAccess) : base(revitAccess)
        {
            _MappedImportedElements = new Dictionary<int, Element>();
        }

        public override void ExportToSMX()
        {
            // When panel export is turned off, the method returns before RemovePanels, so existing
            // SMX panels are left as they are.
            if (!RevitExporter.Settings.ExportPanels)
                return;

            // Only Floor and Wall instances are exported, and other element kinds in the export
            // set are ignored. The query is lazy and is evaluated again by Count and by the
            // foreach.
            var panelElements = RevitExporter.Elements2Export.Values.Where(e => e is Floor || e is Wall);

            // Starts with the id of every panel already in the SMX model. Each panel handled in
            // the loop removes its own id, so the ids left at the end belong to panels that no
            // exported element claimed.
            HashSet<int> existingPanelsIds = new HashSet<int>(RevitExporter.CurrentModelSMX.Data.Panels.Select(p => p.Id));

            MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Panel), panelElements.Count());

            foreach (Element e in panelElements)
            {
                MessageProcessElement(typeof(Autodesk.SMX.Core.Schema.Panel), e.Name);
                // A null entry here means no SMX panel is mapped to this element yet, which
                // selects the create branch further down.
                var panelToExportFromSessionData = RevitExporter.SessionData.PanelsIdMap.ByNativeId[e.Id.IntegerValue];
                List<CurveArray> faces = null;
                List<CurveArray> holes = null;
                // All three values start at zero, meaning "no local direction". Walls set xHeight
                // and floors set the cosine and sine, so the LocalDirectionX block runs for both
                // kinds.
                double xDirCos = 0, xDirSin = 0, xHeight = 0;
                PanelStructuralType? structuralType = null;
                HostObjAttributes panelType;


                if (e is Wall)
                {
                    Wall wall = (e as Wall);
                    // A wall without a usable outline is skipped. If an SMX panel was mapped to
                    // it, that panel's id stays in existingPanelsIds and the panel is removed at
                    // the end.
                    if (!GetRevitPanel(wall, out faces, out holes))
                        continue;

                    if (IsCurtainWall(wall))
                        structuralType = PanelStructuralType.CurtainWall;
                    else
                        structuralType = PanelStructuralType.Wall;

                    panelType = wall.WallType;
                    // With zero cosine and sine, a wall's local direction string comes out as
                    // "0.00 0.00 -1.00".
                    xHeight = -1;
                }
                else if (e is Floor)
                {
                    Floor floor = (e as Floor);
                    if (!GetRevitPanel(floor, out faces, out holes))
                        continue;
                    structuralType = PanelStructuralType.Slab;
                    panelType = floor.FloorType;

                    // Cosine and sine of an angle are never both zero, so every exported floor
                    // gets a LocalDirectionX. For example, an angle of π/2 gives "0.00 1.00 0.00".
                    double spanDirAngle = floor.SpanDirectionAngle;

                    xDirCos = Math.Cos(spanDirAngle);
                    xDirSin = Math.Sin(spanDirAngle);
                }
                else
                    continue;

                // Each Revit curve array becomes one SMX contour. Faces and holes stay in separate
                // lists so the outer and inner roles are kept.
                List<Contour> facesContours = new List<Contour>();
                List<Contour> holesContours = new List<Contour>();

                foreach (CurveArray arr in faces)
                    facesContours.Add(CreateSmxContour(arr));

                foreach (CurveArray arr in holes)
                    holesContours.Add(CreateSmxContour(arr));

                Panel panelNew;

                if (panelToExportFromSessionData != null)//db element already exists - let's update it
                {
                    // UpdatePanel replaces the geometry of the panel found by SmxId and returns
                    // that panel, so the assignments below modify the existing SMX panel instead
                    // of a copy.
                    panelNew = RevitExporter.CurrentModelSMX.Data.UpdatePanel(panelToExportFromSessionData.SmxId, facesContours, holesContours);
                }
                else
                {
                    // A new panel gets only its geometry here. Name, structural type, section,
                    // direction and selection are filled in below, the same way as for an updated
                    // panel.
                    panelNew = new Panel
                    {
                        Faces = new System.Collections.ObjectModel.ObservableCollection<Contour>(facesContours),
                        Holes = new System.Collections.ObjectModel.ObservableCollection<Contour>(holesContours),
                    };

                    RevitExporter.CurrentModelSMX.Data.Panels.Add(panelNew);
                }

                //Get analyzed panel elements
                var analyticalModel = e.GetAnalyticalModel();
                // Without an analytical model, the Revit name from the analyzed id and AnalyzeAs
                // are left unchanged.
                if (analyticalModel != null)
                {
                    // SIT custom parameter
                    Parameter parAnalNum = analyticalModel.get_Parameter(BuiltInParameter.ANALYTICAL_ELEMENT_ANALYZED_ELEM_ID_PARAM);
                    if (parAnalNum != null)
                    {
                        int analyzedId = parAnalNum.AsInteger();
                        // An analyzed id of zero is treated as unset and does not overwrite the
                        // panel's Revit name.
                        if (analyzedId != 0)
                            RevitExternalSmxParams.SetSmxRevitName(panelNew, analyzedId.ToString());
                    }

                    panelNew.AnalyzeAs = GetAnalyzeAs(analyticalModel);
                }

                //Get JTR parameters
                RevitExternalSmxParams.SetSmxRevitId(panelNew, e.Id);

                {
                    // The element's Mark becomes the panel name. A missing or empty Mark keeps
                    // whatever name the panel already has.
                    Parameter nameParam = e.get_Parameter(BuiltInParameter.ALL_MODEL_MARK);
                    if (nameParam != null)
                    {
                        string name = nameParam.AsString();
                        if (name != null && name != "")
                            panelNew.Name = name;
                    }
                }

                //panel structural type
                if (structuralType.HasValue)
                    panelNew.StructuralType = structuralType.Value;
                else
                    panelNew.StructuralType = PanelStructuralType.Unknown;

                // Curtain walls get no panel section. Every other panel registers its wall or
                // floor type through AddPanelSection and stores the returned id.
                if (panelNew.StructuralType != PanelStructuralType.CurtainWall)
                {
                    panelNew.PanelSectionId = RevitAccess.Families.AddPanelSection(panelType);
                }

                if (xDirCos != 0 || xDirSin != 0 || xHeight != 0)
                {
                    // The invariant culture keeps the decimal separator a dot on every locale, and
                    // "F" without a precision gives two decimals. For example, a cosine of
                    // 0.70710678 is written as "0.71".
                    string localDirX = xDirCos.ToString("F", CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       xDirSin.ToString("F", CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       xHeight.ToString("F", CultureInfo.InvariantCulture.NumberFormat);


                    panelNew.LocalDirectionX = localDirX;
                }

                panelNew.Selected = RevitAccess.IsSelected(e, true);

                // Records the pairing between the native element id and this panel in the session
                // data.
                RevitAccess.SessionData.AddPanel(e.Id.IntegerValue, panelNew);

                // Marks the panel as still present. For a newly added panel whose id is not in the
                // set, HashSet.Remove does nothing.
                existingPanelsIds.Remove(panelNew.Id);
            }

            // Deletes the SMX panels that were in the model before export but were not matched by
            // any exported wall or floor.
            RevitExporter.CurrentModelSMX.Data.RemovePanels(existingPanelsIds);

            MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Panel));
        }

        bool IsCurtainWall(Wall wall)
        {
            // A wall whose WallType is null counts as not a curtain wall.
            return wall.WallType != null && wall.WallType.Kind == WallKind.Curtain;
        }

        /// <summary>
        /// Copies each loop into its own CurveArray of cloned curves and appends it to the given
        /// list, so the arrays do not share curve objects with the analytical loops. A loop with no
        /// curves adds nothing. Returns true only when at least one loop had a curve.
        /// </summary>
        private bool ImportPanelLoops(ref List<CurveArray> faces, IList<CurveLoop> loops)
        {
            bool faceExists = false;

            foreach (CurveLoop loop in loops)
            {
                CurveArray array = null;

                foreach (Curve cur in loop)
                {
                    if (array == null)
                    {
                        array = new CurveArray();
                        faceExists = true;
                    }

                    array.Append(cur.Clone());
                }

                if (array != null)
                    faces.Add(array);
            }

            return faceExists;
        }

        /// <summary>
        /// Reads the surface's standard loops as faces and its inner loops as holes. Returns false
        /// when the model is not an AnalyticalModelSurface or no standard loop held a curve, which
        /// makes GetRevitPanel fall back to active curves. Holes never affect the result.
        /// </summary>
        private bool GetRevitPanelUsingLoops(AnalyticalModel am, out List<CurveArray> faces, out List<CurveArray> holes)
        {
            bool faceExists = false;
            faces = new List<CurveArray>();
            holes = new List<CurveArray>();

            AnalyticalModelSurface amSurface = am as AnalyticalModelSurface;
            if (amSurface != null)
            {
                IList<CurveLoop> outloops = amSurface.GetLoops(AnalyticalLoopType.Standard);
                IList<CurveLoop> inloops = amSurface.GetLoops(AnalyticalLoopType.Inner);

                if (outloops != null)
                {
                    faceExists = ImportPanelLoops(ref faces, outloops);
                }

                if (inloops != null)
                {
                    ImportPanelLoops(ref holes, inloops);
                }
            }

            return faceExists;
        }

        /// <summary>
        /// Uses the loop API first. If that finds no face, it rebuilds both lists from the active
        /// curves: it chains consecutive curves into closed loops, then sorts the loops into faces
        /// and holes by bounding-box containment. Returns false only when the fallback finds no
        /// closed loop.
        /// </summary>
        private bool GetRevitPanel(AnalyticalModel am, out List<CurveArray> faces, out List<CurveArray> holes)
        {
            if (!GetRevitPanelUsingLoops(am, out faces, out holes))
            { 
                System.Diagnostics.Trace.WriteLine("SMX: Old RST panel access called!");

                // The active curves are taken in the order returned, and each curve is appended to
                // the loop being built until that loop closes.
                IList<Curve> curves = am.GetCurves(AnalyticalCurveType.ActiveCurves);
                List<CurveArray> allFaces = new List<CurveArray>();
                List<BoundingBoxREXxyz> allBoundingBoxes = new List<BoundingBoxREXxyz>();

                CurveArray currentFace = new CurveArray();
                BoundingBoxREXxyz currentBox = new BoundingBoxREXxyz();

                faces = new List<CurveArray>();
                holes = new List<CurveArray>();
                foreach (Curve c in curves)
                {
                    currentFace.Append(c);
                    // Tessellated points grow the bounding box, so an arc adds its bulge and not
                    // just its two end points.
                    c.Tessellate().ToList().ForEach(o => currentBox.AddPoint(new REXxyz(o.X, o.Y, o.Z)));

                    // Points are compared in the SMX coordinate system using PointsEqual.
                    // currentFace always holds at least the curve just appended, so index 0
                    // exists.
                    Autodesk.Revit.DB.XYZ firstPointRevit = currentFace.get_Item(0).GetEndPoint(0);
                    System.Windows.Media.Media3D.Point3D firstPoint = RevitAccess.CSTransform.GetPointInCoordSystemSMX(firstPointRevit);

                    Autodesk.Revit.DB.XYZ lastPointStartRevit = currentFace.get_Item(currentFace.Size - 1).GetEndPoint(1);
                    System.Windows.Media.Media3D.Point3D lastPointStart = RevitAccess.CSTransform.GetPointInCoordSystemSMX(lastPointStartRevit);

                    Autodesk.Revit.DB.XYZ lastPointEndRevit = currentFace.get_Item(currentFace.Size - 1).GetEndPoint(0);
                    System.Windows.Media.Media3D.Point3D lastPointEnd = RevitAccess.CSTransform.GetPointInCoordSystemSMX(lastPointEndRevit);

                    // A loop closes when the last curve ends at the first curve's start, or when
                    // its start lands there, for a reversed last curve. The second test needs two
                    // curves so a single curve is not matched with its own start. For a square
                    // A→B, B→C, C→D, D→A, the fourth curve ends at A and the loop closes. Curves
                    // left after the last closure are dropped.
                    if ((currentFace.Size > 0 && Autodesk.SMX.Core.Geometry.PointsEqual(firstPoint, lastPointStart)) || (currentFace.Size > 1 && Autodesk.SMX.Core.Geometry.PointsEqual(firstPoint, lastPointEnd)))
                    {
                        allFaces.Add(currentFace);
                        allBoundingBoxes.Add(currentBox);
                        currentFace = new CurveArray();
                        currentBox = new BoundingBoxREXxyz();
                    }
                }

                if (allFaces.Count == 0)
                    return false;

                // These hold indexes into allFaces, and an index is in at most one list once it
                // has been classified.
                List<int> facesIds = new List<int>();
                List<int> holesIds = new List<int>();

                // Each unclassified loop i is compared with each later unclassified loop j. If i's
                // box contains j's box, i becomes a face and j a hole; if it is the other way
                // round, j becomes a face and i a hole. Because only boxes are compared, a 10×10
                // slab outline with a 2×2 opening inside it gives face 0 and hole 1.
                for (int i = 0; i < allFaces.Count; ++i)
                {
                    if (!holesIds.Contains(i) && !facesIds.Contains(i))
                    {
                        BoundingBoxREXxyz bboxI = allBoundingBoxes[i];
                        for (int j = i + 1; j < allFaces.Count; ++j)
                        {
                            if (!holesIds.Contains(j) && !facesIds.Contains(j))
                            {
                                BoundingBoxREXxyz bboxJ = allBoundingBoxes[j];
                                if (bboxI.Contains(bboxJ, REXGeometry.EpsilonLengthTessellated))
                                {
                                    if (!facesIds.Contains(i))
                                        facesIds.Add(i);
                                    holesIds.Add(j);
                                }
                                else if (bboxJ.Contains(bboxI, REXGeometry.EpsilonLengthTessellated))
                                {
                                    facesIds.Add(j);
                                    holesIds.Add(i);
                                }
                            }
                        }

                        // A loop that contains no other loop and is not contained by one is kept
                        // as a face.
                        if (!holesIds.Contains(i) && !facesIds.Contains(i))
                            facesIds.Add(i);
                    }
                }

                // Faces and holes are output in the order they were classified, which can differ
                // from the order of the loops.
                foreach (int id in facesIds)
                    faces.Add(allFaces[id]);

                foreach (int id in holesIds)
                    holes.Add(allFaces[id]);
            }

            return true;
        }

        /// <summary>
        /// Returns the diagonal of the axis-aligned box around all curve end points, so curve
        /// bulges are ignored. An empty array gives 0. For example, end points (0,0,0) and (3,4,0)
        /// give 5.
        /// </summary>
        double ContourRoughDiameter(CurveArray curveArray)
        {
            double diameter = 0;
            if (curveArray.Size > 0)
            {
                XYZ min = curveArray.get_Item(0).GetEndPoint(0);
                XYZ max = min;

                foreach (Curve curve in curveArray)
                {
                    for (int i = 0; i < 2; ++i)
                    {
                        XYZ point = curve.GetEndPoint(i);
                        min = new XYZ(Math.Min(min.X, point.X), Math.Min(min.Y, point.Y), Math.Min(min.Z, point.Z));
                        max = new XYZ(Math.Max(max.X, point.X), Math.Max(max.Y, point.Y), Math.Max(max.Z, point.Z));
                    }
                }

                diameter = min.DistanceTo(max);
            }

            return diameter;
        }

        /// <summary>
        /// A wall without an analytical model yields empty lists and false, and ExportToSMX then
        /// skips that wall.
        /// </summary>
        internal bool GetRevitPanel(Wall wall, out List<CurveArray> faces, out List<CurveArray> holes)
        {
            AnalyticalModel am = wall.GetAnalyticalModel();
            if (am == null)
            {
                faces = new List<CurveArray>();
                holes = new List<CurveArray>();
                return false;//this is for test purposes - because sometimes hosting faces of walls are lost
            }

            return GetRevitPanel(am, out faces, out holes);
        }

        internal bool GetRevitPanel(Floor floor, out List<CurveArray> faces, out List<CurveArray> holes)
        {
            AnalyticalModel am = floor.GetAnalyticalModel();
            if (am == null)
            {
                faces = new List<CurveArray>();
                holes = new List<CurveArray>();
                return false;//this is for test purposes - because sometimes hosting faces of walls are lost
            }

            return GetRevitPanel(am, out faces, out holes);
        }

        /// <summary>
        /// Returns null for an id not recorded during the current import, and also for a panel
        /// recorded with a null element.
        /// </summary>
        public Element GetMappedImportedElement(int importedSMXid)
        {
            Element value;
            if (_MappedImportedElements.TryGetValue(importedSMXid, out value))
                return value;
            else
                return null;
        }

        /// <summary>
        /// Any wall or floor is accepted as the matching existing element, whatever Tsmx is.
        /// </summary>
        protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
        {
            return rvtElement is Wall || rvtElement is Floor;
        }

        protected override Element CreateNewRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, out bool createInSMXIffailed)
        {
            // Reports true through createInSMXIffailed for every panel.
            createInSMXIffailed = true;

            var value = CreateRevitPanel(importedElement as Panel, RevitImporter.ImportedModelSMX);
            // A null result from CreateRevitPanel is recorded too, so GetMappedImportedElement
            // returns null for that SMX id.
            _MappedImportedElements.Add(importedElement.Id, value);
            return value;
        }

        protected override void UpdateRevitElement<T>(Autodesk.SMX.Core.Schema.Element importedElement, Element revitElement)
        {
            _MappedImportedElements.Add(importedElement.Id, revitElement);

            // Elements other than walls and floors are recorded in the map but not modified.
            if (revitElement is Wall)
                UpdateRevitWall(revitElement as Wall, importedElement as Panel, RevitImporter.ImportedModelSMX);
            else if (revitElement is Floor)
                UpdateRevitFloor(revitElement as Floor, importedElement as Panel, RevitImporter.ImportedModelSMX);
        }

        public void ImportFromSMX(TransferPlan plan)
        {
            // Delete actions and actions on other tables are not handled here. The progress total
            // counts every imported panel, so it can be larger than the number of actions
            // processed.
            var panelActions = plan.Actions.Where(a => a.AffectedTable == ETable.PANEL && 
                                                      (a.Kind == TransferAction.ActionKind.CREATE || 
                                                       a.Kind == TransferAction.ActionKind.UPDATE)).ToList();
            MessageStartElementsProcess(typeof(Autodesk.SMX.Core.Schema.Panel), RevitImporter.ImportedModelSMX.Data.Panels.Count);

            // A fresh map per import, so ids from a previous run cannot collide with Add calls in
            // this one.
            _MappedImportedElements = new Dictionary<int, Element>();

            foreach (var panelAction in panelActions)
                ImportElement<Panel>(plan, panelAction);

            try
            {
                // Regenerates the document once, after all panels have been created or updated. A
                // failure is only traced, and the progress message still ends normally.
                RevitAccess.RevitDocument.Regenerate();
            }
            catch (Exception e)
            {
                System.Diagnostics.Trace.TraceError(e.Message);
            }

            MessageEndElementsProcess(typeof(Autodesk.SMX.Core.Schema.Panel));
        }

        void UpdateRevitWall(Wall wall, Panel panel, Model smxInput)
        {
            // Only the wall type is changed and the wall's geometry is not touched. A missing
            // section leaves the wall as it is.
            if (!smxInput.Data.PanelSectionsById.ContainsKey(panel.PanelSectionId))
                return;
            var panelSection = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
            // The wall's current type goes to AddPanelSection along with the section. A result
            // that is not a WallType is ignored.
            var panelTypeBase = RevitAccess.Families.AddPanelSection(panelSection, PanelStructuralType.Wall, wall.WallType, smxInput);
            WallType panelType = panelTypeBase as WallType;
            if (panelType != null)
                wall.WallType = panelType;
        }

        void UpdateRevitFloor(Floor floor, Panel panel, Model smxInput)
        {
            if (smxInput.Data.PanelSectionsById.ContainsKey(panel.PanelSectionId))
            {
                var panelSection = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
                var panelTypeBase = RevitAccess.Families.AddPanelSection(panelSection, PanelStructuralType.Slab, floor.FloorType, smxInput);
                FloorType panelType = panelTypeBase as FloorType;
                if (panelType != null)
                    floor.FloorType = panelType;
            }

            // After any type change, the floor's outline is replaced with the first SMX face, but
            // only when the analytical surface has exactly one filled loop. Floors with several
            // filled loops keep their outline.
            AnalyticalModelSurface amSurface = floor.GetAnalyticalModel() as AnalyticalModelSurface;
            var loops = amSurface.GetLoops(AnalyticalLoopType.Filled);
            if (panel.Faces.Count > 0 && loops.Count == 1)
            {
                // CreateRevitContour turns the SMX contour into Revit curves, which are then cast
                // and gathered into one CurveLoop.
                var floorProfileRevit = Autodesk.Revit.DB.CurveLoop.Create(CreateRevitContour(panel.Faces.First(), smxInput.Data).Cast<Autodesk.Revit.DB.Curve>().ToList());

                var SMXExpected = loops.First();
                var curveExpected = SMXExpected;
                var SMXobtained = floorProfileRevit;

                // GetPlane fails for a loop that is not planar. Either plane then comes back null,
                // and the reference plane step is skipped.
                var planeExpected = SafeGetProfilePlane(curveExpected);
                var planeObtained = SafeGetProfilePlane(SMXobtained);

                // A reference plane is only made when the new outline lies in a different plane
                // from the current filled loop.
                if (planeObtained != null && planeExpected != null && !REXGeometryRvt.SamePlane(planeObtained, planeExpected))
                {
                    // The surface is probably not hosted on its parent host, adding a reference plane to prevent the error
                    ReferencePlane referencePlane = SafeCreateReferencePlane(planeObtained); 

                    if (referencePlane != null)
                    {
                        IList<Element> fltElem = REXGeometryRvt.FilterElements(RevitImporter.RevitDocument, new Type[] { typeof(Autodesk.Revit.DB.ReferencePlane) });
                        // The name is built from the analytical surface id. Repeated imports of
                        // the same floor therefore find and delete their earlier plane before the
                        // new plane takes that name.
                        string referencePlaneName = "AM" + amSurface.Id + " RefPlane";
                        // delete existing reference planes used by the floor
                        // they end up being unused after create and modify actions
                        foreach (ReferencePlane referencePlaneFilter in fltElem)
                        {
                            if (referencePlaneFilter.Name == referencePlaneName)
                                RevitImporter.RevitDocument.Delete(referencePlaneFilter.Id);
                        }
                        referencePlane.Name = referencePlaneName;  

                        // make the obtained SMX plane making reference to the internal referencePlane 
                        Parameter par = amSurface.get_Parameter(BuiltInParameter.ANALYTICAL_SURFACE_REF_PLN_TYPE_PARAM);
                        if (par != null)
                        {
                            int value = par.AsInteger();
                            var resPar = par.Set((int)1); // the ANALYTICAL_SURFACE_REF_PLN_TYPE_PARAM value must be ANALYTICAL_SURFACE_REF_PLN_OTHER
                            // The surface is pointed at the new reference plane only after its
                            // reference plane type parameter has been set.
                            par = amSurface.get_Parameter(BuiltInParameter.ANALYTICAL_SURFACE_REFERENCE_PLANE_PARAM);
                            if (par != null)
                                par.Set(referencePlane.Id);
                        }
                    }
                }

                List<CurveLoop> curveLoops = new List<CurveLoop>() { floorProfileRevit };
                // Replaces the filled loops with the single new outline.
                amSurface.SetLoops(AnalyticalLoopType.Filled, curveLoops);
            }
        }

        /// <summary>
        /// Builds the plane from its origin and the points one step along XVec and YVec, with no
        /// cut direction. Any exception becomes null, and the caller then skips the reference plane
        /// step.
        /// </summary>
        private ReferencePlane SafeCreateReferencePlane(Plane DBPlane)
        {
            try
            {
                return RevitImporter.RevitDocument.Create.NewReferencePlane2(DBPlane.Origin,
                                                                              DBPlane.Origin + DBPlane.XVec,
                                                                              DBPlane.Origin + DBPlane.YVec,
                                                                              null);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// CurveLoop.GetPlane throws for loops that are not planar, and that exception is turned
        /// into null here.
        /// </summary>
        public Plane SafeGetProfilePlane(CurveLoop profile)
        {
            try
            {
                return profile.GetPlane();
            }
            catch (Exception)
            {
                return null;
            }
        }

        Element CreateRevitPanel(Panel panel, Model smxInput)
        {
            // No Revit element is created for this panel. CreateNewRevitElement still records the
            // null result under the panel's id.
            if (panel.PanelSectionId == -1)
            {
                //sth wrong with this panel - to be sure it won't appear in xml next import, let it be already converted to Robot panel and set smxId
                //of that Robot panel
                RevitExternalSmxParams.SetSmxRevitId(panel, "-1");
                return null;
            }

            // An Unknown type is resolved from the geometry. Every type other than Slab, curtain
            // walls included, is created as a wall.
            if (GetPanelStructType(panel, smxInput.Data) == PanelStructuralType.Slab)
            {
                return CreateNewFloor(panel, smxInput);
            }
            else
            {
                return CreateNewWall(panel, smxInput);
            }

        }

        /// <summary>
        /// Builds the wall from the first face contour. Its base is tied to the level nearest the
        /// box's lowest point and its top to the level nearest the highest point. The offsets then
        /// move bottom and top to the box. For example, box z values 3.2 and 6.1 with levels at 3.0
        /// and 6.0 give offsets 0.2 and 0.1. A negative section id returns null.
        /// </summary>
        Element CreateNewWall(Panel panel, Model smxInput)
        {
            if (panel.PanelSectionId >= 0)
            {
                // The dictionary indexer throws when the section id is not in PanelSectionsById.
                var panelSection = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
                WallType wallType = RevitAccess.Families.AddPanelSection(panelSection, PanelStructuralType.Wall, null, smxInput) as WallType;
                Autodesk.SMX.Core.Box3D box = panel.GetBox3D(smxInput.Data);
                XYZ minPointPanel = RevitAccess.CSTransform.GetPointInCoordSystemRevit(box.MinPoint);
                XYZ maxPointPanel = RevitAccess.CSTransform.GetPointInCoordSystemRevit(box.MaxPoint);
                Level lvlStart = RevitAccess.Levels.NearestLevel(minPointPanel);
                Level lvlEnd = RevitAccess.Levels.NearestLevel(maxPointPanel);
                double height = RevitAccess.Engine.GetRevitFromBase(box.GetDZ(), Autodesk.REX.Framework.EUnitType.UT_LENGTH);
                var contourSmx = panel.Faces.First();
                CurveArray arr = CreateRevitContour(contourSmx, smxInput.Data);

                List<Curve> curves = new List<Curve>();
                for (int i = 0; i < arr.Size; ++i)
                    curves.Add(arr[i]);

                //if for a horizontal wall, differences in z are not equal to height, then if should be non-vertical wall - which is not yet supported
                Wall wall = Wall.Create(RevitAccess.RevitDocument, MakeSuperVerticalCurveArray(curves), wallType.Id, lvlStart.Id, true);

                // The wall is created from MakeSuperVerticalCurveArray's curves through the
                // profile overload, and true makes it structural. The base constraint is then set
                // explicitly to lvlStart.
                REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_BASE_CONSTRAINT, lvlStart.Id);
                // The level id passed here makes lvlEnd the top constraint.
                REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_HEIGHT_TYPE, lvlEnd.Id);

                // Both offsets are measured in Revit coordinates, after the box corners have been
                // converted by GetPointInCoordSystemRevit.
                double zBottomOffset = minPointPanel.Z - lvlStart.Elevation;
                REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_BASE_OFFSET, zBottomOffset);

                double zTopOffset = maxPointPanel.Z - lvlEnd.Elevation;
                REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_TOP_OFFSET, zTopOffset);
                return wall;
            }
            else
                return null;
        }

        /// <summary>
        /// A panel that passes IsPanelVertical becomes a floor built from its first face.
        /// Otherwise, if IsSlopedSlab supplies slope data, it becomes a sloped floor. If neither
        /// test passes, null is returned and no floor is created.
        /// </summary>
        Element CreateNewFloor(Panel panel, Model smxInput)
        {
            var panelSection = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
            FloorType floorType =
                RevitAccess.Families.AddPanelSection(panelSection, PanelStructuralType.Slab, null, smxInput) as FloorType;
            var minPointPanel = panel.GetBox3D(smxInput.Data).MinPoint;

            XYZ minPointPanelR = RevitAccess.CSTransform.GetPointInCoordSystemRevit(minPointPanel);
            Level lvlStart = RevitAccess.Levels.NearestLevel(minPointPanelR);
            CurveArray arr = CreateRevitContour(panel.Faces.First(), smxInput.Data);

            //creating floors with non-horizontal shape, with vertical or inclined profiles, must be evaluated
            if (IsPanelVertical(panel, smxInput.Data))
            {
                // The curves are cloned into a single CurveLoop, which becomes the only profile
                // loop of the new floor.
                List<Curve> curves = new List<Curve>();
                for (int i = 0; i < arr.Size; i++)
                {
                    Curve c = (Curve)arr.get_Item(i);
                    curves.Add(c.Clone());
                }
                Autodesk.Revit.DB.CurveLoop curveloop = new Autodesk.Revit.DB.CurveLoop(curves);
                IList<Autodesk.Revit.DB.CurveLoop> cll = new List<Autodesk.Revit.DB.CurveLoop>();
                cll.Add(curveloop);
                return Floor.Create(RevitAccess.RevitDocument, cll, floorType.Id, lvlStart.Id);
            }

            Line refEdge;
            double slopeOffset;
            XYZ xDir;
            // arr is passed by ref, so the loop built below uses whatever array IsSlopedSlab
            // leaves in it, together with the slope edge and offset it returns.
            if (IsSlopedSlab(ref arr, out refEdge, out slopeOffset, out xDir))
            {
                List<Curve> curves = new List<Curve>();
                for (int i = 0; i < arr.Size; i++)
                {
                    Curve c = (Curve)arr.get_Item(i);
                    curves.Add(c.Clone());
                }
                Autodesk.Revit.DB.CurveLoop curveloop = new Autodesk.Revit.DB.CurveLoop(curves);
                IList<Autodesk.Revit.DB.CurveLoop> cll = new List<Autodesk.Revit.DB.CurveLoop>();
                cll.Add(curveloop);
                // Creates a structural floor whose slope is defined by refEdge and slopeOffset.
                return Floor.Create(RevitAccess.RevitDocument, cll, floorType.Id, lvlStart.Id, true, refEdge, slopeOffset);
            }

            return null;
        }

        PanelStructuralType GetPanelStructType(Panel panel, SMXModel smx)
        {
            if (panel.StructuralType == PanelStructuralType.Unknown)
            {
                return AnalysePanel(panel, smx);
            }
            else
            {
                return panel.StructuralType;
            }
        }

        /// <summary>
        /// A flat panel whose normal has a Z component below ANG_EPSILON lies in a vertical plane
        /// and becomes a Wall. Any other flat panel becomes a Slab, and a panel that is not flat is
        /// always a Wall.
        /// </summary>
        PanelStructuralType AnalysePanel(Panel panel, SMXModel smx)
        {
            PanelGeometry panelGeom = new PanelGeometry(panel, smx);

            if (panelGeom.IsFlat)
            {
                if (Math.Abs(panelGeom.Transform.BasisZ.Z()) < ANG_EPSILON)
                    return PanelStructuralType.Wall;
                else
                    return PanelStructuralType.Slab;
            }
            else
                return PanelStructuralType.Wall;
        }

        /// <summary>
        /// Returns true when the squared horizontal part of the flat panel's normal is under the
        /// fixed threshold, meaning the normal is almost along Z. For example, normal (0.01, 0,
        /// 0.99995) gives 0.0001 and returns true, while (0.02, 0, 0.9998) gives 0.0004 and returns
        /// false. A panel that is not flat returns false.
        /// </summary>
        bool IsPanelVertical(Panel panel, SMXModel smx)
        {
            PanelGeometry panelGeom = new PanelGeometry(panel, smx);
            if (!panelGeom.IsFlat)
                return false;
            if(panelGeom.Transform.BasisZ[0] * panelGeom.Transform.BasisZ[0] +
               panelGeom.Transform.BasisZ[1] * panelGeom.Transform.BasisZ[1] <
               0.00030461741978670857)
                return true;
            return false;
        }

        /// <summary>
        /// Walks the curves of the external loops in order, with one counter across all loops, and
        /// returns the counter at the first curve whose end points match the two nodes in either
        /// direction. If nothing matches, the result is the total number of curves walked. Elements
        /// other than walls and floors give -1.
        /// </summary>
        public int GetCurveIndex(Element panel, int firstNodeId, int secondNodeId)
        {
            if (panel is Wall || panel is Floor)
            {
                Node n1 = RevitImporter.ImportedModelSMX.Data.NodesById[firstNodeId];
                Node n2 = RevitImporter.ImportedModelSMX.Data.NodesById[secondNodeId];

                // Node coordinates are already in SMX space, so they are copied straight into XYZ
                // values for the IsAlmostEqualTo tests below.
                XYZ n1_revit = new XYZ(n1.X, n1.Y, n1.Z);
                XYZ n2_revit = new XYZ(n2.X, n2.Y, n2.Z);

                List<CurveArray> faces = new List<CurveArray>();
                List<CurveArray> holes = new List<CurveArray>();

                RevitImporter.Panels.GetRevitPanel(panel.GetAnalyticalModel(), out faces, out holes);
                AnalyticalModelSurface amSurface = panel.GetAnalyticalModel() as AnalyticalModelSurface;

                int curveLoopOrdinalId = 0;
                foreach (Autodesk.Revit.DB.CurveLoop loop in amSurface.GetLoops(AnalyticalLoopType.External))
                {
                    foreach (Curve crv in loop)
                    {
                        // SMX uses inverted Y and Z axis with a rotation to match the Revit Project Base Coordinate
                        // Thus, it is necessary to convert the point from Revit imported coordinate to SMX to get the correct match
                        System.Windows.Media.Media3D.Point3D p0SMX = RevitImporter.CSTransform.GetPointInCoordSystemSMX(crv.GetEndPoint(0));
                        System.Windows.Media.Media3D.Point3D p1SMX = RevitImporter.CSTransform.GetPointInCoordSystemSMX(crv.GetEndPoint(1));
                        XYZ p0 = new XYZ(p0SMX.X, p0SMX.Y, p0SMX.Z);
                        XYZ p1 = new XYZ(p1SMX.X, p1SMX.Y, p1SMX.Z);
                        // The curve matches whichever way it runs, from node one to node two or
                        // back.
                        if ((p0.IsAlmostEqualTo(n1_revit) && p1.IsAlmostEqualTo(n2_revit)) || (p1.IsAlmostEqualTo(n1_revit) && p0.IsAlmostEqualTo(n2_revit)))
                        {
                            return curveLoopOrdinalId;
                        }
                        curveLoopOrdinalId++;
                    }
                }
                // The counter continues across loops, so the first curve of the second loop gets
                // an index equal to the size of the first loop.
                return curveLoopOrdinalId;
            }
            else
            {
                return -1;
            }
        }
    }
}
