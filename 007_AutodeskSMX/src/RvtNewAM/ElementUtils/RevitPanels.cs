/*
 * Moves structural analytical panels between a Revit model and an SMX model in both directions.
 * Export reads each analytical panel's outer contour and openings, writes them as SMX contours
 * together with a role, a name and a nine-number local axis string, and then deletes every SMX
 * panel that no Revit panel matched. Import runs the panel actions of a transfer plan through the
 * inherited ImportElement, which calls back into CreateNewRevitElement or UpdateRevitElement. Each
 * imported SMX id is recorded against the Revit element it produced, so later steps can look it
 * up. Contour geometry that is planar becomes a normal panel, and non-planar geometry bounded by
 * exactly two arcs becomes a panel extruded from one arc.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Autodesk.REX.Framework;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema; using REX = Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RvtNewAM.Geometry;
using Element = Autodesk.Revit.DB.Element;
using Panel = Autodesk.SMX.Core.Schema.Panel;
using Material = Autodesk.SMX.Core.Schema.Material;
using Curve = Autodesk.Revit.DB.Curve;
using Level = Autodesk.Revit.DB.Level;


namespace Autodesk.SMX.RvtNewAM.ElementUtils
{
    /// <summary>
    /// Panel tool built on RevitBaseTool; one instance keeps the import id map and the
    /// pinned-warning flag for as long as it lives.
    /// </summary>
    public class RevitPanels : RevitBaseTool
    {
        /// <summary>
        /// SMX panel id to the Revit element that import created or updated for it. ImportFromSMX
        /// replaces it at the start of each import, and UpdateRevitPanel rewrites an entry when it
        /// has to rebuild a panel.
        /// </summary>
        private Dictionary<long, Element> _MappedImportedElements;
        /// <summary>
        /// Set on the first pinned panel that UpdateRevitPanel meets and never cleared here, so the
        /// pinned-panel warning is sent at most once per instance.
        /// </summary>
        private bool PinnedPanelsExist;

        public RevitPanels(RevitAccess revitAccess) 
          : base(revitAccess)
        {
            _MappedImportedElements = new Dictionary<long, Element>();
        }

        /// <summary>
        /// Exports only when the settings allow panels. Both new SMX panels and existing ones
        /// (found through PanelsIdMap) are filled from the Revit panel.
        /// </summary>
        public override void ExportToSMX()
        {
            if (!RevitExporter.Settings.ExportPanels)
            {
                return;
            }

            // Get analytical panels to export
            IEnumerable<AnalyticalPanel> analyticalPanels = RevitExporter.Elements2Export.Values.Where(e => e is AnalyticalPanel).Cast<AnalyticalPanel>();
            HashSet<long> smxPanelIds = new HashSet<long>(RevitExporter.CurrentModelSMX.Data.Panels.Select(p => p.Id));
            MessageStartElementsProcess(typeof(Panel), analyticalPanels.Count());

            foreach (AnalyticalPanel ap in analyticalPanels)
            {
                MessageProcessElement(typeof(Panel), ap.Id.ToString());
                IdMapElem panelIdMap = RevitExporter.SessionData.PanelsIdMap.ByNativeId[ap.Id.Value];
                List<CurveArray> faces;
                List<CurveArray> holes;
                // If contour extraction reports failure, the panel is skipped entirely, and its id
                // stays in smxPanelIds, so any existing SMX panel for it is removed at the end.
                if (GetRevitPanel(ap, out faces, out holes))
                {
                  List<Contour> smxFaces = new List<Contour>();
                  List<Contour> smxHoles = new List<Contour>();

                  foreach (CurveArray face in faces)
                  {
                    smxFaces.Add(CreateSmxContour(face));
                  }

                  foreach (CurveArray hole in holes)
                  {
                    smxHoles.Add(CreateSmxContour(hole));
                  }

                    // Create a new panel or update the existing one
                    Panel smxPanel;
                  // A mapping entry means the SMX panel already exists, so its geometry is
                  // replaced in place and its id is kept.
                  if (panelIdMap != null)
                  {
                    smxPanel = RevitExporter.CurrentModelSMX.Data.UpdatePanel(panelIdMap.SmxId, smxFaces, smxHoles);
                  }
                  else
                  {
                    smxPanel = new Panel {Faces = new ObservableCollection<Contour>(smxFaces), Holes = new ObservableCollection<Contour>(smxHoles)};
                    RevitExporter.CurrentModelSMX.Data.Panels.Add(smxPanel);
                  }

                  // Set the plane's coordinate system to the transform's coordinate system
                  XYZ basisX = ap.GetTransform().BasisX;
                  // BasisX, BasisY and BasisZ become the local axes written to LocalDirectionX
                  // below; SetLocalCoordinateSystemForPanel reads them back on import.
                  XYZ basisY = ap.GetTransform().BasisY;
                  XYZ basisZ = ap.GetTransform().BasisZ;

                    // Curtain walls get no panel section; CreateRevitPanel accepts a Cladding
                    // panel that has no section for the same reason.
                    if (ap.StructuralRole != AnalyticalStructuralRole.StructuralRoleCurtainWall)
                    {
                      smxPanel.PanelSectionId = RevitAccess.Families.AddPanelSection(ap);
                    }

                    smxPanel.AnalyzeAs = GetAnalyzeAs(ap);


                    // Set the default panel name
                    switch (ap.StructuralRole)
                    {
                        case AnalyticalStructuralRole.StructuralRoleSlab:
                            smxPanel.StructuralType = PanelStructuralType.Floor;
                            smxPanel.Name = string.Format("Floor {0}", ap.Id.ToString());
                            break;
                        case AnalyticalStructuralRole.StructuralRoleWall:
                            smxPanel.StructuralType = PanelStructuralType.Wall;
                            smxPanel.Name = string.Format("Wall {0}", ap.Id.ToString());
                            break;
                        case AnalyticalStructuralRole.StructuralRoleCurtainWall:
                            smxPanel.StructuralType = PanelStructuralType.Cladding;
                            smxPanel.Name = string.Format("Cladding {0}", ap.Id.ToString());
                            break;
                        default:
                            smxPanel.StructuralType = PanelStructuralType.Unknown;
                            smxPanel.Name = string.Format("Panel {0}", ap.Id.ToString());
                            break;
                    }

                    // Format number to InvariantCulture which means using the '.' as the decimal separator rather than the ',' so that it can be converted correctly on the SMX side to doubles
                    string localDirX = basisX.X.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisX.Y.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisX.Z.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisY.X.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisY.Y.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisY.Z.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisZ.X.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisZ.Y.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat) + " " +
                                       basisZ.Z.ToString("F", System.Globalization.CultureInfo.InvariantCulture.NumberFormat);
                    smxPanel.LocalDirectionX = localDirX;
                    // Writes the Revit id onto the SMX panel and registers it in session data,
                    // which is how a later export finds this pair through PanelsIdMap.
                    RevitExternalSmxParams.SetSmxRevitId(smxPanel, ap.Id);

                    smxPanel.Selected = RevitAccess.IsSelected(ap, true);
                    RevitAccess.SessionData.AddPanel(ap.Id.Value, smxPanel);
                  // Has no effect for a newly created panel whose id was not in the initial set.
                  smxPanelIds.Remove(smxPanel.Id);
                }
            }
            
            RevitExporter.CurrentModelSMX.Data.RemovePanels(smxPanelIds);
            MessageEndElementsProcess(typeof(Panel));
        }

        /// <summary>
        /// A wall counts as a curtain wall only when it has a wall type and that type's kind is
        /// Curtain.
        /// </summary>
        private bool IsCurtainWall(Wall wall)
        {
          return wall.WallType != null && wall.WallType.Kind == WallKind.Curtain;
        }

        /// <summary>
        /// Copies the curves of one loop into a new CurveArray and appends it to faces. An empty
        /// loop adds nothing and returns false; a loop with at least one curve adds one array and
        /// returns true.
        /// </summary>
        private bool ImportPanelLoops(ref List<CurveArray> faces, CurveLoop loop)
      {
        bool cloned = false;
        CurveArray curveArray = null;
        foreach (Curve curve in loop)
        {
          if (curveArray == null)
          {
            curveArray = new CurveArray();
            cloned = true;
          }

            curveArray.Append(curve.Clone());
        }

        if (curveArray != null)
        {
          faces.Add(curveArray);
        }

        return cloned;
      }


      /// <summary>
      /// The return value reflects only the outer contour, so a panel with no outer curves reports
      /// failure even if it has openings. Ids that do not resolve to an AnalyticalOpening are
      /// skipped, and each opening's outer contour becomes one entry in holes.
      /// </summary>
      private bool GetRevitPanelUsingLoops(AnalyticalPanel ap, out List<CurveArray> faces, out List<CurveArray> holes)
      {
        bool cloned = false;

        faces = new List<CurveArray>();
        holes = new List<CurveArray>();

        cloned = ImportPanelLoops(ref faces, ap.GetOuterContour());

        // Openings (holes) in panel
        foreach (ElementId id in ap.GetAnalyticalOpeningsIds())
        {
          var o = RevitAccess.RevitDocument.GetElement(id) as AnalyticalOpening;
          if (o != null)
          {
            ImportPanelLoops(ref holes, o.GetOuterContour());
          }
        }

        return cloned;
      }

      /// <summary>
      /// Returns the diagonal of the axis-aligned box around all curve end points. For end points
      /// (0,0,0), (3,0,0) and (3,4,0), min is (0,0,0), max is (3,4,0) and the result is 5. Only end
      /// points count, so an arc's bulge is not included. An empty array gives 0.
      /// </summary>
      private double ContourRoughDiameter(CurveArray curveArray)
      {
        double n = 0.0;
        if (curveArray.Size > 0)
        {
          XYZ min = curveArray.get_Item(0).GetEndPoint(0);
          XYZ max = min;
          foreach (Curve curve in curveArray)
          {
            for (int i = 0; i < 2; ++i)
            {
              XYZ o = curve.GetEndPoint(i);
              min = new XYZ(System.Math.Min(min.X, o.X), System.Math.Min(min.Y, o.Y), System.Math.Min(min.Z, o.Z));
              max = new XYZ(System.Math.Max(max.X, o.X), System.Math.Max(max.Y, o.Y), System.Math.Max(max.Z, o.Z));
            }
          }
          n = min.DistanceTo(max);
        }
        return n;
      }

      /// <summary>
      /// The single entry point for contour extraction; export and any other caller go through it.
      /// </summary>
      internal bool GetRevitPanel(AnalyticalPanel analyticalPanel, out List<CurveArray> faces, out List<CurveArray> holes)
      {
        return GetRevitPanelUsingLoops(analyticalPanel, out faces, out holes);
      }

      /// <summary>
      /// Returns null both for an id that was never imported and for one whose creation produced no
      /// element, because a null creation result is also stored.
      /// </summary>
      public Element GetMappedImportedElement(long importedSMXid)
      {
        Element element;
        if (_MappedImportedElements.TryGetValue(importedSMXid, out element))
        {
          return element;
        }

        return null;
      }

      /// <summary>
      /// Any Revit element that is an AnalyticalPanel is accepted as a match for an SMX panel,
      /// whatever its role.
      /// </summary>
      protected override bool VerifyExistingElement<Tsmx>(Element rvtElement)
      {
        return rvtElement is AnalyticalPanel;
      }

      /// <summary>
      /// The result, possibly null, is stored under the SMX id. Dictionary.Add throws if the same
      /// SMX id is mapped twice within one import.
      /// </summary>
      protected override Element CreateNewRevitElement<T>(REX::Element importedElement, out bool createInSMXIffailed)
      {
        createInSMXIffailed = true;
        Element e = CreateRevitPanel(importedElement as Panel, RevitImporter.ImportedModelSMX);
        _MappedImportedElements.Add(importedElement.Id, e);
        return e;
      }

      protected override void UpdateRevitElement<T>(REX::Element importedElement, Element revitElement)
      {
        // Records the mapping before the update, because UpdateRevitPanel may replace this entry
        // when it rebuilds the panel.
        _MappedImportedElements.Add(importedElement.Id, revitElement);

        if (revitElement is AnalyticalPanel)
        {
          UpdateRevitPanel(revitElement as AnalyticalPanel, importedElement as Panel, RevitImporter.ImportedModelSMX);
        }
      }

      /// <summary>
      /// Only Create and Edit actions on the Panels table are imported. The progress total is the
      /// count of all imported SMX panels, not the count of actions.
      /// </summary>
      public void ImportFromSMX(TransferPlan plan)
      {
        List<TransferAction> panelActions = plan.Actions.Where(a => a.AffectedTable == ETable.Panels && (a.Kind == TransferAction.ActionKind.Create || a.Kind == TransferAction.ActionKind.Edit)).ToList();
        MessageStartElementsProcess(typeof(Panel), RevitImporter.ImportedModelSMX.Data.Panels.Count);
        // A fresh map per import, so ids from an earlier import cannot collide in the Add calls.
        _MappedImportedElements = new Dictionary<long, Element>();

        foreach (TransferAction a in panelActions)
        {
          ImportElement<Panel>(plan, a);
        }

        // Added for update Wall
        try
        {
          // Regeneration failures are only traced, so import finishes and the end message is still
          // sent.
          RevitAccess.RevitDocument.Regenerate();
        }
        catch (System.Exception e)
        {
          System.Diagnostics.Trace.TraceError(e.Message);
        }
        MessageEndElementsProcess(typeof(Panel));
      }

      /// <summary>
      /// Does nothing when the panel's section id is unknown in the input model. The wall type is
      /// replaced only when AddPanelSection yields a WallType.
      /// </summary>
      private void UpdateRevitWall(Autodesk.Revit.DB.Wall wall, Panel panel, Model smxInput)
      {
        if (!smxInput.Data.PanelSectionsById.ContainsKey(panel.PanelSectionId))
        {
          return;
        }

        PanelSection section = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
        // Try to update with more impact
        var w = RevitAccess.Families.AddPanelSection(section, PanelStructuralType.Wall, wall.WallType, smxInput) as WallType;
        if (w != null)
        {
          wall.WallType = w;
        }
      }

      /// <summary>
      /// Starts from a copy of the panel's current transform, so its origin is kept and only the
      /// three axes change. A string that does not split into exactly nine parts on single spaces
      /// leaves the panel untouched.
      /// </summary>
      private void SetLocalCoordinateSystemForPanel(Autodesk.Revit.DB.Structure.AnalyticalPanel analyticalPanel, REX::Panel panel)
      {
        Autodesk.Revit.DB.Transform transform = new Autodesk.Revit.DB.Transform(analyticalPanel.GetTransform());

        // Read the local X, Y and Z axes stored as nine space-separated values and use them as the basis of the transform
        string[] dirs = panel.LocalDirectionX.Split(' ');

        if (dirs.Count() == 9)
        {
          double Local_X_X = 1;
          double Local_X_Y = 0;
          double Local_X_Z = 0;
          double Local_Y_X = 0;
          double Local_Y_Y = 1;
          double Local_Y_Z = 0;
          double Local_Z_X = 0;
          double Local_Z_Y = 0;
          double Local_Z_Z = 1;

          // TryParse writes 0 into its out argument when parsing fails, so an unreadable token
          // becomes 0 rather than keeping the initial value above.
          double.TryParse(dirs[0], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_X_X);
          double.TryParse(dirs[1], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_X_Y);
          double.TryParse(dirs[2], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_X_Z);
          double.TryParse(dirs[3], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Y_X);
          double.TryParse(dirs[4], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Y_Y);
          double.TryParse(dirs[5], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Y_Z);
          double.TryParse(dirs[6], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Z_X);
          double.TryParse(dirs[7], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Z_Y);
          double.TryParse(dirs[8], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out Local_Z_Z);

          XYZ localX = new XYZ(Local_X_X, Local_X_Y, Local_X_Z);
          XYZ localY = new XYZ(Local_Y_X, Local_Y_Y, Local_Y_Z);
          XYZ localZ = new XYZ(Local_Z_X, Local_Z_Y, Local_Z_Z);

          // Normalise the X, Y and Z vectors
          localX = localX.Normalize();
          localY = localY.Normalize();
          localZ = localZ.Normalize();

          transform.BasisX = localX;
          transform.BasisY = localY;
          transform.BasisZ = localZ;

          // If Revit rejects the rebuilt transform, the panel keeps its previous one.
          if (analyticalPanel.IsValidTransform(transform))
          {
            analyticalPanel.SetTransform(transform);
          }
        }
      }

      /// <summary>
      /// Updates a panel in this order: section and material, role, analysis type, geometry, pinned
      /// state, and finally local axes. The geometry step either reshapes the panel in place or
      /// replaces it with a new single-curvature panel.
      /// </summary>
      private void UpdateRevitPanel(Autodesk.Revit.DB.Structure.AnalyticalPanel analyticalPanel, Panel panel, Model smxInput)
      {
        Autodesk.Revit.DB.Material element = null;
        // Section ids of 0 or less skip both material and thickness. Thickness is converted from
        // base units into Revit length units.
        if (panel.PanelSectionId > 0)
        {
          PanelSection section = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
          if (section.MaterialId > 0)
          {
            Material m = smxInput.Data.MaterialsById[section.MaterialId];
            element = RevitAccess.Families.AddMaterial(m);
            analyticalPanel.MaterialId = element.Id;
          }
          analyticalPanel.Thickness = RevitAccess.Engine.GetRevitFromBase(section.Thickness, EUnitType.UT_Length);
        }

        // Inverse of the role-to-type mapping used on export; any other type becomes a generic
        // role.
        switch (panel.StructuralType)
        {
          case PanelStructuralType.Floor:
            analyticalPanel.StructuralRole = AnalyticalStructuralRole.StructuralRoleSlab;
            break;
          case PanelStructuralType.Wall:
            analyticalPanel.StructuralRole = AnalyticalStructuralRole.StructuralRoleWall;
            break;
          case PanelStructuralType.Cladding:
            analyticalPanel.StructuralRole = AnalyticalStructuralRole.StructuralRoleCurtainWall;
            break;
          default:
            analyticalPanel.StructuralRole = AnalyticalStructuralRole.StructuralRoleGeneric;
            break;
        }

        analyticalPanel.AnalyzeAs = GetAnalyzeAsRSA2Rvt(panel.AnalyzeAs);

        // Pinned panels cannot be edited, so unpin them here
        // to preserve the pinned state we need to set it back to its original state at the end of this method
        bool wasPinned = analyticalPanel.Pinned;
        if (analyticalPanel.Pinned)
        {
          if (!PinnedPanelsExist)
          {
            ExportMessage msg = new ExportMessage()
            {
              Type = SMX.Core.Message.MessageType.Warning,
              ExportMessageContent = ExportMessage.ExportMessageType.RefPointNotFound,
              Table = ETable.Panels
            };

            RevitImporter.Observer.Message(msg);

            PinnedPanelsExist = true;
          }

          analyticalPanel.Pinned = false;
        }

        // Only the first face is used as the outline. Arcs are collected separately for the
        // single-curvature case.
        CurveArray outline = CreateRevitContour(panel.Faces.First(), smxInput.Data);

        var capturedCurves = new CurveLoop();

        CurveArray outlineArcs = new CurveArray();

        for (int i = 0; i < outline.Size; i++)
        {
          var curve = outline.get_Item(i).Clone();
          capturedCurves.Append(curve);
          if (curve is Autodesk.Revit.DB.Arc)
          {
            outlineArcs.Append(curve.Clone());
          }
        }

        // Planar outline: the contour is replaced, every existing opening is deleted, and one new
        // opening is created for each SMX hole, so the holes always match the SMX list exactly.
        if (capturedCurves.HasPlane())
        {
          analyticalPanel.SetOuterContour(capturedCurves);
          if (analyticalPanel.GetAnalyticalOpeningsIds().Count > 0)
          {
            RevitAccess.RevitDocument.Delete(analyticalPanel.GetAnalyticalOpeningsIds());
          }

          for (int i = 0; i < panel.Holes.Count; i++)
          {
            CurveArray hole = CreateRevitContour(panel.Holes[i], smxInput.Data);
            capturedCurves = new CurveLoop();
            for (int j = 0; j < hole.Size; j++)
            {
              var curve = hole.get_Item(j).Clone();
              capturedCurves.Append(curve);
            }
            Autodesk.Revit.DB.Structure.AnalyticalOpening.Create(RevitAccess.RevitDocument, capturedCurves, analyticalPanel.Id);
          }
        }
        else if (outlineArcs.Size == 2)
        {
          // Single curvature
          double oldThickness = analyticalPanel.Thickness;
          RevitAccess.RevitDocument.Delete(analyticalPanel.Id);

          Autodesk.Revit.DB.Arc arc1 = (outlineArcs.get_Item(0) as Autodesk.Revit.DB.Arc);
          Autodesk.Revit.DB.Arc arc2 = (outlineArcs.get_Item(1) as Autodesk.Revit.DB.Arc);

          // Extrusion length is the distance between the two arc centres.
          double length = arc1.Center.DistanceTo(arc2.Center);

          double l1 = arc1.Center.GetLength();
          double l2 = arc2.Center.GetLength();

          Autodesk.Revit.DB.Structure.AnalyticalPanel newPanel = null;
          // GetLength is the centre's distance from the origin, so the arc whose centre is farther
          // from the origin is the profile. For centres (0,0,0) and (0,0,10), l1 = 0 and l2 = 10,
          // so the else branch runs: arc2 is extruded along (0,0,-10).
          if (l1 > l2)
          {
            XYZ lineDirection = new XYZ(arc2.Center.X - arc1.Center.X, arc2.Center.Y - arc1.Center.Y, arc2.Center.Z - arc1.Center.Z);
            lineDirection = lineDirection.Normalize();
            lineDirection = lineDirection.Multiply(length);
            newPanel = AnalyticalPanel.Create(RevitAccess.RevitDocument, arc1, lineDirection);
          }
          else
          {
            XYZ lineDirection = new XYZ(arc1.Center.X - arc2.Center.X, arc1.Center.Y - arc2.Center.Y, arc1.Center.Z - arc2.Center.Z);
            lineDirection = lineDirection.Normalize();
            lineDirection = lineDirection.Multiply(length);
            newPanel = AnalyticalPanel.Create(RevitAccess.RevitDocument, arc2, lineDirection);
          }

          // Thickness was read before deletion, and the material from the section step is
          // reapplied to the new panel.
          newPanel.Thickness = oldThickness;
          if (element != null)
          {
            newPanel.MaterialId = element.Id;
          }
          // The Revit id on the SMX panel and the import map both point to the new panel from here
          // on, so GetMappedImportedElement returns it.
          analyticalPanel = newPanel; // the old panel is deleted: go on with the new one
          RevitExternalSmxParams.SetSmxRevitId(panel, newPanel.Id);
          _MappedImportedElements[panel.Id] = newPanel;
        }

        // restore the panel pinned state - if this was pinned originally
        if (wasPinned)
        {
          // Applied to whichever panel is current, so a rebuilt panel inherits the pinned state.
          analyticalPanel.Pinned = true;
        }

        // We should set the normal direction from the panel after these changes - otherwise, the crack and directions are not applied
        SetLocalCoordinateSystemForPanel(analyticalPanel, panel);
      }

      /// <summary>
      /// Builds a reference plane through the plane origin and the origin offset by each axis, with
      /// no view. Any exception yields null.
      /// </summary>
      private ReferencePlane SafeCreateReferencePlane(Plane DBPlane)
      {
        try
        {
          return RevitImporter.RevitDocument.Create.NewReferencePlane2(DBPlane.Origin, DBPlane.Origin + DBPlane.XVec, DBPlane.Origin + DBPlane.YVec, null);
        }
        catch (System.Exception)
        {
          return null;
        }
      }

      /// <summary>
      /// GetPlane throws for a loop that is not planar; here that case, like any other exception,
      /// returns null.
      /// </summary>
      public Plane SafeGetProfilePlane(CurveLoop profile)
      {
        try
        {
          return profile.GetPlane();
        }
        catch (System.Exception)
        {
          return null;
        }
      }


      /// <summary>
      /// A panel with no section (-1) is created only if it is cladding. Otherwise the SMX panel is
      /// marked with Revit id "-1" and nothing is created.
      /// </summary>
      private Element CreateRevitPanel(Panel panel, Model smxInput)
      {
        if (panel.PanelSectionId == -1 && panel.StructuralType != PanelStructuralType.Cladding)
        {
          RevitExternalSmxParams.SetSmxRevitId(panel, "-1");
          return null;
        }

        return CreateNewAnalyticalPanel(panel, smxInput);
      }

      /// <summary>
      /// Builds a wall from the section's wall type between the levels nearest the bottom and top
      /// of the panel's bounding box. Returns null when the section id is negative.
      /// </summary>
      private Element CreateNewWall(Panel panel, Model smxInput)
      {
        if (panel.PanelSectionId >= 0)
        {
          PanelSection section = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
          WallType wallType = RevitAccess.Families.AddPanelSection(section, PanelStructuralType.Wall, null, smxInput) as WallType;

          Box3D box3D = panel.GetBox3D(smxInput.Data);
          XYZ minPoint = RevitAccess.CSTransform.GetPointInCoordSystemRevit(box3D.MinPoint);
          XYZ maxPoint = RevitAccess.CSTransform.GetPointInCoordSystemRevit(box3D.MaxPoint);
          Level baseLevel = RevitAccess.Levels.NearestLevel(minPoint);
          Level topLevel = RevitAccess.Levels.NearestLevel(maxPoint);

          RevitAccess.Engine.GetRevitFromBase(box3D.GetDZ(), EUnitType.UT_Length); // Height

          CurveArray outline = CreateRevitContour(panel.Faces.First(), smxInput.Data); // Get the first contour
          List<Autodesk.Revit.DB.Curve> vc = new List<Autodesk.Revit.DB.Curve>();

          for (int i = 0; i < outline.Size; i++)
          {
            vc.Add(outline.get_Item(i));
          }

          Wall wall = Wall.Create(RevitAccess.RevitDocument, MakeSuperVerticalCurveArray(vc), wallType.Id, baseLevel.Id, true);
          REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_BASE_CONSTRAINT, baseLevel.Id);
          REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_HEIGHT_TYPE, topLevel.Id);

          // Offsets are measured from each chosen level. A box bottom at z 3.5 over a base level
          // at 3.0 gives a base offset of 0.5.
          double baseOffset = minPoint.Z - baseLevel.Elevation;
          REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_BASE_OFFSET, baseOffset);

          double topOffset = maxPoint.Z - topLevel.Elevation;
          REXGeometryRvt.SetParameter(wall, BuiltInParameter.WALL_TOP_OFFSET, topOffset);

          return wall;
        }

        return null;
      }

      /// <summary>
      /// Creates a new analytical panel using the same geometry rules as UpdateRevitPanel. Planar
      /// outlines become a panel directly, two-arc outlines are extruded, and anything else returns
      /// null before any property is set.
      /// </summary>
      private Element CreateNewAnalyticalPanel(Panel panel, Model smxInput)
      {
        Autodesk.Revit.DB.Material element = null;
        PanelSection section = null;

        // Same section rule as on update: ids of 0 or less mean no section, so no thickness and no
        // material are set.
        if (panel.PanelSectionId > 0)
        {
          section = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
          if (section.MaterialId > 0)
          {
            Material m = smxInput.Data.MaterialsById[section.MaterialId];
            element = RevitAccess.Families.AddMaterial(m);
          }
        }

        CurveArray outline = CreateRevitContour(panel.Faces.First(), smxInput.Data); // Get the first contour

        CurveLoop outlineLoop = new CurveLoop();
        CurveArray outlineArcs = new CurveArray();
        for (int i = 0; i < outline.Size; i++)
        {
          var curve = outline.get_Item(i).Clone();
          outlineLoop.Append(curve);
          if (curve is Autodesk.Revit.DB.Arc)
          {
            outlineArcs.Append(curve.Clone());
          }
        }

        Autodesk.Revit.DB.Structure.AnalyticalPanel panelNew = null;

        if (outlineLoop.HasPlane())
        {
          panelNew = AnalyticalPanel.Create(RevitAccess.RevitDocument, outlineLoop);
        }
        else if (outlineArcs.Size == 2)
        {
          // Single curvature
          Autodesk.Revit.DB.Arc arc1 = (outlineArcs.get_Item(0) as Autodesk.Revit.DB.Arc);
          Autodesk.Revit.DB.Arc arc2 = (outlineArcs.get_Item(1) as Autodesk.Revit.DB.Arc);

          double length = arc1.Center.DistanceTo(arc2.Center);

          double l1 = arc1.Center.GetLength();
          double l2 = arc2.Center.GetLength();

          if (l1 > l2)
          {
            XYZ lineDirection = new XYZ(arc2.Center.X - arc1.Center.X, arc2.Center.Y - arc1.Center.Y, arc2.Center.Z - arc1.Center.Z);
            lineDirection = lineDirection.Normalize();
            lineDirection = lineDirection.Multiply(length);
            panelNew = AnalyticalPanel.Create(RevitAccess.RevitDocument, arc1, lineDirection);
          }
          else
          {
            XYZ lineDirection = new XYZ(arc1.Center.X - arc2.Center.X, arc1.Center.Y - arc2.Center.Y, arc1.Center.Z - arc2.Center.Z);
            lineDirection = lineDirection.Normalize();
            lineDirection = lineDirection.Multiply(length);
            panelNew = AnalyticalPanel.Create(RevitAccess.RevitDocument, arc2, lineDirection);
          }
        }

        if (panelNew == null)
        {
          return null;
        }

        if (section != null)
        {
          panelNew.Thickness = RevitAccess.Engine.GetRevitFromBase(section.Thickness, EUnitType.UT_Length);
        }

        switch (panel.StructuralType)
        {
          case PanelStructuralType.Floor:
            panelNew.StructuralRole = AnalyticalStructuralRole.StructuralRoleSlab;
            break;
          case PanelStructuralType.Wall:
            panelNew.StructuralRole = AnalyticalStructuralRole.StructuralRoleWall;
            break;
          case PanelStructuralType.Cladding:
            panelNew.StructuralRole = AnalyticalStructuralRole.StructuralRoleCurtainWall;
            break;
          default:
            panelNew.StructuralRole = AnalyticalStructuralRole.StructuralRoleGeneric;
            break;
        }

        if (element != null)
        {
          panelNew.MaterialId = element.Id;
        }
        panelNew.AnalyzeAs = GetAnalyzeAsRSA2Rvt(panel.AnalyzeAs);

        // Openings (holes) in panel
        for (int i = 0; i < panel.Holes.Count; i++)
        {
          outlineLoop = new CurveLoop();
          outline = CreateRevitContour(panel.Holes[i], smxInput.Data); // Get the ith contour
          for (int j = 0; j < outline.Size; j++)
          {
            var curve = outline.get_Item(j).Clone();
            outlineLoop.Append(curve);
          }
          Autodesk.Revit.DB.Structure.AnalyticalOpening analyticalOpening =
            Autodesk.Revit.DB.Structure.AnalyticalOpening.Create(RevitAccess.RevitDocument, outlineLoop, panelNew.Id);

          panelNew.GetAnalyticalOpeningsIds().Add(analyticalOpening.Id);
        }

        // Set the Local CoordinateSystem for the Panel
        SetLocalCoordinateSystemForPanel(panelNew, panel);

        return panelNew;
      }

      /// <summary>
      /// Builds a Revit floor on the level nearest the bottom corner of the panel's bounding box. A
      /// panel lying flat gets a flat floor; otherwise IsSlopedSlab must supply a slope line and
      /// slope, or null is returned.
      /// </summary>
      private Element CreateNewFloor(Panel panel, Model smxInput)
      {
        PanelSection section = smxInput.Data.PanelSectionsById[panel.PanelSectionId];
        FloorType floorType = RevitAccess.Families.AddPanelSection(section, PanelStructuralType.Floor, null, smxInput) as FloorType;

        System.Windows.Media.Media3D.Point3D minPoint = panel.GetBox3D(smxInput.Data).MinPoint;
        XYZ point = RevitAccess.CSTransform.GetPointInCoordSystemRevit(minPoint);
        Level baseLevel = RevitAccess.Levels.NearestLevel(point);

        CurveArray outline = CreateRevitContour(panel.Faces.First(), smxInput.Data); // Get the first contour
        // True when the panel's normal has almost no horizontal component, so the panel lies flat
        // and needs no slope.
        if (IsPanelVertical(panel, smxInput.Data))
        {
          // Vertical
          IList<Autodesk.Revit.DB.Curve> profileCurves = new List<Autodesk.Revit.DB.Curve>();
          for (int i = 0; i < outline.Size; i++)
          {
            Autodesk.Revit.DB.Curve curve = outline.get_Item(i);
            profileCurves.Add(curve.Clone());
          }
          var curveLoop = new CurveLoop(profileCurves);
          IList<CurveLoop> profileLoops = new System.Collections.Generic.List<CurveLoop>();
          profileLoops.Add(curveLoop);
          return Autodesk.Revit.DB.Floor.Create(RevitAccess.RevitDocument, profileLoops, floorType.Id, baseLevel.Id);
        }
        else
        {
          // Sloped
          Autodesk.Revit.DB.Line referenceLine = null;
          double slope;
          XYZ ptAtSlope0;
          if (IsSlopedSlab(ref outline, out referenceLine, out slope, out ptAtSlope0))
          {
            IList<Autodesk.Revit.DB.Curve> profileCurves = new List<Autodesk.Revit.DB.Curve>();
            for (int i = 0; i < outline.Size; i++)
            {
              Autodesk.Revit.DB.Curve curve = outline.get_Item(i);
              profileCurves.Add(curve.Clone());
            }
            var curveLoop = new CurveLoop(profileCurves);
            IList<CurveLoop> profileLoops = new System.Collections.Generic.List<CurveLoop>();
            profileLoops.Add(curveLoop);
            return Autodesk.Revit.DB.Floor.Create(RevitAccess.RevitDocument, profileLoops, floorType.Id, baseLevel.Id, true, referenceLine, slope);
          }
        }

        return null;
      }

      #region share functions

      /// <summary>
      /// Falls back to geometric analysis only when the stored type is Unknown.
      /// </summary>
      private PanelStructuralType GetPanelStructType(Panel panel, SMXModel smx)
      {
        if (panel.StructuralType == PanelStructuralType.Unknown)
        {
          return AnalysePanel(panel, smx);
        }

        return panel.StructuralType;
      }

      /// <summary>
      /// A flat panel whose normal has a near-zero Z component is upright, so it is a Wall; any
      /// other flat panel is a Floor. Panels that are not flat also default to Wall.
      /// </summary>
      private PanelStructuralType AnalysePanel(Panel panel, SMXModel smx)
      {
        PanelGeometry pGeo = new PanelGeometry(panel, smx);
        if (pGeo.IsFlat)
        {
          if (System.Math.Abs(pGeo.Transform.BasisZ.Z()) < ANG_EPSILON)
          {
            return PanelStructuralType.Wall;
          }
          else
          {
            return PanelStructuralType.Floor;
          }
        }

        return PanelStructuralType.Wall;
      }

      /// <summary>
      /// Compares the squared horizontal length of the normal with ANG_EPSILON squared, which
      /// avoids a square root.
      /// </summary>
      private bool IsPanelVertical(Panel panel, SMXModel smx)
      {
        PanelGeometry pGeo = new PanelGeometry(panel, smx);
        if (pGeo.IsFlat)
        {
          if (pGeo.Transform.BasisZ[0] * pGeo.Transform.BasisZ[0] + pGeo.Transform.BasisZ[1] * pGeo.Transform.BasisZ[1] < ANG_EPSILON * ANG_EPSILON)
          {
            return true;
          }
        }

        return false;
      }

      #endregion

      #region Panel-Performance

      /// <summary>
      /// Finds which outer-contour curve joins the two SMX nodes, in either direction, by
      /// converting each curve's end points into SMX coordinates.
      /// </summary>
      public bool GetCurveIndex(Autodesk.Revit.DB.Element panel, long firstNodeId, long secondNodeId, out int curveIndex)
      {
        bool found = false;
        // curveIndex is -1 for an element that is not an analytical panel. Otherwise it counts up
        // from 0 per curve, so a match on the third curve gives 2, and no match leaves it equal to
        // the curve count.
        curveIndex = -1;

        if (panel is Autodesk.Revit.DB.Structure.AnalyticalPanel)
        {
          Node firstRSANode = RevitImporter.ImportedModelSMX.Data.NodesById[firstNodeId];
          Node secondRSANode = RevitImporter.ImportedModelSMX.Data.NodesById[secondNodeId];

          XYZ firstRevitPoint = new XYZ(firstRSANode.X, firstRSANode.Y, firstRSANode.Z);
          XYZ secondRevitPoint = new XYZ(secondRSANode.X, secondRSANode.Y, secondRSANode.Z);

          curveIndex += 1;
          foreach (Autodesk.Revit.DB.Curve curve in (panel as AnalyticalPanel).GetOuterContour())
          {
            var firstRevitCurvePoint = RevitImporter.CSTransform.GetPointInCoordSystemSMX(curve.GetEndPoint(0));
            var secondRevitCurvePoint = RevitImporter.CSTransform.GetPointInCoordSystemSMX(curve.GetEndPoint(1));

            XYZ firstRevitPointAux = new XYZ(firstRevitCurvePoint.X, firstRevitCurvePoint.Y, firstRevitCurvePoint.Z);
            XYZ secondRevitPointAux = new XYZ(secondRevitCurvePoint.X, secondRevitCurvePoint.Y, secondRevitCurvePoint.Z);

            if (firstRevitPointAux.IsAlmostEqualTo(firstRevitPoint) && secondRevitPointAux.IsAlmostEqualTo(secondRevitPoint) ||
              secondRevitPointAux.IsAlmostEqualTo(firstRevitPoint) && firstRevitPointAux.IsAlmostEqualTo(secondRevitPoint))
            {
              found = true;
              return found;
            }
            curveIndex += 1;
          }
          return found;
        }

        return found;
      }
      #endregion
    }
}
