/*
 * Converts Revit structural load cases, load combinations and point, line and area loads into the
 * SMX model, and converts them back. On export, ExportToSMX writes cases first, then combinations,
 * then loads, because combinations and loads find their SMX load case by name in the model already
 * written. The SessionData id maps let a repeated export update the same SMX objects instead of
 * adding new ones. On import, ImportFromSMX keeps the same order, and the create and update
 * methods record each SMX case and combination id against its Revit element in two dictionaries
 * that later loads and combinations index. The overrides CreateNewRevitElement and
 * UpdateRevitElement dispatch on the SMX type to the per-kind create and update methods.
 */
using System;

using System.Linq;
using System.Collections.Generic;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Util;
using System.Windows.Media.Media3D;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using System.Diagnostics;
using IElement = Autodesk.SMX.Core.Schema.Element;
using SMXLoadCase = Autodesk.SMX.Core.Schema.LoadCase;
using SMXLoadCombination = Autodesk.SMX.Core.Schema.LoadCombination;
using SMXLoadCaseNature = Autodesk.SMX.Core.Schema.LoadCaseNature;
using SMXCombinationState = Autodesk.SMX.Core.Schema.CombinationState;
using SMXLoadCombinationComponent = Autodesk.SMX.Core.Schema.LoadCombinationComponent;
using SMXBar = Autodesk.SMX.Core.Schema.Bar;
using SMXPanel = Autodesk.SMX.Core.Schema.Panel;
using SMXLoadOrientation = Autodesk.SMX.Core.Schema.LoadOrientation;
using SMXLoad = Autodesk.SMX.Core.Schema.Load;
using SMXPointLoad = Autodesk.SMX.Core.Schema.PointLoad;
using SMXLineLoad = Autodesk.SMX.Core.Schema.LineLoad;
using SMXAreaLoad = Autodesk.SMX.Core.Schema.AreaLoad;
using SMXNode = Autodesk.SMX.Core.Schema.Node;
using SMXContour = Autodesk.SMX.Core.Schema.Contour;
using SMXModel = Autodesk.SMX.Core.Schema.SMXModel;
using SMXREXxyz = Autodesk.SMX.Core.REXxyz;
using SMXREXPlane = Autodesk.SMX.Core.REXPlane;
using SMXREXGeometry = Autodesk.SMX.Core.REXGeometry;

namespace Autodesk.SMX.RST.ElementUtils
{
  /// <summary>
  /// Holds only import state: the two SMX-to-Revit dictionaries and the plan used by the
  /// combination comparer. The export methods keep nothing here and work through RevitExporter and
  /// RevitAccess.SessionData.
  /// </summary>
  public class RevitLoads : RevitBaseTool
  {
    /// <summary>
    /// class ctor
    /// </summary>
    public RevitLoads (RevitAccess revitAccess)
      : base (revitAccess)
    {
    }

    /// <summary>
    /// Runs only when the export settings enable loads. Point, line and area loads come from the
    /// export set. Load cases and combinations are gathered with GetAllElementsOfType rather than
    /// from that set, so a load can still find its case by name.
    /// </summary>
    public override void ExportToSMX ()
    {
      // abort if export of loads is turned off
      if (!RevitExporter.Settings.ExportLoads)
        return;

      var elements2Export = RevitExporter.Elements2Export.Values;

      // Each list keeps only the elements of one Revit load class; anything else in the export set
      // is ignored by this exporter.
      var pointLoads = elements2Export.Where (e => e is PointLoad).Select (l => (PointLoad)l).ToList ();
      var lineLoads = elements2Export.Where (e => e is LineLoad).Select (l => (LineLoad)l).ToList ();
      var areaLoads = elements2Export.Where (e => e is AreaLoad).Select (l => (AreaLoad)l).ToList ();
      var loadCases = GetAllElementsOfType<LoadCase> ();
      var loadCombinations = GetAllElementsOfType<LoadCombination> ();

      // Order matters: combinations resolve their components against the SMX load cases by name,
      // and every load is skipped unless its LoadCaseName matches an SMX case already in
      // CurrentModelSMX.
      ExportLoadCases (loadCases);
      ExportLoadCombinations (loadCombinations);

      ExportPointLoads (pointLoads);
      ExportLineLoads (lineLoads);
      ExportAreaLoads (areaLoads);
    }

    /// <summary>
    /// Exports every case in the given order without filtering, so each Revit load case yields
    /// exactly one SMX case, wrapped in start and end progress messages.
    /// </summary>
    void ExportLoadCases (IList<LoadCase> loadCases)
    {
      MessageStartElementsProcess (typeof (SMXLoadCase), loadCases.Count);

      foreach (var loadCase in loadCases)
      {
        MessageProcessElement (typeof (SMXLoadCase), loadCase.Name);
        ExportLoadCase (loadCase);
      }

      MessageEndElementsProcess (typeof (SMXLoadCase));
    }

    /// <summary>
    /// Reuses the SMX case already mapped to this Revit id when there is one, so the same object,
    /// and any reference to it, survives a repeated export. It is removed and re-added, which moves
    /// it to the end of LoadCases instead of duplicating it.
    /// </summary>
    void ExportLoadCase (LoadCase loadCase)
    {
      SMXLoadCase smxLoadCase;

      // if element was already processed, this is a modify case; get the actual element before update
      var loadCaseBeforeUpdate = RevitAccess.SessionData.GetLoadCaseOfRevitId (loadCase.Id.IntegerValue, RevitExporter.CurrentModelSMX);
      if (loadCaseBeforeUpdate == null)
      {
        smxLoadCase = new SMXLoadCase ();
      }
      else
      {
        smxLoadCase = loadCaseBeforeUpdate;
        RevitExporter.CurrentModelSMX.Data.LoadCases.Remove (smxLoadCase);
      }

      // update LoadCase info
      smxLoadCase.Name = loadCase.Name;
      smxLoadCase.Nature = GetLoadCaseSmxNature (loadCase);

      // append to model
      RevitExporter.CurrentModelSMX.Data.LoadCases.Add (smxLoadCase);

      // always update revit ID - it could have changed
      RevitExternalSmxParams.SetSmxRevitId (smxLoadCase, loadCase.Id);

      // update IdMap
      RevitAccess.SessionData.AddLoadCase (loadCase.Id.IntegerValue, smxLoadCase);

      return;
    }

    /// <summary>
    /// Compares the case's SubcategoryId with the ids of eight built-in load case subcategories and
    /// returns the matching nature. A null id, or a subcategory outside these eight, falls back to
    /// Dead.
    /// </summary>
    SMXLoadCaseNature GetLoadCaseSmxNature (LoadCase loadCase)
    {
      var natureId = loadCase.SubcategoryId;

      if (natureId != null)
      {
        // Indexing Categories by BuiltInCategory gives the document's subcategory objects, whose
        // ElementIds are then compared by value.
        var subcategories = loadCase.Document.Settings.Categories;


        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesDead].Id))
          return SMXLoadCaseNature.Dead;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesLive].Id))
          return SMXLoadCaseNature.Live;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesRoofLive].Id))
          return SMXLoadCaseNature.RoofLive;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesSeismic].Id))
          return SMXLoadCaseNature.Seismic;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesSnow].Id))
          return SMXLoadCaseNature.Snow;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesTemperature].Id))
          return SMXLoadCaseNature.Temperature;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesWind].Id))
          return SMXLoadCaseNature.Wind;
        if ((natureId == subcategories[BuiltInCategory.OST_LoadCasesAccidental].Id))
          return SMXLoadCaseNature.Accidental;
      }

      return SMXLoadCaseNature.Dead;
    }

    /// <summary>
    /// Linear search of the SMX model's load cases. With duplicate names the first in list order
    /// wins, and an unknown name gives null, which the load exporters treat as a reason to skip the
    /// load.
    /// </summary>
    private SMXLoadCase GetLoadCaseOfName (string name)
    {
      var loadCase = from lc in RevitExporter.CurrentModelSMX.Data.LoadCases
                     where lc.Name == name
                     select lc;

      if (loadCase.Count () > 0)
        return loadCase.First ();

      return null;
    }

    /// <summary>
    /// Same search over combinations. SetLoadCombinationComponents calls it only after the case
    /// lookup fails, so a case wins over a combination with the same name.
    /// </summary>
    private SMXLoadCombination GetLoadCombinationOfName (string name)
    {
      var loadCombination = from lc in RevitExporter.CurrentModelSMX.Data.LoadCombinations
                            where lc.Name == name
                            select lc;

      if (loadCombination.Count () > 0)
        return loadCombination.First ();

      return null;
    }

    /// <summary>
    /// Works in two passes. The first writes every combination so that all of them exist in the SMX
    /// model. Only then does the second fill the components, because a component may name another
    /// combination that comes later in the list.
    /// </summary>
    void ExportLoadCombinations (List<LoadCombination> loadCombinations)
    {
      MessageStartElementsProcess (typeof (SMXLoadCombination), loadCombinations.Count ());

      foreach (var loadCombination in loadCombinations)
      {
        MessageProcessElement (typeof (SMXLoadCombination), loadCombination.Name);
        ExportLoadCombination (loadCombination);
      }

      foreach (var loadCombination in loadCombinations)
      {
        SetLoadCombinationComponents (loadCombination);
      }

      MessageEndElementsProcess (typeof (SMXLoadCombination));
    }

    /// <summary>
    /// Follows the same reuse, remove and append pattern as ExportLoadCase. Serviceability maps to
    /// Service, and every other Revit state, Ultimate included, maps to LRFD. Components are left
    /// to SetLoadCombinationComponents.
    /// </summary>
    void ExportLoadCombination (LoadCombination loadCombination)
    {
      SMXLoadCombination smxLoadCombination;

      var loadCombinationBeforeUpdate = RevitAccess.SessionData.GetLoadCombinationOfRevitId (loadCombination.Id.IntegerValue, RevitExporter.CurrentModelSMX);
      if (loadCombinationBeforeUpdate == null)
      {
        smxLoadCombination = new SMXLoadCombination ();
      }
      else
      {
        smxLoadCombination = loadCombinationBeforeUpdate;
        RevitExporter.CurrentModelSMX.Data.LoadCombinations.Remove (smxLoadCombination);
      }

      smxLoadCombination.Name = loadCombination.Name;
      smxLoadCombination.State = (loadCombination.State == LoadCombinationState.Serviceability) ?
        SMXCombinationState.Service : SMXCombinationState.LRFD;

      // append to model
      RevitExporter.CurrentModelSMX.Data.LoadCombinations.Add (smxLoadCombination);

      // always update revit ID - it could have changed
      RevitExternalSmxParams.SetSmxRevitId (smxLoadCombination, loadCombination.Id);

      // update IdMap
      RevitAccess.SessionData.AddLoadCombination (loadCombination.Id.IntegerValue, smxLoadCombination);

      return;
    }

    /// <summary>
    /// Rebuilds the component list from scratch, pairing the i-th LoadComponent with the i-th id
    /// from GetCaseAndCombinationIds, so both lists must share one order. Each id becomes an
    /// element name that is looked up first among SMX cases, then among combinations. A name found
    /// in neither leaves id at -1, and that component is dropped. Example: factors 1.2 on Dead and
    /// 1.6 on Live give two SMX components with Coefficient 1.2 and 1.6 and those cases' SMX Ids.
    /// </summary>
    void SetLoadCombinationComponents (LoadCombination loadCombination)
    {
      // ExportLoadCombination registered every combination in the first pass, so this lookup runs
      // only after all of them exist.
      SMXLoadCombination smxLoadCombination = RevitAccess.SessionData.GetLoadCombinationOfRevitId (loadCombination.Id.IntegerValue, RevitExporter.CurrentModelSMX);
      smxLoadCombination.Components.Clear ();
      int ii = 0;
      foreach (LoadComponent cp in loadCombination.GetComponents ())
      {
        // The id list is fetched again for every component; ii advances in step with the foreach
        // so both stay aligned.
        var elemId = loadCombination.GetCaseAndCombinationIds ()[ii++];
        var name = RevitAccess.RevitDocument.GetElement (elemId).Name;

        var factor = cp.Factor;

        int id = -1;

        var loadCase = GetLoadCaseOfName (name);
        if (loadCase != null)
        {
          id = loadCase.Id;
        }
        else
        {
          var loadCombinationOfName = GetLoadCombinationOfName (name);
          if (loadCombinationOfName != null)
          {
            id = loadCombinationOfName.Id;
          }
        }

        if (id > -1)
        {
          var currComponent = new SMXLoadCombinationComponent ();
          currComponent.Coefficient = factor;
          currComponent.LoadCaseId = id;
          smxLoadCombination.Components.Add (currComponent);
        }
      }
    }

    /// <summary>
    /// Returns the SMX Id of the bar or panel that stands for the host. When the host has no SMX
    /// counterpart it returns 0, the same value the export methods use for a load without a host.
    /// </summary>
    private int GetHostIdForLoad (Element elem)
    {
      var host = GetHostForLoad (elem);
      if (host == null) return 0;

      if (host is SMXBar)
        return (host as SMXBar).Id;
      else if (host is SMXPanel)
        return (host as SMXPanel).Id;

      return 0;
    }

    /// <summary>
    /// Gets an SMX element representing the Revit analytical based host
    /// </summary>
    private object GetHostForLoad (Element elem)
    {
      // Family instances map to SMX bars, and floors and walls to SMX panels, both through the
      // SessionData id maps. For an AnalyticalModel, the element behind the id it returns is
      // fetched and this method recurses on it, so a load hosted on analytical geometry still
      // finds the bar or panel exported for that element.
      if (elem is FamilyInstance)
      {
        var bar = RevitAccess.SessionData.GetBarOfRevitId (elem.Id.IntegerValue, RevitExporter.CurrentModelSMX);
        if (bar != null)
          return bar;
      }
      else if (elem is Floor
        || elem is Wall)
      {
        var panel = RevitAccess.SessionData.GetPanelOfRevitId (elem.Id.IntegerValue, RevitExporter.CurrentModelSMX);
        if (panel != null)
          return panel;
      }
      else if (elem is AnalyticalModel)
      {
        var analyticalId = (elem as AnalyticalModel).GetElementId ();
        if (analyticalId != null)
        {
          //it is an analytical model
          var analyticalModel = RevitAccess.RevitDocument.GetElement (analyticalId);

          return GetHostForLoad (analyticalModel);
        }
      }

      // Also reached when a family instance, floor or wall has no mapped SMX element.
      return null;
    }

    /// <summary>
    /// Reads LOAD_IS_REACTION. Any nonzero integer counts as a reaction, and an element without the
    /// parameter counts as an ordinary load. All three load exporters skip reactions.
    /// </summary>
    private bool isReaction (Element elem)
    {
      bool foundReaction = false;

      var reactionParam = elem.get_Parameter (BuiltInParameter.LOAD_IS_REACTION);
      if (reactionParam != null)
      {
        foundReaction = reactionParam.AsInteger () != 0;
      }

      return foundReaction;
    }

    /// <summary>
    /// Gets the SMX equivalent of the LoadOrientTo enum in Revit
    /// </summary>
    private SMXLoadOrientation GetLoadOrientation (LoadOrientTo orientation)
    {
      // Project maps to Global, WorkPlane to Local and HostLocalCoordinateSystem to Projected; any
      // other value falls back to Global. The import overload below applies the inverse mapping.
      switch (orientation)
      {
        case LoadOrientTo.Project:
          return SMXLoadOrientation.Global;
        case LoadOrientTo.WorkPlane:
          return SMXLoadOrientation.Local;
        case LoadOrientTo.HostLocalCoordinateSystem:
          return SMXLoadOrientation.Projected;
        default:
          break;
      }

      return SMXLoadOrientation.Global;
    }

    /// <summary>
    /// Progress starts with the full count, but reaction loads are skipped without a process
    /// message.
    /// </summary>
    void ExportPointLoads (IList<PointLoad> pointLoads)
    {
      MessageStartElementsProcess (typeof (SMXPointLoad), pointLoads.Count);

      foreach (var pointLoad in pointLoads)
      {
        if (!isReaction (pointLoad))
        {
          MessageProcessElement (typeof (SMXPointLoad), pointLoad.Name);
          ExportPointLoad (pointLoad);
        }
      }

      MessageEndElementsProcess (typeof (SMXPointLoad));
    }

    /// <summary>
    /// Does nothing when the load's case name has no SMX case. Otherwise it reuses the SMX point
    /// load mapped to this Revit id, converts each force and moment component to base units, places
    /// the load on a node at the transformed point and appends it to Loads.
    /// </summary>
    void ExportPointLoad (PointLoad pointLoad)
    {
      var smxLoadCase = GetLoadCaseOfName (pointLoad.LoadCaseName);
      if (smxLoadCase != null)
      {
        // if element was already processed, this is a modify case; get the actual element before update
        SMXPointLoad smxPointLoad;
        var pointLoadBeforeUpdate = RevitAccess.SessionData.GetElementOfRevitId<SMXPointLoad, SMXLoad> (pointLoad.Id.IntegerValue, RevitExporter.CurrentModelSMX.Data);
        if (pointLoadBeforeUpdate == null)
        {
          smxPointLoad = new SMXPointLoad ();
        }
        else
        {
          smxPointLoad = pointLoadBeforeUpdate as SMXPointLoad;
          RevitExporter.CurrentModelSMX.Data.Loads.Remove (smxPointLoad);

          // reset host id --> it may become actually null; in this case the update will get into the exporter
          smxPointLoad.HostId = 0;
        }

        // update load info
        smxPointLoad.Fx = RevitAccess.Engine.GetBaseFromRevit (pointLoad.ForceVector.X, Autodesk.REX.Framework.EUnitType.Force);
        smxPointLoad.Fy = RevitAccess.Engine.GetBaseFromRevit (pointLoad.ForceVector.Y, Autodesk.REX.Framework.EUnitType.Force);
        smxPointLoad.Fz = RevitAccess.Engine.GetBaseFromRevit (pointLoad.ForceVector.Z, Autodesk.REX.Framework.EUnitType.Force);

        // Moments use the Moment unit type while the forces above use Force; each component is
        // converted separately.
        smxPointLoad.Mx = RevitAccess.Engine.GetBaseFromRevit (pointLoad.MomentVector.X, Autodesk.REX.Framework.EUnitType.Moment);
        smxPointLoad.My = RevitAccess.Engine.GetBaseFromRevit (pointLoad.MomentVector.Y, Autodesk.REX.Framework.EUnitType.Moment);
        smxPointLoad.Mz = RevitAccess.Engine.GetBaseFromRevit (pointLoad.MomentVector.Z, Autodesk.REX.Framework.EUnitType.Moment);

        smxPointLoad.LoadCaseId = smxLoadCase.Id;

        // geometry
        var pointInRST = RevitExporter.CSTransform.GetPointInCoordSystemSMX (pointLoad.Point);
        // The point is first moved into the SMX coordinate system by CSTransform, and EnsureNode
        // supplies the node whose Id the load stores.
        smxPointLoad.Node = RevitExporter.CurrentModelSMX.Data.EnsureNode (pointInRST).Id;

        smxPointLoad.Orientation = GetLoadOrientation (pointLoad.OrientTo);

        // Without a host element, HostId keeps 0, either from the new object or from the reset in
        // the modify branch.
        if (pointLoad.HostElement != null)
        {
          smxPointLoad.HostId = GetHostIdForLoad (pointLoad.HostElement);
        }

        // always update revit ID - it could have changed
        RevitExternalSmxParams.SetSmxRevitId (smxPointLoad, pointLoad.Id);

        // Selection state is queried per load, so the SMX copy carries the Revit selection.
        smxPointLoad.Selected = RevitAccess.IsSelected (pointLoad, true);

        // append to model
        RevitExporter.CurrentModelSMX.Data.Loads.Add (smxPointLoad);
      }
    }

    void ExportLineLoads (IList<LineLoad> lineLoads)
    {
      MessageStartElementsProcess (typeof (SMXLineLoad), lineLoads.Count);

      foreach (var lineLoad in lineLoads)
      {
        if (!isReaction (lineLoad))
        {
          MessageProcessElement (typeof (SMXLineLoad), lineLoad.Name);
          ExportLineLoad (lineLoad);
        }
      }

      MessageEndElementsProcess (typeof (SMXLineLoad));
    }

    /// <summary>
    /// Follows the same flow as ExportPointLoad, with start and end values. Each of the twelve
    /// force and moment components is converted with the linear force or linear moment density unit
    /// type. This method also registers the load through AddLineLoad after appending it.
    /// </summary>
    void ExportLineLoad (LineLoad lineLoad)
    {
      var smxLoadCase = GetLoadCaseOfName (lineLoad.LoadCaseName);
      if (smxLoadCase != null)
      {
        // if element was already processed, this is a modify case; get the actual element before update
        SMXLineLoad smxLineLoad;
        var lineLoadBeforeUpdate = RevitAccess.SessionData.GetElementOfRevitId<SMXLineLoad, SMXLoad> (lineLoad.Id.IntegerValue, RevitExporter.CurrentModelSMX.Data);
        if (lineLoadBeforeUpdate == null)
        {
          smxLineLoad = new SMXLineLoad ();
        }
        else
        {
          smxLineLoad = lineLoadBeforeUpdate as SMXLineLoad;
          RevitExporter.CurrentModelSMX.Data.Loads.Remove (smxLineLoad);

          // reset host id --> it may become actually null; in this case the update will get into the exporter
          smxLineLoad.HostId = 0;
          // Clearing Nodes is required because exactly two node ids are appended below; without it
          // a re-export would keep the old ids in front.
          smxLineLoad.Nodes.Clear ();
        }

        smxLineLoad.Orientation = GetLoadOrientation (lineLoad.OrientTo);

        smxLineLoad.Fx1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector1.X, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);
        smxLineLoad.Fy1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector1.Y, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);
        smxLineLoad.Fz1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector1.Z, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);

        smxLineLoad.Mx1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector1.X, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);
        smxLineLoad.My1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector1.Y, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);
        smxLineLoad.Mz1 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector1.Z, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);

        smxLineLoad.Fx2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector2.X, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);
        smxLineLoad.Fy2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector2.Y, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);
        smxLineLoad.Fz2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.ForceVector2.Z, Autodesk.REX.Framework.EUnitType.LinearForceDensity1);

        smxLineLoad.Mx2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector2.X, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);
        smxLineLoad.My2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector2.Y, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);
        smxLineLoad.Mz2 = RevitAccess.Engine.GetBaseFromRevit (lineLoad.MomentVector2.Z, Autodesk.REX.Framework.EUnitType.LinearMomentDensity1);

        smxLineLoad.LoadCaseId = smxLoadCase.Id;

        // this might be null in some cases for ByStick and ByPath load elements
        if (lineLoad.HostElement != null)
        {
          smxLineLoad.HostId = GetHostIdForLoad (lineLoad.HostElement);
        }

        smxLineLoad.IsProjected = lineLoad.IsProjected;

        // geometry
        int node1id = RevitExporter.CurrentModelSMX.Data.EnsureNode (RevitExporter.CSTransform.GetPointInCoordSystemSMX (lineLoad.StartPoint)).Id;
        int node2id = RevitExporter.CurrentModelSMX.Data.EnsureNode (RevitExporter.CSTransform.GetPointInCoordSystemSMX (lineLoad.EndPoint)).Id;
        // Nodes holds start then end in that order; CreateNewRevitLineLoad reads Nodes[0] as start
        // and Nodes[1] as end.
        smxLineLoad.Nodes.Add (node1id);
        smxLineLoad.Nodes.Add (node2id);

        smxLineLoad.IsUniform = lineLoad.IsUniform;

        // always update revit ID - it could have changed
        RevitExternalSmxParams.SetSmxRevitId (smxLineLoad, lineLoad.Id);

        smxLineLoad.Selected = RevitAccess.IsSelected (lineLoad, true);

        // append to model
        RevitExporter.CurrentModelSMX.Data.Loads.Add (smxLineLoad);

        RevitAccess.SessionData.AddLineLoad (lineLoad.Id.IntegerValue, smxLineLoad);
      }
    }

    void ExportAreaLoads (IList<AreaLoad> areaLoads)
    {
      MessageStartElementsProcess (typeof (SMXAreaLoad), areaLoads.Count);

      foreach (var areaLoad in areaLoads)
      {
        if (!isReaction (areaLoad))
        {
          MessageProcessElement (typeof (SMXAreaLoad), areaLoad.Name);
          ExportAreaLoad (areaLoad);
        }
      }

      MessageEndElementsProcess (typeof (SMXAreaLoad));
    }

    /// <summary>
    /// A load whose host maps to an SMX panel becomes one hosted SMX load. Any other load,
    /// including one whose host is not a panel, becomes one free SMX load per curve loop.
    /// </summary>
    void ExportAreaLoad (AreaLoad areaLoad)
    {
      var smxLoadCase = GetLoadCaseOfName (areaLoad.LoadCaseName);
      if (smxLoadCase != null)
      {
        SMXPanel smxPanel = null;
        if (areaLoad.HostElement != null)
        {
          smxPanel = GetHostForLoad (areaLoad.HostElement) as SMXPanel;
        }

        if (smxPanel != null)
        {
          CreateHostedAreaLoad (areaLoad, smxPanel, smxLoadCase);
        }
        else
        {
          CreateFreeAreaLoad (areaLoad, smxLoadCase);
        }
      }
    }

    /// <summary>
    /// Builds or reuses the SMX area load for one Revit area load and one curve index, filling
    /// forces, load case, up to three reference nodes, uniformity, selection and orientation. The
    /// caller sets contour and host, appends the load and registers it. On reuse the old entry is
    /// removed from both Loads and AreaLoadsIdMap, so the caller can add it again.
    /// </summary>
    private SMXAreaLoad CreateAreaLoadBase (AreaLoad areaLoad, SMXLoadCase loadCase, int curveIndex)
    {
      // if element was already processed, this is a modify case; get the actual element before update
      IdMapElem mapElem;
      SMXAreaLoad smxAreaLoad = GetAreaLoad (areaLoad.Id.IntegerValue, curveIndex, out mapElem);
      if (smxAreaLoad == null)
      {
        smxAreaLoad = new SMXAreaLoad ();
      }
      else
      {
        RevitExporter.CurrentModelSMX.Data.Loads.Remove (smxAreaLoad);
        RevitAccess.SessionData.AreaLoadsIdMap.RemoveElement (mapElem);

        // Node ids are reset so that a load with fewer reference points than before keeps no stale
        // ids; nodes past the new count stay 0.
        smxAreaLoad.Node1Id = smxAreaLoad.Node2Id = smxAreaLoad.Node3Id = 0;
      }

      // All nine components use AreaForce units; the values for points 2 and 3 are copied even
      // when the load is uniform.
      smxAreaLoad.Fx1 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector1.X, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fy1 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector1.Y, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fz1 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector1.Z, Autodesk.REX.Framework.EUnitType.AreaForce);

      smxAreaLoad.Fx2 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector2.X, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fy2 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector2.Y, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fz2 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector2.Z, Autodesk.REX.Framework.EUnitType.AreaForce);

      smxAreaLoad.Fx3 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector3.X, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fy3 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector3.Y, Autodesk.REX.Framework.EUnitType.AreaForce);
      smxAreaLoad.Fz3 = RevitAccess.Engine.GetBaseFromRevit (areaLoad.ForceVector3.Z, Autodesk.REX.Framework.EUnitType.AreaForce);

      smxAreaLoad.LoadCaseId = loadCase.Id;
      // CreateHostedAreaLoad overwrites this with the panel Id; free loads keep -1.
      smxAreaLoad.HostId = -1; //There is currently no way to retrieve host from area load object!!

      // always update revit ID - it could have changed
      RevitExternalSmxParams.SetSmxRevitId (smxAreaLoad, areaLoad.Id);

      // geometry
      int numPoints = Math.Min (3, areaLoad.NumRefPoints);
      // At most three reference points are converted: NumRefPoints 4 gives three nodes, and 1
      // gives a single node.
      List<int> nodes = new List<int> ();
      for (int i = 0; i < numPoints; i++)
      {
        //REVIT is global?? how to define local?
        XYZ coords = areaLoad.GetRefPoint (i);
        Point3D pt4RST = RevitAccess.CSTransform.GetPointInCoordSystemSMX (coords);
        SMXNode n = RevitExporter.CurrentModelSMX.Data.EnsureNode (pt4RST);
        nodes.Add (n.Id);
      }

      if (nodes.Count > 0)
        smxAreaLoad.Node1Id = nodes[0];
      if (nodes.Count > 1)
        smxAreaLoad.Node2Id = nodes[1];
      if (nodes.Count > 2)
        smxAreaLoad.Node3Id = nodes[2];

      // Uniform means fewer than two reference points: one point gives true, and two or three give
      // false.
      smxAreaLoad.IsUniform = (numPoints < 2);

      smxAreaLoad.Selected = RevitAccess.IsSelected (areaLoad, true);

      smxAreaLoad.Orientation = GetLoadOrientation (areaLoad.OrientTo);

      // Index 0 stores no curve id. GetAreaLoad treats a missing curve id as index 0, so the first
      // loop is still found on lookup.
      if (curveIndex > 0)
        RevitExternalSmxParams.SetSmxRevitCurveId (smxAreaLoad, curveIndex);

      return smxAreaLoad;
    }

    /// <summary>
    /// Always uses curve index 0, because a hosted load yields a single SMX load. The contour is
    /// taken from the panel's first face rather than from the Revit loops.
    /// </summary>
    void CreateHostedAreaLoad (AreaLoad areaLoad, SMXPanel host, SMXLoadCase loadCase)
    {
      var smxAreaLoad = CreateAreaLoadBase (areaLoad, loadCase, 0);

      // get host contour
      smxAreaLoad.HostId = host.Id;
      smxAreaLoad.Contour = host.Faces[0].Clone () as SMXContour;

      // append to model
      RevitExporter.CurrentModelSMX.Data.Loads.Add (smxAreaLoad);

      RevitAccess.SessionData.AddAreaLoad (areaLoad.Id.IntegerValue, smxAreaLoad);
    }

    /// <summary>
    /// Creates one SMX area load per Revit curve loop, each with its loop index as curve index. A
    /// load with two loops gives two SMX loads, indices 0 and 1, with the same forces and reference
    /// nodes.
    /// </summary>
    void CreateFreeAreaLoad (AreaLoad areaLoad, SMXLoadCase loadCase)
    {
      // an area load is imported as a list of areaLoads - one for each curveloop
      for (int curveIndex = 0; curveIndex < areaLoad.GetLoops ().Count; curveIndex++)
      {
        var smxAreaLoad = CreateAreaLoadBase (areaLoad, loadCase, curveIndex);

        // get curves defining the area load.
        CurveArray curveArray = new CurveArray ();
        // The loop's curves are copied into a CurveArray because CreateSmxContour takes that type.
        foreach (Curve currCurve in areaLoad.GetLoops ()[curveIndex])
        {
          curveArray.Append (currCurve);
        }

        // convert Autodesk.Revit.DB.CurveArray to SMX Contour
        SMXContour smxContour = CreateSmxContour (curveArray);

        // attach the contour to the SMX load
        smxAreaLoad.Contour = smxContour;

        // append to model
        RevitExporter.CurrentModelSMX.Data.Loads.Add (smxAreaLoad);

        // Every loop's SMX load is registered under the same Revit id; GetAreaLoad later tells
        // them apart by curve index.
        RevitAccess.SessionData.AddAreaLoad (areaLoad.Id.IntegerValue, smxAreaLoad);
      }
    }

    /// <summary>
    /// The case import fills smxLoadCase2rst, which every combination and load importer indexes.
    /// Running the steps in another order makes those dictionary lookups throw.
    /// </summary>
    public void ImportFromSMX (TransferPlan plan)
    {
      // Import load cases first since loads depend on load cases
      ImportLoadCasesFromSmx (plan);

      //Now load combinations - the create method checks dependencies between combinations
      ImportLoadCombinationsFromSmx (plan);

      // Now loads
      ImportLoadsFromSmx (plan);
    }

    /// <summary>
    /// Imports loads from SMX.
    /// </summary>
    private void ImportLoadsFromSmx (TransferPlan plan)
    {
      // Only Add and Modify actions on the load table are handled here.
      var actions = plan.Actions.Where (a => a.AffectedTable == Autodesk.SMX.Core.ETable.load && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Modify)).ToList ();

      MessageStartElementsProcess (typeof (SMXLoad), RevitImporter.ImportedModelSMX.Data.Loads.Count);

      foreach (var action in actions)
      {
        // Each action has its own try, so one failing load is passed to HandleImportException and
        // the remaining actions still import.
        try
        {
          var element = plan.getIncomingEntity (action);
          // Point, line and area loads share the SMXLoad base type; any other entity type is
          // ignored.
          if (element is SMXPointLoad)
            ImportElement<SMXPointLoad, SMXLoad> (plan, action);
          else if (element is SMXLineLoad)
            ImportElement<SMXLineLoad, SMXLoad> (plan, action);
          else if (element is SMXAreaLoad)
            ImportElement<SMXAreaLoad, SMXLoad> (plan, action);
        }
        catch (Exception e)
        {
          RevitImporter.HandleImportException (plan, action, e);
        }
      }

      MessageEndElementsProcess (typeof (SMXLoad));
    }

    /// <summary>
    /// Orders two combinations ascending by the largest LoadCaseId among their components. It needs
    /// sortPlan set to the current plan and at least one component in each. Example: components {2,
    /// 7} against {12} compare 7 with 12, so the first sorts earlier.
    /// </summary>
    int CompareLoadCombinations (TransferAction left, TransferAction right)
    {
      var lcLeft = sortPlan.getIncomingEntity (left) as SMXLoadCombination;
      var lcRight = sortPlan.getIncomingEntity (right) as SMXLoadCombination;

      var leftTop = lcLeft.Components.Select (n => n.LoadCaseId).Max ();
      var rightTop = lcRight.Components.Select (n => n.LoadCaseId).Max ();

      return leftTop.CompareTo (rightTop);
    }

    /// <summary>
    /// Imports load combinations from SMX.
    /// </summary>
    private void ImportLoadCombinationsFromSmx (TransferPlan plan)
    {
      // Orders the combination actions and then imports them. Combinations whose component ids all
      // stay at or below the last imported case key keep plan order and come first; the rest
      // follow, sorted by their largest component id. Example: last key 5 and combinations A{1,3},
      // B{2,7}, C{12} give the order A, B, C, and a D{9} would land between B and C.
      var actions = plan.Actions.Where (a => a.AffectedTable == ETable.loadCombination && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Modify)).ToList ();

      var store = new List<TransferAction> ();
      var sortList = new List<TransferAction> ();

      // LastOrDefault takes the last key the dictionary enumerates, or 0 when no case was
      // imported.
      var lastLoadCase = smxLoadCase2rst.Keys.LastOrDefault ();

      for (int ii = 0; ii < actions.Count (); ++ii)
      {
        var lc = plan.getIncomingEntity (actions[ii]) as SMXLoadCombination;
        var lcMx = lc.Components.Select (n => n.LoadCaseId).Max ();
        if (lcMx <= lastLoadCase)
        {
          store.Add (actions[ii]);
        }
        else
        {
          sortList.Add (actions[ii]);
        }
      }

      // The comparison delegate receives only the two actions, so the plan reaches
      // CompareLoadCombinations through this field.
      sortPlan = plan;
      sortList.Sort (CompareLoadCombinations);

      store.AddRange (sortList);

      actions = store;

      MessageStartElementsProcess (typeof (SMXLoadCombination), RevitImporter.ImportedModelSMX.Data.LoadCombinations.Count);

      foreach (var action in actions)
      {
        ImportElement<SMXLoadCombination> (plan, action);
      }

      MessageEndElementsProcess (typeof (SMXLoadCombination));
    }

    /// <summary>
    /// Imports load cases from SMX.
    /// </summary>
    private void ImportLoadCasesFromSmx (TransferPlan plan)
    {
      var actions = plan.Actions.Where (a => a.AffectedTable == Autodesk.SMX.Core.ETable.loadCase && (a.Kind == TransferAction.ActionKind.Add || a.Kind == TransferAction.ActionKind.Modify)).ToList ();

      MessageStartElementsProcess (typeof (SMXLoadCase), RevitImporter.ImportedModelSMX.Data.LoadCases.Count);

      foreach (var action in actions)
      {
        // Each created or updated case is recorded in smxLoadCase2rst by CreateNewRevitLoadCase or
        // UpdateRevitLoadCase.
        ImportElement<SMXLoadCase> (plan, action);
      }

      MessageEndElementsProcess (typeof (SMXLoadCase));
    }

    /// <summary>
    /// Creates a new Revit element from the specified SMX element.
    /// </summary>
    /// <param name="importedElement">The SMX element to create Revit element from.</param>
    /// <returns>The newly created Revit element.</returns>
    protected override Element CreateNewRevitElement<T> (IElement importedElement, out bool createInSMXIffailed)
    {
      // Set before any branch, so it is true for every kind, including the null return for an
      // unknown type.
      createInSMXIffailed = true;

      // single elements:
      if (importedElement is SMXLoadCase)
      {
        return CreateNewRevitLoadCase (importedElement as SMXLoadCase);
      }
      else if (importedElement is SMXLoadCombination)
      {
        return CreateNewRevitLoadCombination (importedElement as SMXLoadCombination);
      }
      else if (importedElement is SMXPointLoad)
      {
        return CreateNewRevitPointLoad (importedElement as SMXPointLoad);
      }
      else if (importedElement is SMXLineLoad)
      {
        return CreateNewRevitLineLoad (importedElement as SMXLineLoad);
      }
      else if (importedElement is SMXAreaLoad)
      {
        return CreateNewRevitAreaLoad (importedElement as SMXAreaLoad);
      }

      // An unknown SMX type produces no Revit element.
      return null;
    }

    /// <summary>
    /// Updates existing Revit element to match SMX data.
    /// </summary>
    /// <param name="importedElement">SMX data.</param>
    /// <param name="revitElement">An element existing in this model to be updated with SMX data.</param>
    protected override void UpdateRevitElement<T> (IElement importedElement, Element revitElement)
    {
      // single elements:
      if (importedElement is SMXLoadCase)
      {
        // revitElement is cast with as, so a Revit element of the wrong kind reaches the update
        // method as null.
        UpdateRevitLoadCase (importedElement as SMXLoadCase, revitElement as LoadCase);
      }
      else if (importedElement is SMXLoadCombination)
      {
        UpdateRevitLoadCombination (importedElement as SMXLoadCombination, revitElement as LoadCombination);
      }
      else if (importedElement is SMXPointLoad)
      {
        UpdateRevitPointLoad (importedElement as SMXPointLoad, revitElement as PointLoad);
      }
      else if (importedElement is SMXLineLoad)
      {
        UpdateRevitLineLoad (importedElement as SMXLineLoad, revitElement as LineLoad);
      }
      else if (importedElement is SMXAreaLoad)
      {
        UpdateRevitAreaLoad (importedElement as SMXAreaLoad, revitElement as AreaLoad);
      }
    }

    /// <summary>
    /// Capitalises the first character and lowercases the rest; null or empty gives an empty
    /// string. Example: RoofLive becomes Rooflive, and Dead stays Dead.
    /// </summary>
    private String NatureName2RST (String smxNatureName)
    {
      if ((smxNatureName == null) || (smxNatureName == ""))
        return "";

      return smxNatureName.Substring (0, 1).ToUpper () + smxNatureName.Substring (1).ToLower ();
    }

    /// <summary>
    /// Obtains a Revit load case category corresponding to a SMX nature.
    /// </summary>
    /// <param name="smxNature">A SMX load case nature.</param>
    /// <returns>The equivalent Revit load case category.</returns>
    private LoadCaseCategory GetCategory4LoadCaseNature (SMXLoadCaseNature smxNature)
    {
      // Live breaks out of the switch and, like any nature not listed, ends at the Live return
      // below.
      switch (smxNature)
      {
        case SMXLoadCaseNature.Dead:
          {
            return LoadCaseCategory.Dead;
          }
        case SMXLoadCaseNature.Live:
          {
            break;
          }
        case SMXLoadCaseNature.RoofLive:
          {
            return LoadCaseCategory.RoofLive;
          }
        case SMXLoadCaseNature.Seismic:
          {
            return LoadCaseCategory.Seismic;
          }
        case SMXLoadCaseNature.Snow:
          {
            return LoadCaseCategory.Snow;
          }
        case SMXLoadCaseNature.Temperature:
          {
            return LoadCaseCategory.Temperature;
          }
        case SMXLoadCaseNature.Wind:
          {
            return LoadCaseCategory.Wind;
          }
        case SMXLoadCaseNature.Accidental:
          {
            return LoadCaseCategory.Accidental;
          }
      }

      return LoadCaseCategory.Live;
    }

    /// <summary>
    /// Create a new load case from the specified SMX data.
    /// </summary>
    /// <param name="smxLoadCase">SMX data.</param>
    /// <returns>Revit element created from SMX data.</returns>
    private Element CreateNewRevitLoadCase (SMXLoadCase smxLoadCase)
    {
      // Looks for a LoadNature whose name equals the enum's text exactly, and creates one named
      // through NatureName2RST otherwise. A Revit case with the same name is reused untouched;
      // only a missing case is created with that nature and category.
      var loadNature = new FilteredElementCollector (RevitAccess.RevitDocument).OfClass (typeof (LoadNature)).ToList ().FirstOrDefault (p => p.Name == smxLoadCase.Nature.ToString ());
      LoadNature revLoadNature;

      if (loadNature == null)
        revLoadNature = LoadNature.Create (RevitAccess.RevitDocument, NatureName2RST (smxLoadCase.Nature.ToString ()));
      else
        revLoadNature = loadNature as LoadNature;

      var loadCase = GetAllElementsOfType<LoadCase> ().FirstOrDefault (lc => lc.Name == smxLoadCase.Name);
      if (loadCase == null)
      {
        loadCase = LoadCase.Create (RevitAccess.RevitDocument, smxLoadCase.Name, revLoadNature.Id, GetCategory4LoadCaseNature (smxLoadCase.Nature));
      }

      // This record lets combinations and loads imported later find their Revit case; Add throws
      // if the same SMX Id arrives twice for this object.
      smxLoadCase2rst.Add (smxLoadCase.Id, loadCase);

      return loadCase;
    }

    /// <summary>
    /// Inverse of the export mapping: Global to Project, Local to WorkPlane, Projected to
    /// HostLocalCoordinateSystem; unlisted values give Project.
    /// </summary>
    private LoadOrientTo GetLoadOrientation (SMXLoadOrientation orientation)
    {
      switch (orientation)
      {
        case SMXLoadOrientation.Global:
          return LoadOrientTo.Project;
        case SMXLoadOrientation.Local:
          return LoadOrientTo.WorkPlane;
        case SMXLoadOrientation.Projected:
          return LoadOrientTo.HostLocalCoordinateSystem;
      }

      return LoadOrientTo.Project;
    }

    /// <summary>
    /// Creates a free point load at the SMX node's position in Revit coordinates, on a new
    /// horizontal sketch plane through the origin, using the first PointLoadType found, or null
    /// when there is none. Forces are divided by FEET2METERS and moments by a fixed factor, the
    /// same conversions UpdateRevitPointLoad applies.
    /// </summary>
    private Element CreateNewRevitPointLoad (SMXPointLoad smxPointLoad)
    {
      //REVIT is global??
      XYZ xyz = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxPointLoad.Node]));
      Plane geomPlan = Plane.CreateByNormalAndOrigin (new XYZ (0, 0, 1), new XYZ (0, 0, 0));
      SketchPlane skPlan = SketchPlane.Create (RevitAccess.RevitDocument, geomPlan);
      var pointLoadTypes = GetAllElementsOfType<PointLoadType> ();
      PointLoadType pointLoadType = null;
      if (pointLoadTypes != null && pointLoadTypes.Count > 0)
        pointLoadType = pointLoadTypes[0];

      XYZ forceVector = new XYZ (smxPointLoad.Fx / FEET2METERS, smxPointLoad.Fy / FEET2METERS, smxPointLoad.Fz / FEET2METERS);
      XYZ momentVector = new XYZ (smxPointLoad.Mx / 0.09290304, smxPointLoad.My / 0.09290304, smxPointLoad.Mz / 0.09290304);

      // REVIT is global??
      PointLoad pointLoad = PointLoad.Create (RevitAccess.RevitDocument, xyz, forceVector, momentVector, pointLoadType, skPlan);

      // The SMX load case must already be in smxLoadCase2rst; the dictionary indexer throws
      // KeyNotFoundException otherwise.
      pointLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxPointLoad.LoadCaseId].Id);

      // Orientation changes only when Revit permits it for this load; otherwise the load keeps the
      // orientation it was created with.
      if (pointLoad.IsOrientToPermitted (GetLoadOrientation (smxPointLoad.Orientation)))
      {
        pointLoad.OrientTo = GetLoadOrientation (smxPointLoad.Orientation);
      }

      return pointLoad;
    }

    /// <summary>
    /// Chooses the Revit form from HostId. A positive id is looked up first among imported bars,
    /// giving a load on the bar's analytical stick, then among panels, giving a load on one edge of
    /// the panel's analytical surface. HostId 0 or below gives a free load between the two SMX
    /// nodes. Returns null when neither host nor edge is found.
    /// </summary>
    private Element CreateNewRevitLineLoad (SMXLineLoad smxLineLoad)
    {
      // REVIT is global??
      Plane geomPlan = Plane.CreateByNormalAndOrigin (new XYZ (0, 0, 1), new XYZ (0, 0, 0));
      SketchPlane skPlan = SketchPlane.Create (RevitAccess.RevitDocument, geomPlan);
      var lineLoadTypes = GetAllElementsOfType<LineLoadType> ();
      LineLoadType lineLoadType = null;
      if (lineLoadTypes != null && lineLoadTypes.Count > 0)
        lineLoadType = lineLoadTypes[0];

      Element host = null;
      if (smxLineLoad.HostId > 0)
      {
        host = RevitImporter.Bars.GetMappedImportedElement (smxLineLoad.HostId) as Element;
        if (host != null)
        {
          XYZ forceVector1, forceVector2, momentVector1, momentVector2;
          // SmxLineLoadToValues repeats the start values at the end when the load is uniform.
          SmxLineLoadToValues (smxLineLoad, out forceVector1, out forceVector2, out momentVector1, out momentVector2);

          // REVIT is global??
          LineLoad lineLoad = LineLoad.Create (RevitAccess.RevitDocument, host.GetAnalyticalModel () as AnalyticalModelStick, forceVector1, momentVector1, lineLoadType);
          // Create takes only start vectors, so the end vectors are assigned afterwards.
          lineLoad.ForceVector2 = forceVector2;
          lineLoad.MomentVector2 = momentVector2;

          if (lineLoad.IsOrientToPermitted (GetLoadOrientation (smxLineLoad.Orientation)))
          {
            lineLoad.OrientTo = GetLoadOrientation (smxLineLoad.Orientation);
          }

          lineLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxLineLoad.LoadCaseId].Id);

          return lineLoad;
        }
        else
        {
          host = RevitImporter.Panels.GetMappedImportedElement (smxLineLoad.HostId) as Element;
          if (host == null) return null;

          XYZ forceVector1, forceVector2, momentVector1, momentVector2;
          SmxLineLoadToValues (smxLineLoad, out forceVector1, out forceVector2, out momentVector1, out momentVector2);

          // The edge is found from the SMX start and end node ids; a result of 0 or below returns
          // null without creating a load.
          int curveIndex = RevitImporter.Panels.GetCurveIndex (host, smxLineLoad.Nodes[0], smxLineLoad.Nodes[1]);
          if (curveIndex <= 0) return null;

          //REVIT is global??
          var lineLoad = LineLoad.Create (RevitAccess.RevitDocument, host.GetAnalyticalModel () as AnalyticalModelSurface, curveIndex, forceVector1, momentVector1, lineLoadType);
          lineLoad.ForceVector2 = forceVector2;
          lineLoad.MomentVector2 = momentVector2;

          if (lineLoad.IsOrientToPermitted (GetLoadOrientation (smxLineLoad.Orientation)))
          {
            lineLoad.OrientTo = GetLoadOrientation (smxLineLoad.Orientation);
          }

          lineLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxLineLoad.LoadCaseId].Id);

          return lineLoad;
        }
      }
      else
      {
        // REVIT is global??
        XYZ startPt = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[0]]));
        XYZ endPt = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxLineLoad.Nodes[1]]));
        // In the free case, forces pass through without conversion while moments are divided by
        // FEET2METERS, matching SmxLineLoadToValues.
        XYZ forceVector1 = new XYZ (smxLineLoad.Fx1, smxLineLoad.Fy1, smxLineLoad.Fz1);
        XYZ forceVector2 = new XYZ (smxLineLoad.Fx2, smxLineLoad.Fy2, smxLineLoad.Fz2);

        XYZ momentVector1 = new XYZ (smxLineLoad.Mx1 / FEET2METERS, smxLineLoad.My1 / FEET2METERS, smxLineLoad.Mz1 / FEET2METERS);
        XYZ momentVector2 = new XYZ (smxLineLoad.Mx2 / FEET2METERS, smxLineLoad.My2 / FEET2METERS, smxLineLoad.Mz2 / FEET2METERS);

        LineLoad lineLoad = LineLoad.Create (RevitAccess.RevitDocument, startPt, endPt, forceVector1, momentVector1, lineLoadType, skPlan);
        lineLoad.ForceVector2 = forceVector2;
        lineLoad.MomentVector2 = momentVector2;
        // Set explicitly so the new load is not a reaction, which ExportLineLoads would skip on a
        // later export.
        lineLoad.IsReaction = false;

        if (lineLoad.IsOrientToPermitted (GetLoadOrientation (smxLineLoad.Orientation)))
        {
          lineLoad.OrientTo = GetLoadOrientation (smxLineLoad.Orientation);
        }

        lineLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxLineLoad.LoadCaseId].Id);

        return lineLoad;
      }
    }

    /// <summary>
    /// Hosted uniform loads go on the mapped panel's analytical surface, and hosted non-uniform
    /// loads are rejected with NotSupportedException. Free loads use the contour nodes as one
    /// closed loop of straight lines, with a single pressure vector when uniform or three
    /// interpolated vectors otherwise. Area force components are multiplied by FEET2METERS in every
    /// branch.
    /// </summary>
    private Element CreateNewRevitAreaLoad (SMXAreaLoad smxAreaLoad)
    {
      // REVIT is global??
      Plane geomPlan = Plane.CreateByNormalAndOrigin (new XYZ (0, 0, 1), new XYZ (0, 0, 0));
      SketchPlane.Create (RevitAccess.RevitDocument, geomPlan);

      var areaLoadTypes = GetAllElementsOfType<AreaLoadType> ();
      AreaLoadType areaLoadType = null;
      if (areaLoadTypes != null && areaLoadTypes.Count > 0)
        areaLoadType = areaLoadTypes[0];

      if (smxAreaLoad.HostId > 0)
      {
        if (smxAreaLoad.IsUniform)
        {
          var host = RevitImporter.Panels.GetMappedImportedElement (smxAreaLoad.HostId);

          //REVIT is global??
          XYZ pressureVector = new XYZ (smxAreaLoad.Fx1 * FEET2METERS, smxAreaLoad.Fy1 * FEET2METERS, smxAreaLoad.Fz1 * FEET2METERS);

          AreaLoad areaLoad = AreaLoad.Create (RevitAccess.RevitDocument, host.GetAnalyticalModel () as AnalyticalModelSurface, pressureVector, areaLoadType);

          if (areaLoad.IsOrientToPermitted (GetLoadOrientation (smxAreaLoad.Orientation)))
          {
            areaLoad.OrientTo = GetLoadOrientation (smxAreaLoad.Orientation);
          }

          areaLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id);

          return areaLoad;
        }
        else
        {
          throw new NotSupportedException ("Non-uniform hosted area loads are not supported.");
        }
      }
      else
      {
        //converts SMX nodes to Revit XYZ to support erroneous loads (3 points defining axes of local reference system could be collinear)
        List<XYZ> pts = new List<XYZ> ();
        // Node ids are resolved through the imported model's NodesById and moved into Revit
        // coordinates, in contour order.
        foreach (int nodeId in smxAreaLoad.Contour.Nodes)
        {
          XYZ n = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[nodeId]));
          pts.Add (n);
        }

        if (smxAreaLoad.IsUniform)
        {
          //REVIT is global??
          XYZ pressureVector = new XYZ (smxAreaLoad.Fx1 * FEET2METERS, smxAreaLoad.Fy1 * FEET2METERS, smxAreaLoad.Fz1 * FEET2METERS);
          CurveLoop currCurveLoop;
          IList<CurveLoop> curveLoops = new List<CurveLoop> ();

          Curve currCurve;

          List<Curve> currCurveList = new List<Curve> ();

          // Joins consecutive points and closes the loop back to the first: points A, B, C give
          // lines A-B, B-C and C-A.
          for (int i = 0; i <= pts.Count - 1; i++)
          {
            if (i < pts.Count - 1)
              currCurve = Line.CreateBound (pts[i], pts[i + 1]);
            else
              currCurve = Line.CreateBound (pts[i], pts[0]);

            currCurveList.Add (currCurve);
          }

          currCurveLoop = CurveLoop.Create (currCurveList);

          curveLoops.Add (currCurveLoop);

          AreaLoad areaLoad = AreaLoad.Create (RevitAccess.RevitDocument, curveLoops, pressureVector, areaLoadType);

          if (areaLoad.IsOrientToPermitted (GetLoadOrientation (smxAreaLoad.Orientation)))
          {
            areaLoad.OrientTo = GetLoadOrientation (smxAreaLoad.Orientation);
          }

          areaLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id);

          return areaLoad;
        }
        else
        {
          IList<CurveLoop> curveLoops = new List<CurveLoop> ();
          int count = pts.Count;
          {
            CurveLoop currCurveLoop = new CurveLoop ();

            Curve currCurve;

            // Builds the same closed loop with a modulo index; (i + 1) % count maps the last point
            // back to index 0.
            for (int i = 0; i < count; i++)
            {
              currCurve = Line.CreateBound (pts[i], pts[(i + 1) % count]);
              currCurveLoop.Append (currCurve);
            }

            curveLoops.Add (currCurveLoop);
          }

          int[] ptIndices = new int[] { -1, -1, -1 };
          // pt0, pt1 and pt2 are the positions at which the start, end and top force vectors are
          // evaluated further down.
          var pt0 = new SMXREXxyz (pts[0].X, pts[0].Y, pts[0].Z);
          SMXREXxyz pt1 = null;
          SMXREXxyz pt2 = null;
          {
            // Looking for first point that is not duplicate
            ptIndices[0] = 0;
            // pt1 is the first point after pt0 that is not almost equal to it. The search stops
            // one short of the last point, so at least one candidate remains for pt2.
            for (int i = 1; i < count - 1; i++)
            {
              pt1 = new SMXREXxyz (pts[i].X, pts[i].Y, pts[i].Z);
              if (!SMXREXGeometry.PointsAreAlmostEqual (pt0, pt1))
              {
                ptIndices[1] = i;

                // Looking for second point that is not collinear with first 2 points
                ++i;
                // pt2 is the first later point not on the line through pt0 and pt1. The outer
                // break ends the search once a pt1 is found, whether or not a pt2 was.
                for (; i < count; ++i)
                {
                  pt2 = new SMXREXxyz (pts[i].X, pts[i].Y, pts[i].Z);
                  if (!SMXREXGeometry.IsPointOnLine (pt0, pt2, pt1))
                  {
                    ptIndices[2] = i;
                    break;
                  }
                }
                break;
              }
            }
          }

          XYZ startForceVector, endForceVector, topForceVector;
          {
            //REVIT is global??
            XYZ node1 = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxAreaLoad.Node1Id]));
            XYZ node2 = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxAreaLoad.Node2Id]));
            XYZ node3 = RevitImporter.CSTransform.GetPointInCoordSystemRevit (SMXModel.Node2Point3D (RevitImporter.ImportedModelSMX.Data.NodesById[smxAreaLoad.Node3Id]));
            // Each plane passes through the three SMX reference nodes, using the node's X and Y
            // with one force component as height, so XYtoZ gives that component linearly
            // interpolated at any plan position. Example: Fz1 = Fz2 = Fz3 = c gives a flat plane,
            // and all three vectors get Z = c times FEET2METERS.
            var curvePlaneX = new SMXREXPlane (new SMXREXxyz (node1.X, node1.Y, smxAreaLoad.Fx1 * FEET2METERS),
                                       new SMXREXxyz (node2.X, node2.Y, smxAreaLoad.Fx2 * FEET2METERS),
                                       new SMXREXxyz (node3.X, node3.Y, smxAreaLoad.Fx3 * FEET2METERS));

            var curvePlaneY = new SMXREXPlane (new SMXREXxyz (node1.X, node1.Y, smxAreaLoad.Fy1 * FEET2METERS),
                                       new SMXREXxyz (node2.X, node2.Y, smxAreaLoad.Fy2 * FEET2METERS),
                                       new SMXREXxyz (node3.X, node3.Y, smxAreaLoad.Fy3 * FEET2METERS));

            var curvePlaneZ = new SMXREXPlane (new SMXREXxyz (node1.X, node1.Y, smxAreaLoad.Fz1 * FEET2METERS),
                                       new SMXREXxyz (node2.X, node2.Y, smxAreaLoad.Fz2 * FEET2METERS),
                                       new SMXREXxyz (node3.X, node3.Y, smxAreaLoad.Fz3 * FEET2METERS));

            startForceVector = new XYZ (curvePlaneX.XYtoZ (pt0.x, pt0.y),
                                        curvePlaneY.XYtoZ (pt0.x, pt0.y),
                                        curvePlaneZ.XYtoZ (pt0.x, pt0.y));
            endForceVector = new XYZ (curvePlaneX.XYtoZ (pt1.x, pt1.y),
                                      curvePlaneY.XYtoZ (pt1.x, pt1.y),
                                      curvePlaneZ.XYtoZ (pt1.x, pt1.y));
            topForceVector = new XYZ (curvePlaneX.XYtoZ (pt2.x, pt2.y),
                                      curvePlaneY.XYtoZ (pt2.x, pt2.y),
                                      curvePlaneZ.XYtoZ (pt2.x, pt2.y));
          }

          // Create takes only the start vector; the other two are assigned right after.
          AreaLoad areaLoad = AreaLoad.Create (RevitAccess.RevitDocument, curveLoops, startForceVector, areaLoadType);
          areaLoad.ForceVector2 = endForceVector;
          areaLoad.ForceVector3 = topForceVector;

          if (areaLoad.IsOrientToPermitted (GetLoadOrientation (smxAreaLoad.Orientation)))
          {
            areaLoad.OrientTo = GetLoadOrientation (smxAreaLoad.Orientation);
          }

          areaLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID).Set (smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id);

          return areaLoad;
        }
      }
    }

    /// <summary>
    /// Builds Revit components by looking each SMX component id up among imported cases first, then
    /// among imported combinations; ids found in neither are traced and dropped. A Revit
    /// combination with the same name is reused as it is, with its components, type and state
    /// unchanged. Usage ids are set to an empty list.
    /// </summary>
    private Element CreateNewRevitLoadCombination (SMXLoadCombination smxLoadCombination)
    {
      var usageIds = new List<ElementId> ();

      var components = new List<LoadComponent> ();
      // The Envelope flag selects Envelope or Combination; Service maps to Serviceability and any
      // other state to Ultimate.
      LoadCombinationType type = (smxLoadCombination.Envelope) ? LoadCombinationType.Envelope : LoadCombinationType.Combination;
      LoadCombinationState state = (smxLoadCombination.State == SMXCombinationState.Service) ? LoadCombinationState.Serviceability : LoadCombinationState.Ultimate;

      foreach (SMXLoadCombinationComponent smxLoadComponent in smxLoadCombination.Components)
      {
        if (smxLoadCase2rst.ContainsKey (smxLoadComponent.LoadCaseId))
        {
          LoadComponent revitLoadComponent = new LoadComponent (smxLoadCase2rst[smxLoadComponent.LoadCaseId].Id, smxLoadComponent.Coefficient);
          components.Add (revitLoadComponent);
        }
        else if (smxLoadCaseCombination2rst.ContainsKey (smxLoadComponent.LoadCaseId))
        {
          LoadComponent revitLoadComponent = new LoadComponent (smxLoadCaseCombination2rst[smxLoadComponent.LoadCaseId].Id, smxLoadComponent.Coefficient);
          components.Add (revitLoadComponent);
        }
        else
        {
          Trace.WriteLine ("SMX: smxLoadCaseCombination2rst key not found!");
        }
      }

      var loadCombination = GetAllElementsOfType<LoadCombination> ().FirstOrDefault (lc => lc.Name == smxLoadCombination.Name);
      if (loadCombination == null)
      {
        loadCombination = LoadCombination.Create (RevitAccess.RevitDocument, smxLoadCombination.Name, type, state);
        loadCombination.SetComponents (components);
        loadCombination.SetUsageIds (usageIds);
      }

      // This record lets later combinations use this one as a component.
      smxLoadCaseCombination2rst.Add (smxLoadCombination.Id, loadCombination);

      return loadCombination;
    }

    /// <summary>
    /// Updates specified Revit load case element to the specified SMX data.
    /// </summary>
    /// <param name="smxLoadCase">SMX data.</param>
    /// <param name="rstLoadCase">Revit element to update.</param>
    private void UpdateRevitLoadCase (SMXLoadCase smxLoadCase, LoadCase rstLoadCase)
    {
      // Renames through LOAD_CASE_NAME only when the name differs and the parameter exists and is
      // writable.
      if (rstLoadCase.Name != smxLoadCase.Name)
      {
        // Change name:
        Parameter nameParam = rstLoadCase.get_Parameter (BuiltInParameter.LOAD_CASE_NAME);

        if (nameParam != null)
        {
          if (!nameParam.IsReadOnly)
          {
            nameParam.Set (smxLoadCase.Name);
          }
        }
      }

      // The nature is replaced only when the case already has a LoadNature. Creating one with the
      // NatureName2RST name is tried first. If Create throws, an existing nature whose name equals
      // the enum text is used instead, and when none is found the nature stays as it was.
      Parameter natureParameter = rstLoadCase.get_Parameter (BuiltInParameter.LOAD_CASE_NATURE);
      if (natureParameter != null)
      {
        var currentLoadNature = RevitAccess.RevitDocument.GetElement (natureParameter.AsElementId ()) as LoadNature;
        if (currentLoadNature != null)
        {
          LoadNature newLoadNature = null;
          try
          {
            // We must use RST-finite element nature name:
            newLoadNature = LoadNature.Create (RevitAccess.RevitDocument, NatureName2RST (smxLoadCase.Nature.ToString ()));
          }
          catch
          { //If the load nature already exists; just find it - bad flow but works
            var coll = new FilteredElementCollector (RevitAccess.RevitDocument);
            var temp = coll.OfClass (typeof (LoadNature)).ToList ();

            foreach (var nature in temp)
            {
              if (nature.Name == smxLoadCase.Nature.ToString ())
              {
                newLoadNature = nature as LoadNature;
                break;
              }
            }
          }

          if (newLoadNature != null)
          {
            if (currentLoadNature.Id != newLoadNature.Id)
              natureParameter.Set (newLoadNature.Id);
          }
        }
      }

      // Recorded even when nothing changed, so later loads and combinations can resolve this case.
      smxLoadCase2rst.Add (smxLoadCase.Id, rstLoadCase);
    }

    /// <summary>
    /// Updates specified Revit load combination element to the specified SMX data.
    /// </summary>
    /// <param name="smxLoadCombination">SMX data.</param>
    /// <param name="rstLoadCombination">Revit element to update.</param>
    private void UpdateRevitLoadCombination (SMXLoadCombination smxLoadCombination, LoadCombination rstLoadCombination)
    {
      // Only records the mapping; the Revit combination's name, state and components are left
      // unchanged.
      smxLoadCaseCombination2rst.Add (smxLoadCombination.Id, rstLoadCombination);
    }

    /// <summary>
    /// helper function to simplify setting Revit params
    /// </summary>
    private static void SetDoubleParam (Element rvtElement, BuiltInParameter param, double newVal)
    {
      // Writes only when the parameter exists, is writable and differs exactly from the new value;
      // a missing or read-only parameter is skipped without notice.
      var rvtVal = rvtElement.get_Parameter (param);
      //Check if value changed; cannot set default values
      if (rvtVal != null && rvtVal.AsDouble () != newVal && !rvtVal.IsReadOnly)
      {
        rvtVal.Set (newVal);
      }
    }

    /// <summary>
    /// helper function to simplify setting Revit params
    /// </summary>
    private static void SetIntegerParam (Element rvtElement, BuiltInParameter param, int newVal)
    {
      // Integer counterpart of SetDoubleParam, with the same skip rules.
      var rvtVal = rvtElement.get_Parameter (param);
      //Check if value changed; cannot set default values
      if (rvtVal != null && rvtVal.AsInteger () != newVal && !rvtVal.IsReadOnly)
      {
        rvtVal.Set (newVal);
      }
    }

    /// <summary>
    /// set all instance data for this Revit point Load
    /// from a smx payload
    /// </summary>
    /// <param name="rstPointLoad">The revit Element instance</param>
    /// <param name="smxPointLoad">the SMX data</param>
    void UpdateRevitPointLoad (SMXPointLoad smxPointLoad, PointLoad rstPointLoad)
    {
      // Same conversions as CreateNewRevitPointLoad, written into the six force and moment
      // parameters.
      XYZ forceVector = new XYZ (smxPointLoad.Fx / FEET2METERS, smxPointLoad.Fy / FEET2METERS, smxPointLoad.Fz / FEET2METERS);
      XYZ momentVector = new XYZ (smxPointLoad.Mx / 0.09290304, smxPointLoad.My / 0.09290304, smxPointLoad.Mz / 0.09290304);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_FORCE_FX, forceVector.X);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_FORCE_FY, forceVector.Y);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_FORCE_FZ, forceVector.Z);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_MOMENT_MX, momentVector.X);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_MOMENT_MY, momentVector.Y);
      SetDoubleParam (rstPointLoad, BuiltInParameter.LOAD_MOMENT_MZ, momentVector.Z);

      // Throws KeyNotFoundException when the load's SMX case was not imported by this object.
      ElementId loadCaseId = smxLoadCase2rst [smxPointLoad.LoadCaseId].Id;

      // Unlike the create methods, OrientTo is set here without asking IsOrientToPermitted.
      rstPointLoad.OrientTo = GetLoadOrientation (smxPointLoad.Orientation);

      var param = rstPointLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID);

      if ((param != null) && (param.AsElementId () != loadCaseId) && !param.IsReadOnly)
      {
        param.Set (loadCaseId);
      }

      return;
    }

    /// <summary>
    /// Produces Revit start and end vectors, copying forces as given and dividing moments by
    /// FEET2METERS. A uniform load ignores the stored end values and repeats the start ones, so Fz1
    /// = -5 with IsUniform gives f2.Z = -5 whatever Fz2 holds.
    /// </summary>
    void SmxLineLoadToValues (SMXLineLoad smxLineLoad, out XYZ f1, out XYZ f2, out XYZ m1, out XYZ m2)
    {
      //created with a min of 1; safe unroll
      f1 = new XYZ (smxLineLoad.Fx1, smxLineLoad.Fy1, smxLineLoad.Fz1);
      m1 = new XYZ (smxLineLoad.Mx1 / FEET2METERS, smxLineLoad.My1 / FEET2METERS, smxLineLoad.Mz1 / FEET2METERS);
      f2 = null;
      m2 = null;

      if (smxLineLoad.IsUniform)
      {
        f2 = f1;
        m2 = m1;
      }
      else
      {
        f2 = new XYZ (smxLineLoad.Fx2, smxLineLoad.Fy2, smxLineLoad.Fz2);
        m2 = new XYZ (smxLineLoad.Mx2 / FEET2METERS, smxLineLoad.My2 / FEET2METERS, smxLineLoad.Mz2 / FEET2METERS);
      }
    }

    /// <summary>
    /// set all instance data for this Revit line Load
    /// from a smx payload
    /// </summary>
    /// <param name="rvtLineLoad">The revit Element instance</param>
    /// <param name="smxLineLoad">the SMX data</param>
    void UpdateRevitLineLoad (SMXLineLoad smxLineLoad, LineLoad rvtLineLoad)
    {
      // Only clears the uniform flag. For a uniform SMX load the Revit flag is left as it is, and
      // the start and end values written below are equal.
      if (!smxLineLoad.IsUniform)
      {
        SetIntegerParam (rvtLineLoad,
          BuiltInParameter.LOAD_IS_UNIFORM,
          0);
      }

      XYZ f1, f2, m1, m2;

      SmxLineLoadToValues (smxLineLoad, out f1, out f2, out m1, out m2);

      // Each component goes through SetDoubleParam, so unchanged or read-only values are skipped
      // one by one.
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FX1,
        f1.X);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FX2,
        f2.X);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FY1,
        f1.Y);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FY2,
        f2.Y);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FZ1,
        f1.Z);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_FORCE_FZ2,
        f2.Z);

      SetDoubleParam (rvtLineLoad,
              BuiltInParameter.LOAD_LINEAR_MOMENT_MX1,
              m1.X);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_MOMENT_MX2,
        m2.X);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_MOMENT_MY1,
        m1.Y);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_MOMENT_MY2,
        m2.Y);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_MOMENT_MZ1,
        m1.Z);
      SetDoubleParam (rvtLineLoad,
        BuiltInParameter.LOAD_LINEAR_MOMENT_MZ2,
        m2.Z);

      ElementId loadCaseId = smxLoadCase2rst[smxLineLoad.LoadCaseId].Id;

      rvtLineLoad.OrientTo = GetLoadOrientation (smxLineLoad.Orientation);

      Parameter param = rvtLineLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID);

      if ((param != null) && (param.AsElementId () != loadCaseId) && !param.IsReadOnly)
      {
        param.Set (loadCaseId);
      }
    }

    /// <summary>
    /// set all instance data for this Revit Area Load
    /// from a smx payload
    /// </summary>
    /// <param name="rvtAreaLoad">The revit Element instance</param>
    /// <param name="smxAreaLoad">the SMX data</param>
    void UpdateRevitAreaLoad (SMXAreaLoad smxAreaLoad, AreaLoad rvtAreaLoad)
    {
      // Area forces are multiplied by FEET2METERS, as in CreateNewRevitAreaLoad, and all three
      // points are written even for a uniform load.
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FX1,
        smxAreaLoad.Fx1 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FY1,
        smxAreaLoad.Fy1 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FZ1,
        smxAreaLoad.Fz1 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FX2,
        smxAreaLoad.Fx2 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FY2,
        smxAreaLoad.Fy2 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FZ2,
        smxAreaLoad.Fz2 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FX3,
        smxAreaLoad.Fx3 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FY3,
        smxAreaLoad.Fy3 * FEET2METERS);
      SetDoubleParam (rvtAreaLoad,
        BuiltInParameter.LOAD_AREA_FORCE_FZ3,
        smxAreaLoad.Fz3 * FEET2METERS);

      ElementId loadCaseId = smxLoadCase2rst[smxAreaLoad.LoadCaseId].Id;

      // OrientTo is set directly, as it is for point and line loads.
      rvtAreaLoad.OrientTo = GetLoadOrientation (smxAreaLoad.Orientation);

      Parameter param = rvtAreaLoad.get_Parameter (BuiltInParameter.LOAD_CASE_ID);

      if ((param != null) && (param.AsElementId () != loadCaseId) && !param.IsReadOnly)
      {
        param.Set (loadCaseId);
      }
    }

    /// <summary>
    /// Accepts any of the five load element classes, whatever SMX type is being imported.
    /// </summary>
    protected override bool VerifyExistingElement<Tsmx> (Element rvtElement)
    {
      return (rvtElement is LineLoad || rvtElement is PointLoad || rvtElement is AreaLoad || rvtElement is LoadCase || rvtElement is LoadCombination);
    }

    protected override IElement GetExistingElement<T, TBase> (int revitId, IElement importedElement, out IdMapElem mapElem)
    {
      // Area loads need the curve index to tell apart the SMX loads exported from one Revit
      // element, with -1 used when no curve id is stored; other types use the base lookup.
      if (importedElement is SMXAreaLoad)
      {
        var curveIndex = RevitExternalSmxParams.GetSmxRevitCurveId (importedElement);
        var tmpa = !curveIndex.HasValue ? -1 : curveIndex.Value;
        return GetAreaLoad (revitId, tmpa, out mapElem);
      }
      else
        return base.GetExistingElement<T, TBase> (revitId, importedElement, out mapElem);
    }

    /// <summary>
    /// Walks the SMX loads mapped to this Revit id and returns the one for curveIndex, with its map
    /// entry in elem, or null with a null elem when none matches. For index 0, an entry without a
    /// curve id also matches; for any other index the stored curve id must equal it. Example:
    /// entries with curve ids none, 1 and 2 give the first for index 0 and the third for index 2.
    /// </summary>
    SMXAreaLoad GetAreaLoad (int elementId, int curveIndex, out IdMapElem elem)
    {
      SMXAreaLoad areaLoad = null;
      elem = null;
      if (RevitAccess.SessionData.AreaLoadsIdMap.ByNativeId.ContainsKey (elementId))
      {
        foreach (var currLoad in RevitAccess.SessionData.AreaLoadsIdMap.ByNativeId[elementId])
        {
          areaLoad = RevitExporter.CurrentModelSMX.Data.LoadsById[currLoad.SmxId] as SMXAreaLoad;

          var revId = RevitExternalSmxParams.GetSmxRevitCurveId (areaLoad);
          if (curveIndex == 0)
          {
            if (!revId.HasValue || revId.Value == curveIndex) //either not imported into revit or implied 0 index
            {
              elem = currLoad;
              break;
            }
          }

          if (revId.HasValue && revId.Value == curveIndex)
          {
            elem = currLoad;
            break;
          }

          // Cleared so that a walk with no match returns null rather than the last load it
          // inspected.
          areaLoad = null; //reset areaLoad!
        }
      }

      return areaLoad;
    }

    /// <summary>
    /// Filled by CreateNewRevitLoadCase and UpdateRevitLoadCase, and read when ordering and
    /// creating combinations and when setting the load case of every imported load.
    /// </summary>
    Dictionary<int, LoadCase> smxLoadCase2rst = new Dictionary<int, LoadCase> (); // key: SMX Id of lc ; value: RST load case
    /// <summary>
    /// Filled by the combination create and update methods; lets a combination component point at
    /// another combination.
    /// </summary>
    Dictionary<int, LoadCombination> smxLoadCaseCombination2rst = new Dictionary<int, LoadCombination> (); // key: SMX Id of lc ; value: RST load combination
    /// <summary>
    /// Set just before sorting in ImportLoadCombinationsFromSmx and read only by
    /// CompareLoadCombinations.
    /// </summary>
    private TransferPlan sortPlan;
  }
}
