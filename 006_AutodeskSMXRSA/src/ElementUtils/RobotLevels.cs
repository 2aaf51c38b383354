/*
 * Moves storey levels between a Robot structure and an SMX model. Export turns the Robot base
 * level and each Robot storey into an SMX level. Full import deletes all Robot storeys and
 * rebuilds them from the SMX building-story levels. Action import applies Insert, Update and
 * Delete transfer actions to Robot storeys one at a time. Global import pairs base and incoming
 * SMX levels by name or elevation in IterativelyMoveLevelsAvoidingConflicts, turns the result into
 * Insert actions and runs them through ImportLevelsFromSmxActions. GenerateRobotId gives index 0
 * one fixed base-level id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RobotOM;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.RSA.ElementUtils
{
    /// <summary>
    /// Reaches Robot and SMX through the Import and Export members of RobotBaseUtil, and reports
    /// progress with its Message methods.
    /// </summary>
    class RobotLevels:RobotBaseUtil
    {
        public RobotLevels(SMXStrategy strategy) : base(strategy) { }

        /// <summary>
        /// Méthode principale d'import des levels Robot
        /// </summary>
        internal void ImportLevelsFromSmx()
        {
            // Starts from no storeys, so the SMX levels replace the whole Robot storey set instead
            // of adding to it.
            Import.Structure.Storeys.DeleteAll();

            List<Level> levels =  Import.SmxInput.Data.Levels.ToList();
            // Sorts by ascending elevation so that the first building story found below is the
            // lowest one, and storeys are created bottom up.
            levels.Sort((l1, l2) => { return l1.Elevation.CompareTo(l2.Elevation); });

            MessageStartElementsProcess(typeof(Level), levels.Count);
            int startLevel = 0;
            for (int i = 0; i < levels.Count; i++)
            {
                // The lowest building story is not created as a storey; it only sets the base
                // level. startLevel is set one past it so the second loop does not create it
                // again. If no level is a building story, neither loop does anything and the
                // structure is left with no storeys.
                if (levels[i].BuildingStory)
                {
                    MessageProcessElement(typeof(Level), levels[i].Name);
                    Import.Structure.Storeys.BaseLevel = levels[i].Elevation;
                    ExternalSmxParams.SetSmxRobotId(levels[i], GenerateRobotId(levels[i].Name, 0));
                    startLevel = i + 1;
                    break;
                }
            }

            for (int i = startLevel; i < levels.Count; i++)
            {
                if (levels[i].BuildingStory)
                {
                    MessageProcessElement(typeof(Level), levels[i].Name);
                    Import.Structure.Storeys.Create2(levels[i].Name, levels[i].Elevation);
                    // Here i is at least startLevel, which is at least 1, so the id is always
                    // built from the name and never the fixed base id.
                    ExternalSmxParams.SetSmxRobotId(levels[i], GenerateRobotId(levels[i].Name,i));
                }
            }
            Import.Structure.Storeys.FilterStorey = null;
            MessageEndElementsProcess(typeof(Level));
        }

        /// <summary>
        /// Méthode principale d'export des levels Robot
        /// </summary>
        internal void ExportLevelsToSmx()
        {
            SessionData sData = Export.SessionData;
            Model smxModel = Export.SmxOutput;

            // Clears earlier SMX levels so that a second export does not add duplicates.
            if (smxModel.Data.Levels.Count > 0)
            {
                smxModel.Data.Levels.Clear();
            }

            int storeyCount = Export.Structure.Storeys.Count;
            MessageStartElementsProcess(typeof(Level),storeyCount);
            int i;
            if (storeyCount > 0)
            {
                // Runs storeyCount + 1 times. Index 0 is the base level, which has no RobotStorey,
                // and indices 1 to storeyCount are read with Get.
                for (i = 0; i <= storeyCount; i++)
                {
                    RobotStorey storey = i == 0 ? null : Export.Structure.Storeys.Get(i);
                    Level level = new();
                    // storey is null for index 0, so the name is null until the base-level branch
                    // sets it.
                    level.Name = storey?.Name;
                    MessageProcessElement(typeof(Level), level.Name);
                    if (i == 0)
                    {
                        level.Elevation = Export.Structure.Storeys.BaseLevel;
                        level.Name = "---";
                    }
                    else
                    {
                        // The SMX elevation is the top of the storey. For example, Level 3.0 and
                        // Height 3.5 give 6.5.
                        level.Elevation = storey.Level + storey.Height;
                    }
                    level.BuildingStory = true;
                    // For index 0 storey?.Name is null, and GenerateRobotId ignores the name when
                    // the index is 0.
                    ExternalSmxParams.SetSmxRobotId(level, GenerateRobotId(storey?.Name, i));
                    smxModel.Data.Levels.Add(level);
                }
            }
            MessageEndElementsProcess(typeof(Level));
        }

        /// <summary>
        /// Méthode de génération d'un id cohérent pour chaque level
        /// </summary>
        private string GenerateRobotId(string robotLevelName, int index)
        {
            // Only index 0 matters here: any other index gives the name-based id, whatever its
            // value. Storeys whose names trim to the same text therefore get the same id.
            if (index == 0)
            {
                return "l:BaseLevelUniqueId0365902630";
            }
            else
            {
                return "l:" + RobotBaseUtil.TrimNameToId(robotLevelName);
            }
        }

        /// <summary>
        /// Méthode d'import des actions dans le modèle Robot
        /// </summary>
        internal void ImportLevelsFromSmxActions(TransferPlan plan)
        {
            // Keeps only the actions on the Level table. Other tables are handled elsewhere.
            List<TransferAction> actions = plan.Actions.Where(a => { return a.AffectedTable==ETable.Level; }).ToList();
            MessageStartElementsProcess(typeof(Level), actions.Count);
            foreach (TransferAction action in actions)
            {
                switch (action.Kind)
                {
                    // Each kind has its own try block, so a failed action goes to
                    // HandleImportException and the remaining actions still run. Action kinds
                    // other than these three are skipped.
                    case TransferAction.ActionKind.Insert:
                        try
                        {
                            InsertLevelFromSmxAction(plan,action);
                        }
                        catch (Exception e)
                        {
                            Import.HandleImportException(plan, action, e);
                        }
                        break;
                    case TransferAction.ActionKind.Update:
                        try
                        {
                            UpdateLevelFromSmxAction(plan, action);
                        }
                        catch (Exception e)
                        {
                            Import.HandleImportException(plan, action, e);
                        }
                        break;
                    case TransferAction.ActionKind.Delete:
                        try
                        {
                            DeleteLevelFromSmxAction(plan, action);
                        }
                        catch (Exception e)
                        {
                            Import.HandleImportException(plan, action, e);
                        }
                        break;
                }
            }
            MessageEndElementsProcess(typeof(Level));
        }

        /// <summary>
        /// Méthode d'import d'une action d'effacement d'un level
        /// </summary>
        private void DeleteLevelFromSmxAction(TransferPlan plan, TransferAction action)
        {
            MessageProcessElement(typeof(Level), ((Level)(plan.getBaseEntity(action))).Name);
            string idInRobot = plan.getBaseEntityNativeId(action);
            // The storey is found by the base entity's name, not by its native id. It is deleted
            // only when Find returns a positive index, so nothing is removed when no storey has
            // that name.
            int storeyIndex = Import.Structure.Storeys.Find(((Level)(plan.getBaseEntity(action))).Name);
            if (storeyIndex > 0)
            {
                Import.Structure.Storeys.Delete(storeyIndex);
            }
        }

        /// <summary>
        /// Méthode d'import d'une action de mise à jour d'un level
        /// </summary>
        private void UpdateLevelFromSmxAction(TransferPlan plan, TransferAction action)
        {
            MessageProcessElement(typeof(Level), ((Level)(plan.getBaseEntity(action))).Name);
            string idInRobot = plan.getBaseEntityNativeId(action);
            Level incomingLevel = (Level)(plan.getIncomingEntity(action));
            Level baseLevel = (Level)(plan.getBaseEntity(action));
            // The storey is looked up by the base name. Its new height is the incoming elevation
            // minus the elevation below it.
            int storeyIndex = Import.Structure.Storeys.Find(baseLevel.Name);
            if (storeyIndex > 0)
            {
                double height = 0;
                RobotStorey storey = Import.Structure.Storeys.Get(storeyIndex);
                // The first storey is measured from the base level. Later storeys are measured
                // from the TopLevel of the storey before them. For example, with BaseLevel 0,
                // storey 1 going to 3.2 gets height 3.2. If storey 1 tops at 3.2 and storey 2 goes
                // to 6.0, storey 2 gets height 2.8.
                if (storeyIndex == 1)
                {
                    height = incomingLevel.Elevation - Import.Structure.Storeys.BaseLevel;
                }
                else
                {
                    height = incomingLevel.Elevation - Import.Structure.Storeys.Get(storeyIndex - 1).TopLevel;
                }
                storey.Height = height;
            }
            else
            {
                // When no storey has the base name, the level is treated as the base level and
                // only the base elevation moves.
                Import.Structure.Storeys.BaseLevel = incomingLevel.Elevation;
            }
        }

        /// <summary>
        /// Méthode d'import d'une action de création d'un level depuis SMX
        /// </summary>
        private void InsertLevelFromSmxAction(TransferPlan plan,TransferAction action)
        {
            // A TransferStoreyAction with fromIncoming false builds the storey from the base
            // entity. Every other insert uses the incoming entity and stamps it with a new Robot
            // id.
            if (action is TransferStoreyAction && ((TransferStoreyAction)action).fromIncoming==false)
            {
                MessageProcessElement(typeof(Level), ((Level)(plan.getBaseEntity(action))).Name);
                Level baseLevel = (Level)(plan.getBaseEntity(action));
                Import.Structure.Storeys.Create2(baseLevel.Name, baseLevel.Elevation);
            }
            else
            {
                MessageProcessElement(typeof(Level), ((Level)(plan.getIncomingEntity(action))).Name);
                Level incomingLevel = (Level)(plan.getIncomingEntity(action));
                Import.Structure.Storeys.Create2(incomingLevel.Name, incomingLevel.Elevation);
                // After Create2 the storey count is at least 1, so the id is always the name-based
                // one.
                ExternalSmxParams.SetSmxRobotId(incomingLevel, GenerateRobotId(incomingLevel.Name, Import.Structure.Storeys.Count));
            }
        }

        /// <summary>
        /// Mise à jour les niveaux en mode global
        /// </summary>
        internal void ImportLevelsFromSmxGlobal(TransferPlan plan)
        {
            IRobotStructure robotStr = Import.Structure;
            Model incomingSMX = plan.IncomingModel;
            Model baseSMX = plan.BaseModel;
            // Drops any Level actions already in the plan so that the Insert actions built below
            // are the only Level actions run.
            plan.Actions.RemoveAll(a => { return a.AffectedTable == ETable.Level; });

            if (robotStr.Storeys.Count > 0)
            {
                double firstLevel = robotStr.Storeys.BaseLevel;
                // Two elevations closer than this tolerance count as the same level.
                double EPS = 0.00000001;
                List<Level> BLevels = baseSMX.Data.Levels.OrderBy(p => p.Elevation).ToList();
                List<Level> ILevels = incomingSMX.Data.Levels.OrderBy(p => p.Elevation).ToList();
                List<Storey> BsortedStoreys = new();
                List<Storey> IsortedStoreys = new();
                foreach (Level l in BLevels)
                {
                    // Base levels are wrapped as ROBOT storeys and incoming levels as REVIT
                    // storeys. Both lists are then sorted ascending by Storey.CompareTo.
                    Storey p = new(Storey.ContextType.ROBOT);
                    p.Name = l.Name;
                    p.Level = l.Elevation;
                    p.ID = l.Id;
                    p.isStructural = l.Structural;
                    p.isBuildingStory = l.BuildingStory;
                    BsortedStoreys.Add(p);
                }
                foreach (Level l in ILevels)
                {
                    Storey p = new Storey(Storey.ContextType.REVIT);
                    p.Name = l.Name;
                    p.Level = l.Elevation;
                    p.ID = l.Id;
                    p.isStructural = l.Structural;
                    p.isBuildingStory = l.BuildingStory;
                    IsortedStoreys.Add(p);
                }
                BsortedStoreys.Sort();
                IsortedStoreys.Sort();
                List<Storey> newListOfStorey;
                List<Storey> remainingStoreys;
                IsortedStoreys.ForEach(s =>
                {
                    // A name match wins over an elevation match. Elevation is checked only when no
                    // storey on the other side has the same name.
                    if (BsortedStoreys.Any<Storey>(p => { return p.Name == s.Name; }))
                    {
                        s.Recognized = Storey.Recognition.FOUND_BY_NAME;
                    }
                    else if (BsortedStoreys.Any<Storey>(p => { return Math.Abs(p.Level - s.Level) < EPS; }))
                    {
                        s.Recognized = Storey.Recognition.FOUND_BY_LEVEL;
                    }
                    else
                    {
                        s.Recognized = Storey.Recognition.NOT_FOUND;
                    }
                });
                // The same marking is done from the base side, so both sides carry a recognition
                // before they are paired.
                BsortedStoreys.ForEach(s =>
                {
                    if (IsortedStoreys.Any<Storey>(p => { return p.Name == s.Name; }))
                    {
                        s.Recognized = Storey.Recognition.FOUND_BY_NAME;
                    }
                    else if (IsortedStoreys.Any<Storey>(p => { return Math.Abs(p.Level - s.Level) < EPS; }))
                    {
                        s.Recognized = Storey.Recognition.FOUND_BY_LEVEL;
                    }
                    else
                    {
                        s.Recognized = Storey.Recognition.NOT_FOUND;
                    }
                });

                // The Robot storeys are rebuilt only when pairing reports that some base storey
                // got a new name or elevation. Otherwise no actions are queued and Robot is left
                // unchanged.
                if (IterativelyMoveLevelsAvoidingConflicts(IsortedStoreys, BsortedStoreys, Storey.ContextType.ROBOT,baseSMX, out newListOfStorey, out remainingStoreys))
                {
                    Import.Structure.Storeys.DeleteAll();
                    bool firstj = true;
                    foreach (Storey p in remainingStoreys)
                    {
                        // Unmatched and invalid base storeys are merged back in, so they keep
                        // their own storeys next to the paired ones.
                        newListOfStorey.Add(p);
                    }
                    // After sorting ascending, the lowest storey sets the base level and each
                    // other storey becomes an Insert action.
                    newListOfStorey.Sort();
                    foreach (Storey newStorey in newListOfStorey)
                    {
                        if (firstj)
                        {
                            Import.Structure.Storeys.BaseLevel = newStorey.Level;
                            firstj = false;
                        }
                        else
                        {
                            Storey oldStorey = IsortedStoreys.Find(p => { return p.Name == newStorey.Name; });
                            List<long> idInBase = null;
                            if (oldStorey != null && oldStorey.ID > 0) {
                                idInBase = new();
                                idInBase.Add(oldStorey.ID); }
   
                            // found is true only when an incoming storey has the same name and
                            // this storey is not marked invalid. InsertLevelFromSmxAction reads it
                            // to choose between the incoming entity and the base entity.
                            bool found = newStorey.Recognized != Storey.Recognition.FOUND_INVALID ? (oldStorey == null ? false : true) : false;
                            // The new storey's id goes in the base-id slot, and the matching
                            // incoming id, if any, goes in the incoming-id slot.
                            plan.Actions.Add(new TransferStoreyAction(TransferAction.ActionKind.Insert, ETable.Level, TransferAction.GroupByContext.Table, new List<long>() {newStorey.ID}, idInBase, newStorey.Name, found));
                        }
                    }
                    ImportLevelsFromSmxActions(plan);
                }
            } else // Import directly when Structure is empty
            {
                bool first = true;
                // With an empty structure there is nothing to pair. Incoming building stories are
                // used in order of elevation: the lowest sets the base level and each of the
                // others becomes an Insert built from the incoming level.
                foreach (Level l in incomingSMX.Data.Levels.Where(l => l.BuildingStory).OrderBy(l => l.Elevation))
                {
                    string name = l.Name;
                    long lB = l.Id; long lI = lB;
                    if (first)
                    {
                        Import.Structure.Storeys.BaseLevel = l.Elevation;
                        first = false;
                    }
                    else
                    {
                        plan.Actions.Add(new TransferStoreyAction(TransferAction.ActionKind.Insert, ETable.Level, TransferAction.GroupByContext.Table, new List<long>() { lI }, new List<long>() {lB}, name, true));
                    }
                }
                ImportLevelsFromSmxActions(plan);
            }
        }

        /// <summary>
        /// Pairs each incoming storey with a base storey, by name or by elevation, and accepts the
        /// pair only if the incoming elevation still fits between the neighbours of the base
        /// storey, so the storey order is kept. Accepted base storeys take the incoming name and
        /// elevation. Incoming storeys with no match get a new Level added to baseSMX. Returns true
        /// only if some base storey was renamed or moved.
        /// </summary>
        private bool IterativelyMoveLevelsAvoidingConflicts(List<Storey> incomingList, List<Storey> existingList,Storey.ContextType context, Model baseSMX, out List<Storey> newListOfStoreys, out List<Storey> remainingStoreys)
        {
            newListOfStoreys = new();
            remainingStoreys = new();
            bool modified = false;
            double EPS = 0.00000001;
            int changedFlag;
            // Caps the number of accepted or rejected pairings: with 3 incoming storeys, the loop
            // stops after at most 9 of them.
            int maxCountIterations = incomingList.Count * incomingList.Count;

            // Both lists are in descending order, so index j - 1 is the storey above and j + 1 the
            // storey below.
            List<Storey> orderedIncominglist = incomingList.OrderByDescending(p => p.Level).ToList();
            List<Storey> orderedExistinglist = existingList.OrderByDescending(p => p.Level).ToList();
            do
            {
                changedFlag = 0;
                for (int i = 0; i < orderedIncominglist.Count; i++)
                {
                    // Storeys already paired or marked invalid are skipped in later passes.
                    if (orderedIncominglist[i].Updated == false && orderedIncominglist[i].Recognized != Storey.Recognition.FOUND_INVALID)
                    {
                        // The defaults MinValue and MaxValue mean there is no bound. A storey at
                        // either end of the list, or one with no match, always passes the range
                        // test.
                        double value = orderedIncominglist[i].Level; double upperLimit = double.MinValue; double lowerLimit = double.MaxValue;
                        Storey ILS = null;
                        Storey ELS = null;
                        int j;
                        if (orderedIncominglist[i].Recognized == Storey.Recognition.FOUND_BY_LEVEL)
                        {
                            for (j = 0; j < orderedExistinglist.Count; j++)
                            {
                                if (Math.Abs(orderedExistinglist[j].Level - orderedIncominglist[i].Level) < EPS) //found somewhere
                                {
                                    // lowerLimit takes the elevation of the storey above and
                                    // upperLimit the elevation of the storey below. For example,
                                    // with existing storeys 9, 6 and 3 and a match at 6,
                                    // lowerLimit is 9 and upperLimit is 3.
                                    if (j > 0) { lowerLimit = orderedExistinglist[j - 1].Level; };
                                    if (j < orderedExistinglist.Count - 1) { upperLimit = orderedExistinglist[j + 1].Level; };
                                    ILS = orderedIncominglist[i]; ELS = orderedExistinglist[j];
                                    if (ILS.Recognized == ELS.Recognized) { break; }
                                    else
                                    {
                                        // The base storey takes the incoming recognition so both
                                        // sides of the pair agree.
                                        ELS.Recognized = ILS.Recognized;
                                        break;
                                    }
                                }
                            }
                            
                        }
                        else if (orderedIncominglist[i].Recognized == Storey.Recognition.FOUND_BY_NAME)
                        {
                            for (j = 0; j < orderedExistinglist.Count; j++)
                            {
                                if (orderedExistinglist[j].Name == orderedIncominglist[i].Name)
                                {
                                    if (j > 0) { lowerLimit = orderedExistinglist[j - 1].Level; };
                                    if (j < orderedExistinglist.Count - 1) { upperLimit = orderedExistinglist[j + 1].Level; };
                                    ILS = orderedIncominglist[i]; ELS = orderedExistinglist[j];
                                    break;
                                }
                            }
                        }
                        else // place it on the existing list so no new conflicts arise
                        {
                            // An unmatched incoming storey gets a new base storey and a new Level
                            // in baseSMX, with an id made from its name. Its limits keep their
                            // defaults, so it is accepted below.
                            ILS = orderedIncominglist[i];
                            ELS = new Storey(context);
                            Level level = new();
                            level.Name = ILS.Name;
                            level.Elevation = ILS.Level;
                            ELS.Recognized = Storey.Recognition.NOT_FOUND;
                            ELS.isBuildingStory = ILS.isBuildingStory;
                            ExternalSmxParams.SetSmxRobotId(level, GenerateRobotId(ILS.Name, i));
                            baseSMX.Data.Levels.Add(level);
                            ELS.ID = level.Id;
                        }

                        // Accepts when the incoming elevation is strictly between the neighbours
                        // or equal, within EPS, to either one. In the 9, 6, 3 example, moving to 7
                        // is accepted and moving to 10 is rejected.
                        if ((value > upperLimit && value < lowerLimit) ||
                            Math.Abs(value - lowerLimit) < EPS || Math.Abs(value - upperLimit) < EPS)
                        {
                            // ILS is still null only when a recognised storey found no match in
                            // the current list. A copy is then made as a new base storey and a new
                            // level.
                            if (ILS == null) //not found admissible configuration, create a new one
                            {
                                Storey copy = new Storey(context);
                                Level l = new Level();
                                copy.Name = l.Name = orderedIncominglist[i].Name;
                                copy.Level = l.Elevation = orderedIncominglist[i].Level;
                                copy.Recognized = Storey.Recognition.NOT_FOUND;
                                ExternalSmxParams.SetSmxRobotId(l, GenerateRobotId(copy.Name, i));
                                baseSMX.Data.Levels.Add(l);
                                copy.ID = l.Id;
                                copy.isBuildingStory = orderedIncominglist[i].isBuildingStory;
                                orderedIncominglist[i].Updated = true;
                                if (copy.isBuildingStory)
                                {
                                    newListOfStoreys.Add(copy);
                                }
                                continue;
                            }
                            else
                            {
                                // Skips an elevation that is already in the result, so two storeys
                                // never share a level.
                                if (newListOfStoreys.Any<Storey>(q => { return q.Level == ILS.Level; }))
                                {
                                    continue;
                                }
                                if (ELS.Updated)
                                {
                                    continue;
                                }
                                else if (ILS.Updated == false)
                                {
                                    ELS.Updated = true;
                                    ILS.Updated = true;
                                    // If the name and elevation already agree, the pair is only
                                    // relabelled. Otherwise the base storey takes the incoming
                                    // values, modified is set, and the list is sorted again
                                    // because its order may have changed.
                                    if (ELS.Name == ILS.Name && Math.Abs(ELS.Level - ILS.Level) < EPS)
                                    {
                                        ELS.Recognized = Storey.Recognition.FOUND_BY_NAME_AND_LEVEL;
                                    }
                                    else
                                    {
                                        ELS.Name = ILS.Name;
                                        ELS.Level = ILS.Level;
                                        modified = true;
                                        orderedExistinglist = orderedExistinglist.OrderByDescending(p => p.Level).ToList();
                                    }

                                    if (ELS.isBuildingStory)
                                    {
                                        newListOfStoreys.Add(ELS);
                                    }
                                }
                                // break ends this pass after one accepted pair. The do loop then
                                // starts again from the top with the updated list.
                                changedFlag = 1; maxCountIterations--; break;
                            }
                        }
                        else
                        {
                            if (ILS != null)
                            {
                                // A rejected incoming storey is marked invalid and is never tried
                                // again. The base storey is marked invalid as well, unless its
                                // elevation is already used in the result.
                                ILS.Recognized = Storey.Recognition.FOUND_INVALID;
                            }
                            if (!newListOfStoreys.Any<Storey>(q => { return q.Level == ELS.Level; }))
                            {
                                ELS.Recognized = Storey.Recognition.FOUND_INVALID;
                            }
                            changedFlag = 1; maxCountIterations--;
                        }
                    }
                }
            } while (changedFlag > 0 && maxCountIterations > 0);

            // Base storeys left unmatched or invalid are returned separately so the caller can
            // keep them.
            foreach (Storey a in orderedExistinglist)
            {
                if (a.Recognized == Storey.Recognition.NOT_FOUND || a.Recognized == Storey.Recognition.FOUND_INVALID)
                {
                    remainingStoreys.Add(a);
                }
            }
            newListOfStoreys.Sort();
            remainingStoreys.Sort();
            return modified;
        }
    }

    /// <summary>
    /// Holds the fields used when pairing a level. Storeys are ordered by Level alone, so two
    /// storeys at the same elevation compare as equal.
    /// </summary>
    class Storey : IComparable
    {
        public enum ContextType { ROBOT, REVIT };
        /// <summary>
        /// FOUND_INVALID marks storeys that failed the range test. They are skipped in later passes
        /// and their recognition is never changed back.
        /// </summary>
        public enum Recognition { NOT_FOUND, FOUND_BY_NAME, FOUND_BY_LEVEL, FOUND_BY_NAME_AND_LEVEL, FOUND_INVALID }; 
        public bool isStructural;
        public bool isBuildingStory;
        public long ID { get; set; }
        public double Level { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Set once a storey has been paired or copied. Starts false from the constructor.
        /// </summary>
        public bool Updated { get; set; }
        public ContextType Context { get; private set; }
        public Recognition Recognized { get; set; }

        public Storey(ContextType Context)
        {
            this.Context = Context;
            this.Updated = false;
        }

        /// <summary>
        /// Casts its argument to Storey, so comparing with any other type throws
        /// InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            if (this.Level > ((Storey)obj).Level) { return 1; }
            else if (this.Level < ((Storey)obj).Level) { return -1; }
            return 0;
        }
    }

    /// <summary>
    /// A TransferAction that also records whether an Insert should be built from the incoming
    /// model. InsertLevelFromSmxAction reads this flag.
    /// </summary>
    class TransferStoreyAction:TransferAction
    {
        /// <summary>
        /// Constructeur de l'action. Pour les actions de suppression / modification, fournir l'Id dans Robot dans idInContext.
        /// </summary>
        public TransferStoreyAction(TransferAction.ActionKind kind, ETable table, TransferAction.GroupByContext groupBy, List<long> baseSmxIds, List<long> incomingSmxIds, String idInContext, bool FromIncoming) :
            base(kind, table, groupBy, baseSmxIds, incomingSmxIds, idInContext)
        {
            this.fromIncoming = FromIncoming;
        }

        /// <summary>
        /// Si l'action doit être effectué depuis le modèle incoming. Par ex. si
        /// l'objet base n'existe pas, il doit être créé depuis le modèle incoming.
        /// </summary>
        public bool fromIncoming { get; private set; }
    }
}
