/*
 * Moves building levels between a Revit document and an SMX model. Export reads each Level
 * element, converts its elevation into the SMX base length unit and adds a Schema.Level tagged
 * with the Revit id. Import can take the UPD and NEW level actions of a transfer plan through the
 * base tool's ImportElement, with the create and update overrides defined here. It can instead
 * rebuild those actions: storeys of the two models are matched by name or elevation, and a matched
 * level moves only if the new elevation keeps the existing elevation order. Creating or updating a
 * level resets RevitAccess's level cache, and NearestLevel rebuilds that cache on its next call.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

using Autodesk.REX.Framework;
using Autodesk.SMX.RvtNewAM.Geometry;
using Autodesk.SMX.Core;
using Schema = Autodesk.SMX.Core.Schema;
using Level = Autodesk.Revit.DB.Level;

namespace Autodesk.SMX.RvtNewAM.ElementUtils {
  public class RevitLevels : RevitBaseTool {

    public RevitLevels(RevitAccess revitAccess) : base(revitAccess) { 
    }

    /// <summary>
    /// Returns the cached level whose elevation is closest to the point's Z, building the cache
    /// first if it is absent. Ties keep the earlier level because the comparison is strict, and an
    /// empty cache returns null. Example: Z=7 with levels cached as 0, 6, 8 gives the level at 6,
    /// since 8 is no closer.
    /// </summary>
    internal Level NearestLevel(XYZ pointStart) {
      if (RevitAccess.CachedLevels == null)
        RevitAccess.CachedLevelsCreate();
      List<Level> levelsTemp = RevitAccess.CachedLevels;
      Level level = null;
      foreach (var l in levelsTemp) {
        if (level == null) {
          level = l;
          continue;
        }
        if (Math.Abs(pointStart.Z-l.Elevation)<Math.Abs(pointStart.Z-level.Elevation)) {
          level = l;
          continue;
        }
      }
      return level;
    }

    #region Export
    public override void ExportToSMX() {
      if (!RevitExporter.Settings.ExportLevels)
        return;

      List<Level> levels = GetAllElementsOfType<Level>();
      MessageStartElementsProcess(typeof(Schema.Level), levels.Count());

      foreach (var level in levels) {
        MessageProcessElement(typeof(Schema.Level), level.Name);
        // Each level's id is registered with the session data before its SMX counterpart is built.
        RevitAccess.SessionData.AddElement(level.Id.Value);

        // The elevation goes from Revit units into the SMX base length unit. UpdateLevel and
        // CreateLevel apply the reverse conversion.
        double elevation = RevitAccess.Engine.GetBaseFromRevit(level.Elevation, EUnitType.UT_Length);

        bool structural, building;
        GetLevelParameters(level, out structural, out building);

        var smxLevel = new Schema.Level() {Elevation=elevation, Name=level.Name, Structural= structural, BuildingStory= building };
        RevitExporter.CurrentModelSMX.Data.Levels.Add(smxLevel);
        // The new SMX level is linked back to its Revit element id.
        RevitExternalSmxParams.SetSmxRevitId(smxLevel, level.Id);
      }

      MessageEndElementsProcess(typeof(Schema.Level));
    }
    #endregion

    #region Update
    protected override void UpdateRevitElement<T>(Schema.Element importedElement, Element revitElement) {
      // The cached levels used by NearestLevel are dropped so that later lookups see the edited
      // elevation.
      RevitAccess.CachedLevelsReset();
      UpdateLevel(revitElement as Level, importedElement as Schema.Level);
    }

    protected override Element CreateNewRevitElement<T>(Schema.Element importedElement, out bool createInSMXIffailed) {
      // Level creation never asks for the SMX element to be kept when creation fails.
      createInSMXIffailed = false;
      RevitAccess.CachedLevelsReset();
      return CreateLevel(importedElement as Schema.Level);
    }
    #endregion

    #region Import
    public void ImportFromSMX(TransferPlan plan) {
      // Only update and new actions on the levels table are handled here, and the action count
      // drives the progress messages.
      var actions = plan.Actions.Where(a => a.AffectedTable == ETable.TABLE_LEVELS
      && (a.Kind == TransferAction.ActionKind.UPD || a.Kind == TransferAction.ActionKind.NEW)).ToList();

      MessageStartElementsProcess(typeof(Schema.Level), actions.Count());
      foreach (var action in actions) {
        ImportElement<Schema.Level, Schema.Level>(plan, action);
      }
      MessageEndElementsProcess(typeof(Schema.Level));
    }

    protected override bool VerifyExistingElement<Tsmx>(Element rvtElement) {
      // Any Revit Level counts as a valid existing match.
      return (rvtElement is Level);
    }
    #endregion

    #region Private functions    
    /// <summary>
    /// Each property is written only when it differs from the imported value, and the two flags are
    /// stored as 1/0 integer parameters. For example, an SMX Structural of true on a level whose
    /// parameter reads 0 writes 1.
    /// </summary>
    private void UpdateLevel(Level level, Schema.Level smxLevel) {
      double elevation = RevitAccess.Engine.GetRevitFromBase(smxLevel.Elevation, EUnitType.UT_Length);
      if (level.Elevation != elevation)
        level.Elevation = elevation;
      if (level.Name != smxLevel.Name)
        level.Name = smxLevel.Name;

      bool structural, building;
      GetLevelParameters(level, out structural, out building);
      if (structural != smxLevel.Structural)
        REXGeometryRvt.SetParameter(level, BuiltInParameter.LEVEL_IS_STRUCTURAL, smxLevel.Structural ? 1 : 0);
      if (building != smxLevel.BuildingStory)
        REXGeometryRvt.SetParameter(level, BuiltInParameter.LEVEL_IS_BUILDING_STORY, smxLevel.BuildingStory ? 1 : 0);
    }

    private Level CreateLevel(Schema.Level smxLevel) {
      double elevation = RevitAccess.Engine.GetRevitFromBase(smxLevel.Elevation, EUnitType.UT_Length);
      // The requested name is checked against every Level element already in the document before
      // it is assigned.
      string levelName = GetValidatedLevelName(smxLevel.Name);

      Level level = Level.Create(RevitAccess.RevitDocument, elevation);
      level.Name = levelName;
      REXGeometryRvt.SetParameter(level, BuiltInParameter.LEVEL_IS_STRUCTURAL, smxLevel.Structural ? 1 : 0);
      REXGeometryRvt.SetParameter(level, BuiltInParameter.LEVEL_IS_BUILDING_STORY, smxLevel.BuildingStory ? 1 : 0);
      try {
        // A Structural Plan view type is preferred. The first Floor Plan type seen before one is
        // found is kept as the fallback.
        IList<Element> viewFamilyTypes = REXGeometryRvt.FilterElements(RevitAccess.RevitDocument, new Type[] { typeof(ViewFamilyType) } );
        ElementId viewFamilyTypeID = null, backupViewFamilyTypeID = null;
        foreach (var element in viewFamilyTypes) {
          var v = element as ViewFamilyType;
          if (v != null && v.ViewFamily == ViewFamily.StructuralPlan) {
            viewFamilyTypeID = v.Id;
            break;
          }
          else
          if (backupViewFamilyTypeID==null && v != null && v.ViewFamily == ViewFamily.FloorPlan) {
            backupViewFamilyTypeID = v.Id;
          }
        }

        if (viewFamilyTypeID == null)
          viewFamilyTypeID = backupViewFamilyTypeID;

        // With no usable view type, the method returns null instead of the level it has already
        // created.
        if (viewFamilyTypeID == null) {
          return null;
        }
        // The plan view takes the level's name. Any exception while creating the view is
        // swallowed, so the level is still returned.
        ViewPlan plan=ViewPlan.Create(RevitAccess.RevitDocument, viewFamilyTypeID, level.Id);
        plan.Name = level.Name;
      }catch {
      }

      return level;
    }

    private string GetValidatedLevelName(string name) {
      IList<Element> levels = REXGeometryRvt.FilterElements(RevitAccess.RevitDocument, new Type[] { typeof(Level) });
      return GetValidateNameUnderscorePlusNumber(levels, name);
    }

    private string GetValidatedViewName(string name) {
      // Validates a proposed name against all View elements in the document.
      IList<Element> views = REXGeometryRvt.FilterElements(RevitAccess.RevitDocument, new Type[] { typeof(View) });
      return GetValidateName(views, name);
    }

    private void GetLevelParameters(Level level, out bool isStructural, out bool isBuildingStory) {
      // A missing parameter leaves its flag false, and any nonzero integer counts as true.
      isStructural = false; isBuildingStory = false;

      Parameter p = level.get_Parameter(BuiltInParameter.LEVEL_IS_BUILDING_STORY);
      if (p != null)
        isBuildingStory = p.AsInteger() != 0;

      p = level.get_Parameter(BuiltInParameter.LEVEL_IS_STRUCTURAL);
      if (p != null)
        isStructural = p.AsInteger() != 0;
    }
    #endregion 

    internal void ImportFromSMXGlobal(TransferPlan plan) {
      Document DocumentMain = RevitAccess.RevitDocument;

      Model incomingModel = plan.IncomingModel;
      Model baseModel = plan.BaseModel;

      // Every levels-table action already in the plan is replaced by the actions derived below.
      plan.Actions.RemoveAll(a => a.AffectedTable == ETable.TABLE_LEVELS);

      double eps = 0.00000001;

      // The list names are crossed: listLevelsIncoming holds the base model's levels and
      // listLevelsExisting the incoming model's. The loops below cross them back, so
      // listStoreysIncoming gets the incoming model's levels (ROBOT context) and
      // listStoreysExisting gets the base model's levels (REVIT context).
      List<Schema.Level> listLevelsIncoming = (from p in baseModel.Data.Levels orderby p.Elevation select p).ToList();
      List<Schema.Level> listLevelsExisting = (from p in incomingModel.Data.Levels orderby p.Elevation select p).ToList();
      List<Storey> listStoreysIncoming = new List<Storey>();
      List<Storey> listStoreysExisting = new List<Storey>();

      foreach (Schema.Level l in listLevelsExisting) {
        Storey incoming = new Storey(Storey.ContextType.ROBOT);
        incoming.Name = l.Name;
        incoming.Level = l.Elevation;
        incoming.ID = l.Id;
        incoming.isBuildingStory = l.BuildingStory;
        incoming.isStructural = l.Structural;
        listStoreysIncoming.Add(incoming);
      }
      foreach (Schema.Level l in listLevelsIncoming) {
        Storey existing = new Storey(Storey.ContextType.REVIT);
        existing.Name = l.Name;
        existing.Level = l.Elevation;
        existing.ID = l.Id;
        existing.isBuildingStory = l.BuildingStory;
        existing.isStructural = l.Structural;
        listStoreysExisting.Add(existing);
      }
      // Both lists sort by ascending elevation through Storey.CompareTo.
      listStoreysIncoming.Sort();
      listStoreysExisting.Sort();

      // A name match takes precedence over an elevation match, and elevations count as equal
      // within eps. So a storey recognized by name in one list can face a partner recognized by
      // level in the other.
      foreach (Storey story in listStoreysIncoming) {
        if (listStoreysExisting.Any(s => s.Name == story.Name))
          story.Recognized = Storey.Recognition.FOUND_BY_NAME;
        else
        if (listStoreysExisting.Any(s => Math.Abs(s.Level - story.Level) < eps))
          story.Recognized = Storey.Recognition.FOUND_BY_LEVEL;
        else
          story.Recognized = Storey.Recognition.NOT_FOUND;
      }

      foreach (Storey story in listStoreysExisting) {
        if (listStoreysIncoming.Any(s => s.Name == story.Name))
          story.Recognized = Storey.Recognition.FOUND_BY_NAME;
        else
        if (listStoreysIncoming.Any(s => Math.Abs(s.Level - story.Level) < eps))
          story.Recognized = Storey.Recognition.FOUND_BY_LEVEL;
        else
          story.Recognized = Storey.Recognition.NOT_FOUND;
      }

      List<Storey> listStoreysToUpdate; List<Storey> listStoreysToCreate; List<Storey> listStoreysToDelete;
      IterativelyMoveLevelsAvoidingConflicts(listStoreysIncoming, listStoreysExisting, Storey.ContextType.REVIT, out listStoreysToUpdate, out listStoreysToCreate, out listStoreysToDelete);

      // Each update action pairs the existing storey's id with the id of the incoming storey of
      // the same name, but only when that id is positive. Otherwise the second list is null.
      foreach (Storey s in listStoreysToUpdate) {
        Storey r = listStoreysIncoming.Find(p => p.Name == s.Name);
        List<long> lid = null;
        if (r != null && r.ID > 0) {
          lid = new List<long>();
          lid.Add(r.ID);
        }
        plan.Actions.Add(new TransferAction(TransferAction.ActionKind.UPD, ETable.TABLE_LEVELS, TransferAction.GroupByContext.GROUPBYCONTEXT_OFF, new List<long> { s.ID }, lid, s.Name));
      }
      // Storeys queued for creation carry id -1 when they were built as placeholders during
      // matching.
      foreach (Storey s in listStoreysToCreate) {
        Storey r = listStoreysIncoming.Find(p => p.Name == s.Name);
        List<long> lid = null;
        if (r != null && r.ID > 0) {
          lid = new List<long>();
          lid.Add(r.ID);
        }
        plan.Actions.Add(new TransferAction(TransferAction.ActionKind.NEW, ETable.TABLE_LEVELS, TransferAction.GroupByContext.GROUPBYCONTEXT_OFF, new List<long> { s.ID }, lid, s.Name));
      }
    }

    /// <summary>
    /// Walks the incoming storeys from highest to lowest elevation and accepts at most one move per
    /// pass. After each move it restarts the scan, so neighbour bounds always come from the
    /// re-sorted existing list. Passes end when a pass changes nothing or when the budget of
    /// incoming count squared is used up.
    /// </summary>
    private void IterativelyMoveLevelsAvoidingConflicts(List<Storey> incomingList, List<Storey> existingList, Storey.ContextType context, out List<Storey> listToUpdate, out List<Storey> listToCreate, out List<Storey> listToDelete) {
      listToUpdate = new List<Storey>(); listToCreate = new List<Storey>(); listToDelete = new List<Storey>();

      double eps = 0.00000001;
      int repeats = incomingList.Count * incomingList.Count;
      int changes = 0;

      List<Storey> incomingl = incomingList.OrderByDescending(p => p.Level).ToList();
      List<Storey> existingl = existingList.OrderByDescending(p => p.Level).ToList();

      do {
        changes = 0;

        for (int iter = 0; iter < incomingl.Count; iter++) {
          if (incomingl[iter].Updated || incomingl[iter].Recognized == Storey.Recognition.FOUND_INVALID)
            continue;

          double currentLevel = incomingl[iter].Level;
          // The defaults leave both bounds open. Because the list is sorted descending, left is
          // the next higher existing level and right is the next lower one.
          double right = Double.MinValue; double left = Double.MaxValue;
          Storey incomingStorey = null, existingStorey = null;

          if (incomingl[iter].Recognized == Storey.Recognition.FOUND_BY_LEVEL) {
            for (int iterExisting = 0; iterExisting < existingl.Count; iterExisting++) {
              if (Math.Abs(existingl[iterExisting].Level - incomingl[iter].Level) < eps) {
                if (iterExisting > 0)
                  left = existingl[iterExisting - 1].Level;
                if (iterExisting < existingl.Count - 1)
                  right = existingl[iterExisting + 1].Level;
                incomingStorey = incomingl[iter];
                existingStorey = existingl[iterExisting];
                if (incomingStorey.Recognized == existingStorey.Recognized)
                  break;
                // The existing partner takes the incoming storey's level recognition, so the
                // switch below treats the pair as matched by level.
                existingStorey.Recognized = incomingStorey.Recognized;
                break;
              }
            }
          }
          else
          if (incomingl[iter].Recognized == Storey.Recognition.FOUND_BY_NAME) {
            for (int iterExisting = 0; iterExisting < existingl.Count; iterExisting++) {
              if (existingl[iterExisting].Name == incomingl[iter].Name) {
                if (iterExisting > 0)
                  left = existingl[iterExisting - 1].Level;
                if (iterExisting < existingl.Count - 1)
                  right = existingl[iterExisting + 1].Level;
                incomingStorey = incomingl[iter];
                existingStorey = existingl[iterExisting];
                break;
              }
            }
          }
          else {
            // An unmatched incoming storey gets a placeholder partner with id -1 and the default
            // NOT_FOUND recognition. Its bounds stay open, so it is accepted.
            incomingStorey = incomingl[iter];
            existingStorey = new Storey(context);
            existingStorey.ID = -1;
          }

          // A move is accepted when the incoming elevation lies strictly between the partner's
          // neighbours or on one of them, which keeps the existing order. Example: existing 10, 6,
          // 3 and an incoming storey matched by name to 6 at elevation 8 give left 10 and right 3,
          // so it is accepted. At elevation 12 it lies above 10 and is rejected.
          if ((currentLevel > right && currentLevel < left) || Math.Abs(currentLevel - right) < eps || Math.Abs(currentLevel - left) < eps) {
            // A matched storey whose partner was not found in the scan keeps open bounds and is
            // queued as a new storey. The chained assignment also marks the incoming storey
            // Updated.
            if (incomingStorey == null) {
              Storey newS = new Storey(context) { Name = incomingl[iter].Name, Level = incomingl[iter].Level, ID = -1, Recognized = Storey.Recognition.NOT_FOUND, Updated = incomingl[iter].Updated = true };
              listToCreate.Add(newS);
              continue;
            }
            // The storey is skipped when an update or a creation already uses its elevation, or
            // when its partner has already moved. It then stays pending for a later pass.
            if (listToUpdate.Any(q => q.Level == incomingStorey.Level) || listToCreate.Any(q => q.Level == incomingStorey.Level) || existingStorey.Updated)
              continue;
            if (!incomingStorey.Updated) {
              existingStorey.Updated = incomingStorey.Updated = true;
              // Equal names, or an incoming name of "---", at the same elevation mark the pair as
              // fully matched. Otherwise the partner takes the incoming name and elevation.
              if ((existingStorey.Name == incomingStorey.Name || incomingStorey.Name == "---") && Math.Abs(existingStorey.Level - incomingStorey.Level) < eps) {
                existingStorey.Recognized = Storey.Recognition.FOUND_BY_LEVEL_AND_NAME;
              }
              else {
                existingStorey.Name = incomingStorey.Name;
                existingStorey.Level = incomingStorey.Level;
              }
            }

            // NOT_FOUND partners are queued for creation and single-criterion matches for update.
            // Full matches are updated only when the building-story flag differs.
            switch (existingStorey.Recognized) {
              case Storey.Recognition.NOT_FOUND: existingStorey.Updated = true; listToCreate.Add(existingStorey); break;
              case Storey.Recognition.FOUND_BY_NAME: case Storey.Recognition.FOUND_BY_LEVEL: listToUpdate.Add(existingStorey); break;
              case Storey.Recognition.FOUND_BY_LEVEL_AND_NAME: if (existingStorey.isBuildingStory != incomingStorey.isBuildingStory) listToUpdate.Add(existingStorey); break;
            }

            // The list is re-sorted because the partner's elevation may have changed, and then the
            // pass ends.
            existingl = existingl.OrderByDescending(p => p.Level).ToList();
            changes = 1;
            repeats--;
            break;
          }
          // On rejection, the incoming storey is marked FOUND_INVALID so that later passes skip
          // it. Its partner is queued for creation at the partner's own elevation, unless a
          // creation already exists at that elevation.
          if (incomingStorey != null)
            incomingStorey.Recognized = Storey.Recognition.FOUND_INVALID;
          if (!listToCreate.Any(q => q.Level == existingStorey.Level)) {
            listToCreate.Add(existingStorey); existingStorey.Recognized = Storey.Recognition.FOUND_INVALID;
          }
          changes = 1;
          repeats--;
        }
      } while (changes > 0 && repeats > 0);

      // Existing storeys still NOT_FOUND are collected for deletion. All three lists are returned
      // in ascending elevation.
      foreach (Storey s in existingl) {
        if (s.Recognized == Storey.Recognition.NOT_FOUND)
          listToDelete.Add(s);
      }

      listToUpdate.Sort();
      listToCreate.Sort();
      listToDelete.Sort();
    }
  }

  /// <summary>
  /// Working record for one level of either model, used for matching and ordered by elevation
  /// alone.
  /// </summary>
  internal class Storey : IComparable {
    public long ID { get; set; }
    public double Level { get; set; }
    public string Name { get; set; }
    public bool Updated { get; set; }
    public bool isStructural;
    public bool isBuildingStory;
    public ContextType Context { get; private set; }
    public Recognition Recognized { get; set; }

    public enum ContextType { ROBOT, REVIT }
    /// <summary>
    /// FOUND_INVALID marks storeys that the iterative move excludes from further passes.
    /// </summary>
    public enum Recognition { NOT_FOUND = 0, FOUND_BY_NAME = 1, FOUND_BY_LEVEL = 2, FOUND_BY_LEVEL_AND_NAME = 3, FOUND_INVALID = 4 }
    public Storey(ContextType Context) {
      this.Context = Context;
      Updated = false;
    }

    /// <summary>
    /// Only Level is compared, so storeys at the same elevation compare equal whatever their names
    /// are. The cast throws for an object that is not a Storey.
    /// </summary>
    public int CompareTo(object obj) {
      if (this.Level > ((Storey)obj).Level)
        return 1;
      if (this.Level < ((Storey)obj).Level)
        return -1;
      return 0;
    }
  }
}
