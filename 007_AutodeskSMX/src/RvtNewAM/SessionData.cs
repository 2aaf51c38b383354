/*
 * Keeps the links between Revit element ids and SMX object ids for one session, with one map per
 * kind of structural object, plus a set of Revit ids in ElementIds. The model constructor seeds
 * every map from an SMXModel by reading each element's stored Revit id, and can seed ElementIds
 * from the model's stored selection. Add methods record new links, Remove methods drop them and
 * return the SMX ids that were unlinked, and Get methods resolve a Revit id to an SMX object
 * through a map and an id-keyed dictionary. GetRemovedElements checks ElementIds against the maps,
 * and ExportToXmlString writes the whole state as XML.
 */
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;

namespace Autodesk.SMX.RvtNewAM
{
    /// <summary>
    /// The 1-to-1 maps keep at most one SMX id per Revit id because AddObject clears the old link
    /// before adding. The N-to-1 maps (area loads, point supports and line supports) let one Revit
    /// id collect several SMX ids.
    /// </summary>
    [Serializable]
    public class SessionData
    {
        public IdMap1To1 BarsIdMap { get; set; }

        public IdMap1To1 PanelsIdMap { get; set; }

        public IdMap1To1 PointLoadsIdMap { get; set; }

        public IdMap1To1 LineLoadsIdMap { get; set; }

        public IdMapNTo1 AreaLoadsIdMap { get; set; }

        public IdMap1To1 LevelsIdMap { get; set; }

        public IdMap1To1 LoadCasesIdMap { get; set; }

        public IdMap1To1 LoadCombinationsIdMap { get; set; }

        public IdMapNTo1 PointSupportsIdMap { get; set; }

        public IdMapNTo1 LineSupportsIdMap { get; set; }

        public IdMap1To1 AreaSupportsIdMap { get; set; }

        public IdMap1To1 MaterialsIdMap { get; set; }

        public IdMap1To1 SectionsIdMap { get; set; }

        /// <summary>
        /// Revit ids gathered from the model's selection or through AddElement; GetRemovedElements
        /// reads them, and no map lookup uses them.
        /// </summary>
        public HashSet<long> ElementIds { get; private set; }

        /// <summary>
        /// Filled from the model's PanelSections and resolved against PanelSectionsById, separately
        /// from the panels themselves.
        /// </summary>
        public IdMap1To1 PanelsSectionIdMap { get; set; }

        /// <summary>
        /// Creates every map empty, so a new instance, including one built by XmlSerializer, which
        /// needs a public parameterless constructor, never holds a null map.
        /// </summary>
        public SessionData()
        {
            BarsIdMap = new IdMap1To1();
            PanelsIdMap = new IdMap1To1();
            LevelsIdMap = new IdMap1To1();
            PointLoadsIdMap = new IdMap1To1();
            LineLoadsIdMap = new IdMap1To1();
            AreaLoadsIdMap = new IdMapNTo1();
            LoadCasesIdMap = new IdMap1To1();
            LoadCombinationsIdMap = new IdMap1To1();
            PointSupportsIdMap = new IdMapNTo1();
            LineSupportsIdMap = new IdMapNTo1();
            AreaSupportsIdMap = new IdMap1To1();
            MaterialsIdMap = new IdMap1To1();
            SectionsIdMap = new IdMap1To1();
            ElementIds = new HashSet<long>();
            PanelsSectionIdMap = new IdMap1To1();
        }

        /// <summary>
        /// Chains to this() so that all maps exist before FillIdMap writes into them.
        /// </summary>
        public SessionData(Autodesk.SMX.Core.Schema.SMXModel model, bool readSelection) : this()
        {
            FillIdMap(model.Bars, BarsIdMap, "");
            FillIdMap(model.Panels, PanelsIdMap, "");
            FillIdMap(model.PanelSections, PanelsSectionIdMap, "");
            FillIdMap(model.Levels, LevelsIdMap, "");
            FillIdMap(model.LoadCases, LoadCasesIdMap, "");
            FillIdMap(model.LoadCombinations, LoadCombinationsIdMap, "");
            FillIdMap(model.PointSupports, PointSupportsIdMap, "");
            FillIdMap(model.LineSupports, LineSupportsIdMap, "");
            FillIdMap(model.AreaSupports, AreaSupportsIdMap, "");
            // All three load kinds share model.Loads, so each call filters by runtime type to
            // split them into separate maps; a load of any other type gets no link.
            FillIdMap(model.Loads.Where(o => o is PointLoad), PointLoadsIdMap, "");
            FillIdMap(model.Loads.Where(o => o is LineLoad), LineLoadsIdMap, "");
            FillIdMap(model.Loads.Where(o => o is AreaLoad), AreaLoadsIdMap, "");
            FillIdMap(model.Sections, SectionsIdMap, "");
            FillIdMap(model.Materials, MaterialsIdMap, "");
            // Resets the set so that ElementIds stays empty when readSelection is false or the
            // selection lookup returns null.
            ElementIds = new HashSet<long>();

            if (readSelection)
            {
                IEnumerable<long> idSet = RevitExternalSmxParams.GetRevitIntSelection(model);
                if (idSet != null)
                {
                    // The selection replaces the set rather than being merged into it.
                    ElementIds = new HashSet<long>(idSet);
                }
            }
        }

        /// <summary>
        /// Each Remove wrapper passes the map for its kind; overload resolution sends the N-to-1
        /// maps (point and line supports, area loads) to the private overload.
        /// </summary>
        internal List<long> RemoveBar(long revitId)
        {
            return RemoveElement(revitId, BarsIdMap);
        }

        internal List<long> RemovePanel(long revitId)
        {
            return RemoveElement(revitId, PanelsIdMap);
        }

        internal List<long> RemoveLevel(long revitId)
        {
            return RemoveElement(revitId, LevelsIdMap);
        }

        internal List<long> RemovePointSupport(long revitId)
        {
            return RemoveElement(revitId, PointSupportsIdMap);
        }

        internal List<long> RemoveLineSupport(long revitId)
        {
            return RemoveElement(revitId, LineSupportsIdMap);
        }

        internal List<long> RemoveAreaSupport(long revitId)
        {
            return RemoveElement(revitId, AreaSupportsIdMap);
        }

        internal List<long> RemovePointLoad(long revitId)
        {
            return RemoveElement(revitId, PointLoadsIdMap);
        }

        internal List<long> RemoveLineLoad(long revitId)
        {
            return RemoveElement(revitId, LineLoadsIdMap);
        }

        internal List<long> RemoveAreaLoad(long revitId)
        {
            return RemoveElement(revitId, AreaLoadsIdMap);
        }

        /// <summary>
        /// Returns an empty list when revitId has no link, otherwise a one-item list. For example,
        /// if Revit id 501 links to SMX id 12, the result is [12] and the link is dropped.
        /// </summary>
        internal List<long> RemoveElement(long revitId, IdMap1To1 map)
        {
            List<long> idList = new List<long>();
            if (map.ByNativeId.ContainsKey(revitId))
            {
                // The SMX id is read before removal, because the entry is gone afterwards.
                idList.Add(map.ByNativeId[revitId].SmxId);
                map.RemovElementOfNativeId(revitId);
            }

            return idList;
        }

        /// <summary>
        /// Returns every SMX id linked to revitId, in the order the map yields them, or an empty
        /// list when none are linked.
        /// </summary>
        private List<long> RemoveElement(long revitId, IdMapNTo1 map)
        {
            List<long> idList = new List<long>();
            if (map.ByNativeId.ContainsKey(revitId))
            {
                // The entries are copied first so that the removals run only after enumeration of
                // the map's own collection has finished.
                List<IdMapElem> toRemove = new List<IdMapElem>();

                foreach (IdMapElem item in map.ByNativeId[revitId])
                {
                    idList.Add(item.SmxId);
                    toRemove.Add(item);
                }

                toRemove.ForEach(o => map.RemoveElement(o));
            }

            return idList;
        }

        /// <summary>
        /// Because ElementIds is a HashSet, adding an id that is already present has no effect.
        /// </summary>
        public void AddElement(long revitId)
        {
            ElementIds.Add(revitId);
        }

        /// <summary>
        /// Objects that are not Element, and elements with no stored Revit id, are skipped. The
        /// session argument is not read.
        /// </summary>
        private void FillIdMap(IEnumerable collection, IdMap1To1 map, string session)
        {
            foreach (object obj in collection)
            {
                if (obj is Element)
                {
                    Element elem = (Element)obj;

                    long? revitId = RevitExternalSmxParams.GetSmxRevitId(elem);
                    if (revitId != null)
                        AddObject(revitId.Value, elem.Id, map);
                }
            }
        }

        /// <summary>
        /// Same scan as the 1-to-1 overload, but links are appended, so several SMX elements
        /// carrying the same Revit id all stay linked to it.
        /// </summary>
        private void FillIdMap(IEnumerable collection, IdMapNTo1 map, string session)
        {
            foreach (object obj in collection)
            {
                if (obj is Element)
                {
                    Element elem = (Element)obj;

                    long? revitId = RevitExternalSmxParams.GetSmxRevitId(elem);
                    if (revitId != null)
                        AddObject(revitId.Value, elem.Id, map);
                }
            }
        }

        /// <summary>
        /// Picks the map by exact type through GetMap; a type with no map does nothing. The 1-to-1
        /// branch replaces any earlier link of revitId, while the N-to-1 branch adds one more.
        /// </summary>
        public void AddObject(long revitId, long smxId, Type type)
        {
            object obj = GetMap(type);
            if (obj != null)
            {
                if (obj is IdMap1To1)
                {
                    (obj as IdMap1To1).RemovElementOfNativeId(revitId);
                    (obj as IdMap1To1).AddMap(smxId, revitId);
                }
                else if (obj is IdMapNTo1)
                {
                    (obj as IdMapNTo1).AddMap(smxId, revitId);
                }
            }
        }

        /// <summary>
        /// Clearing the native id first makes re-adding a Revit id move its link to the new SMX id;
        /// for example, adding (501, 12) and then (501, 15) leaves only 501→15.
        /// </summary>
        private void AddObject(long revitId, long smxId, IdMap1To1 map)
        {
            map.RemovElementOfNativeId(revitId);
            map.AddMap(smxId, revitId);
        }

        /// <summary>
        /// No prior removal, so repeated calls with the same pair or the same Revit id accumulate
        /// entries.
        /// </summary>
        private void AddObject(long revitId, long smxId, IdMapNTo1 map)
        {
            map.AddMap(smxId, revitId);
        }

        /// <summary>
        /// Lookup in two steps: the Revit id gives the SMX id through the map, and the SMX id gives
        /// the object through data. Returns null if either step misses. The return type is object
        /// because null cannot be returned as an unconstrained T.
        /// </summary>
        private object GetObjectOfRevitId<T>(long revitId, IdMap1To1 map, Dictionary<long, T> data)
        {
            if (map.ByNativeId.ContainsKey(revitId))
            {
                long panelId = map.ByNativeId[revitId].SmxId;

                if (data.TryGetValue(panelId, out T panel))
                    return panel;
            }

            return null;
        }

        /// <summary>
        /// The Add methods pass the kind-specific map and the object's own Id to the matching
        /// AddObject overload.
        /// </summary>
        public void AddSection(long revitId, Section section)
        {
            AddObject(revitId, section.Id, SectionsIdMap);
        }

        public void AddMaterial(long revitId, Material material)
        {
            AddObject(revitId, material.Id, MaterialsIdMap);
        }

        public void AddPanelSection(long revitId, PanelSection panelSection)
        {
            AddObject(revitId, panelSection.Id, PanelsSectionIdMap);
        }

        public void AddLevel(long revitId, Level level)
        {
            AddObject(revitId, level.Id, LevelsIdMap);
        }

        public void AddBar(long revitId, Bar bar)
        {
            AddObject(revitId, bar.Id, BarsIdMap);
        }

        /// <summary>
        /// These typed getters resolve against the Core.Model's Data dictionaries and cast the
        /// result, so a wrong runtime type also yields null.
        /// </summary>
        public Bar GetBarOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, BarsIdMap, model.Data.BarsById) as Bar;
        }

        public Section GetSectionOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, SectionsIdMap, model.Data.SectionsById) as Section;
        }

        public Material GetMaterialOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, MaterialsIdMap, model.Data.MaterialsById) as Material;
        }

        public void AddPanel(long revitId, Panel panel)
        {
            AddObject(revitId, panel.Id, PanelsIdMap);
        }

        public Panel GetPanelOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, PanelsIdMap, model.Data.PanelsById) as Panel;
        }

        public void AddLoadCase(long revitId, LoadCase loadCase)
        {
            AddObject(revitId, loadCase.Id, LoadCasesIdMap);
        }

        public LoadCase GetLoadCaseOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, LoadCasesIdMap, model.Data.LoadCasesById) as LoadCase;
        }

        public void AddLoadCombination(long revitId, LoadCombination loadCombination)
        {
            AddObject(revitId, loadCombination.Id, LoadCombinationsIdMap);
        }

        public LoadCombination GetLoadCombinationOfRevitId(long revitId, Autodesk.SMX.Core.Model model)
        {
            return GetObjectOfRevitId(revitId, LoadCombinationsIdMap, model.Data.LoadCombinationsById) as LoadCombination;
        }

        public void AddPointLoad(long revitId, Load load)
        {
            AddObject(revitId, load.Id, PointLoadsIdMap);
        }

        public void AddLineLoad(long revitId, Load load)
        {
            AddObject(revitId, load.Id, LineLoadsIdMap);
        }

        public void AddAreaLoad(long revitId, Load load)
        {
            AddObject(revitId, load.Id, AreaLoadsIdMap);
        }

        public void AddLineSupport(long revitId, LineSupport lineSup)
        {
            AddObject(revitId, lineSup.Id, LineSupportsIdMap);
        }

        public void AddAreaSupport(long revitId, AreaSupport areaSup)
        {
            AddObject(revitId, areaSup.Id, AreaSupportsIdMap);
        }

        public void AddPointSupport(long revitId, PointSupport pointSup)
        {
            AddObject(revitId, pointSup.Id, PointSupportsIdMap);
        }

        /// <summary>
        /// Reports each id in ElementIds that has no link in the bar, panel, level, support or load
        /// maps. Materials, sections, panel sections, load cases and load combinations are not
        /// checked. For example, if ElementIds is {10, 20} and only 10 is in BarsIdMap, the result
        /// is [20].
        /// </summary>
        public List<long> GetRemovedElements()
        {
            List<long> removedIds = new List<long>();
            foreach (long elementId in ElementIds)
            {
                int id = (int)elementId;
                if (!BarsIdMap.ByNativeId.ContainsKey(id) &&
                    !PanelsIdMap.ByNativeId.ContainsKey(id) &&
                   !LevelsIdMap.ByNativeId.ContainsKey(id) &&
                     !PointSupportsIdMap.ByNativeId.ContainsKey(id) &&
                      !LineSupportsIdMap.ByNativeId.ContainsKey(id) &&
                       !AreaSupportsIdMap.ByNativeId.ContainsKey(id) &&
                       !PointLoadsIdMap.ByNativeId.ContainsKey(id) &&
                      !LineLoadsIdMap.ByNativeId.ContainsKey(id) &&
                       !AreaLoadsIdMap.ByNativeId.ContainsKey(id))
                {
                    removedIds.Add(id);
                }
            }
            return removedIds;
        }

        /// <summary>
        /// Uses T as both the map selector and the dictionary value type, so it suits kinds whose
        /// dictionary is typed by the kind itself.
        /// </summary>
        public object GetElementOfRevitId<T>(long revitId, SMXModel smx)
        {
            return GetElementOfRevitId<T, T>(revitId, smx);
        }

        /// <summary>
        /// T chooses the map and the dictionary, and TBase is the dictionary's value type. This
        /// lets point, line and area loads, which share LoadsById, be looked up with their common
        /// base type. If the dictionary is not a Dictionary&lt;long, TBase&gt;, the cast gives
        /// null.
        /// </summary>
        public object GetElementOfRevitId<T, TBase>(long revitId, SMXModel smx)
        {
            return GetObjectOfRevitId(revitId, GetMap1to1(typeof(T)), GetDictById(typeof(T), smx) as Dictionary<long, TBase>);
        }

        /// <summary>
        /// Yields null for kinds kept in N-to-1 maps and for unknown types, since the as-cast fails
        /// on them.
        /// </summary>
        internal IdMap1To1 GetMap1to1(Type type)
        {
            return GetMap(type) as IdMap1To1;
        }

        /// <summary>
        /// Matches by exact type equality, so a subclass of a listed type gets null. The result is
        /// object because it can be either map class.
        /// </summary>
        internal object GetMap(Type type)
        {
            if (type == typeof(Panel))
                return PanelsIdMap;

            if (type == typeof(Bar))
                return BarsIdMap;

            if (type == typeof(Material))
                return MaterialsIdMap;

            if (type == typeof(Section))
                return SectionsIdMap;

            if (type == typeof(PanelSection))
                return PanelsSectionIdMap;

            if (type == typeof(PointSupport))
                return PointSupportsIdMap;

            if (type == typeof(LineSupport))
                return LineSupportsIdMap;

            if (type == typeof(AreaSupport))
                return AreaSupportsIdMap;

            if (type == typeof(Level))
                return LevelsIdMap;

            if (type == typeof(PointLoad))
                return PointLoadsIdMap;

            if (type == typeof(LineLoad))
                return LineLoadsIdMap;

            if (type == typeof(AreaLoad))
                return AreaLoadsIdMap;

            if (type == typeof(LoadCase))
                return LoadCasesIdMap;

            if (type == typeof(LoadCombination))
                return LoadCombinationsIdMap;

            return null;
        }

        /// <summary>
        /// Same type switch as GetMap but over the SMXModel's id dictionaries. The three load kinds
        /// all get LoadsById, so the caller must filter or cast by load type.
        /// </summary>
        internal object GetDictById(Type type, SMXModel smx)
        {
            if (type == typeof(Panel))
            {
                return smx.PanelsById;
            }
            if (type == typeof(Bar))
            {
                return smx.BarsById;
            }
            if (type == typeof(Material))
            {
                return smx.MaterialsById;
            }
            if (type == typeof(Section))
            {
                return smx.SectionsById;
            }
            if (type == typeof(PanelSection))
            {
                return smx.PanelSectionsById;
            }
            if (type == typeof(PointSupport))
            {
                return smx.PointSupportsById;
            }
            if (type == typeof(LineSupport))
            {
                return smx.LineSupportsById;
            }
            if (type == typeof(AreaSupport))
            {
                return smx.AreaSupportsById;
            }
            if (type == typeof(Level))
            {
                return smx.LevelsById;
            }
            if (type == typeof(PointLoad))
            {
                return smx.LoadsById;
            }
            if (type == typeof(LineLoad))
            {
                return smx.LoadsById;
            }
            if (type == typeof(AreaLoad))
            {
                return smx.LoadsById;
            }
            if (type == typeof(LoadCase))
            {
                return smx.LoadCasesById;
            }
            if (type == typeof(LoadCombination))
            {
                return smx.LoadCombinationsById;
            }

            return null;
        }

        /// <summary>
        /// Returns the SMXModel collection for a kind. The load kinds again share one collection,
        /// Loads, which holds all of them.
        /// </summary>
        internal object GetCollection(Type type, SMXModel smx)
        {
            if (type == typeof(Panel))
            {
                return smx.Panels;
            }
            if (type == typeof(Bar))
            {
                return smx.Bars;
            }
            if (type == typeof(Material))
            {
                return smx.Materials;
            }
            if (type == typeof(Section))
            {
                return smx.Sections;
            }
            if (type == typeof(PanelSection))
            {
                return smx.PanelSections;
            }
            if (type == typeof(PointSupport))
            {
                return smx.PointSupports;
            }
            if (type == typeof(LineSupport))
            {
                return smx.LineSupports;
            }
            if (type == typeof(AreaSupport))
            {
                return smx.AreaSupports;
            }
            if (type == typeof(Level))
            {
                return smx.Levels;
            }
            if (type == typeof(PointLoad))
            {
                return smx.Loads;
            }
            if (type == typeof(LineLoad))
            {
                return smx.Loads;
            }
            if (type == typeof(AreaLoad))
            {
                return smx.Loads;
            }
            if (type == typeof(LoadCase))
            {
                return smx.LoadCases;
            }
            if (type == typeof(LoadCombination))
            {
                return smx.LoadCombinations;
            }
            return null;
        }

        /// <summary>
        /// Serializes through the runtime type from GetType(), so a derived instance is written
        /// with its own members. The writer is disposed only after its text has been taken.
        /// </summary>
        internal string ExportToXmlString()
        {
            using (StringWriter stringWriter = new StringWriter())
            {
                XmlSerializer serializer = new XmlSerializer(GetType());
                serializer.Serialize(stringWriter, this);

                return stringWriter.ToString();
            }
        }
    }
}
