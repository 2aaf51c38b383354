/*
 * Keeps, for one session, the link between Revit element ids and SMX element ids, with one map per
 * kind of structural object, plus a set of Revit ids recorded for the session. The model
 * constructor fills the maps from an SMX model by reading each element's Revit id, and can seed
 * the id set from the model's stored selection. Callers then add or remove pairs per kind. They
 * look up SMX objects from a Revit id through a map and a dictionary keyed by SMX id, and ask
 * which recorded Revit ids no longer have a mapping. Type-keyed helpers pick the map, dictionary
 * or collection for a schema type, and the whole object can be written out as XML.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.IO;
using System.Xml.Serialization;
using Autodesk.SMX.Core;

namespace Autodesk.SMX.RST
{
    [Serializable]
    public class SessionData
    {

        /// <summary>
        /// Maps typed IdMap1To1 expose one SMX entry per Revit id through ByNativeId. Adding a
        /// Revit id again goes through AddObject, which drops the old entry first, so the newest
        /// pairing wins.
        /// </summary>
        public IdMap1To1 BarsIdMap { get; set; }
        public IdMap1To1 PanelsIdMap { get; set; }
        public IdMap1To1 PointLoadsIdMap { get; set; }
        public IdMap1To1 LineLoadsIdMap { get; set; }
        /// <summary>
        /// Area loads use IdMapNTo1, whose ByNativeId yields a sequence of entries for one Revit
        /// id, so one Revit element can stand for several SMX loads. AddObject adds to it without
        /// clearing earlier entries.
        /// </summary>
        public IdMapNTo1 AreaLoadsIdMap { get; set; }

        public IdMap1To1 LevelsIdMap { get; set; }
        public IdMap1To1 LoadCasesIdMap { get; set; }
        public IdMap1To1 LoadCombinationsIdMap { get; set; }
        /// <summary>
        /// Point and line supports are also N-to-1 maps, while area supports stay 1-to-1.
        /// </summary>
        public IdMapNTo1 PointSupportsIdMap { get; set; }
        public IdMapNTo1 LineSupportsIdMap { get; set; }
        public IdMap1To1 AreaSupportsIdMap { get; set; }

        /// <summary>
        /// These three maps, along with load cases and load combinations, are not consulted by
        /// GetRemovedElements.
        /// </summary>
        public IdMap1To1 MaterialsIdMap { get; set; }
        public IdMap1To1 SectionsIdMap { get; set; }
        public IdMap1To1 PanelsSectionIdMap { get; set; }

        /// <summary>
        /// Revit ids recorded for the session, taken from the model's stored selection or added
        /// through AddElement. GetRemovedElements compares them against the maps, and the private
        /// setter keeps outside code from replacing the set.
        /// </summary>
        public HashSet<int> ElementIds { get; private set; }

        /// <summary>
        /// Parameterless constructor, which XmlSerializer in ExportToXmlString requires. It creates
        /// every map and an empty id set, so no property starts out null.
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
            ElementIds = new HashSet<int>();

            //Panels
            PanelsSectionIdMap = new IdMap1To1();
         
        }

        /// <summary>
        /// Builds the maps from the model: each collection is scanned, and every Schema.Element
        /// that carries a Revit id is registered under that id. Loads share one collection, so they
        /// are split by runtime type before filling the point, line and area load maps.
        /// </summary>
        public SessionData(Schema.SMXModel model, bool readSelection) : this()
        {
            this.FillIdMap(model.Bars, BarsIdMap, "");
            this.FillIdMap(model.Panels, PanelsIdMap, "");
            this.FillIdMap(model.PanelSections, PanelsSectionIdMap, "");
            this.FillIdMap(model.Levels, LevelsIdMap, "");
            this.FillIdMap(model.LoadCases, LoadCasesIdMap, "");
            this.FillIdMap(model.LoadCombinations, LoadCombinationsIdMap, "");
            this.FillIdMap(model.PointSupports, PointSupportsIdMap, "");
            this.FillIdMap(model.LineSupports, LineSupportsIdMap, "");
            this.FillIdMap(model.AreaSupports, AreaSupportsIdMap, "");
            this.FillIdMap(model.Loads.Where(o=>o is Schema.PointLoad), PointLoadsIdMap, "");
            this.FillIdMap(model.Loads.Where(o => o is Schema.LineLoad), LineLoadsIdMap, "");
            this.FillIdMap(model.Loads.Where(o => o is Schema.AreaLoad), AreaLoadsIdMap, "");
            this.FillIdMap(model.Sections, SectionsIdMap, "");
            this.FillIdMap(model.Materials, MaterialsIdMap, "");
            // ElementIds is reset here. It stays empty unless readSelection is set and the model
            // yields a non-null selection.
            ElementIds = new HashSet<int>();

            if (readSelection)
            {
                var selectedIds = RevitExternalSmxParams.GetRevitIntSelection(model);
                if (selectedIds != null)
                {
                    // Duplicate ids in the selection collapse into a single entry in the set.
                    ElementIds = new HashSet<int>(selectedIds);
                }
            }
        }

        /// <summary>
        /// Each typed Remove method forwards to RemoveElement with its kind's map. It returns the
        /// SMX ids that were unlinked, which is an empty list when the Revit id had no entry.
        /// </summary>
        internal List<int> RemoveBar(int revitId)
        {
            return RemoveElement(revitId, BarsIdMap);
        }

        internal List<int> RemovePanel(int revitId)
        {
            return RemoveElement(revitId, PanelsIdMap);
        }

        internal List<int> RemoveLevel(int revitId)
        {
            return RemoveElement(revitId, LevelsIdMap);
        }

        internal List<int> RemovePointSupport(int revitId)
        {
            return RemoveElement(revitId, PointSupportsIdMap);
        }

        internal List<int> RemoveLineSupport(int revitId)
        {
            return RemoveElement(revitId, LineSupportsIdMap);
        }

        internal List<int> RemoveAreaSupport(int revitId)
        {
            return RemoveElement(revitId, AreaSupportsIdMap);
        }

        internal List<int> RemovePointLoad(int revitId)
        {
            return RemoveElement(revitId, PointLoadsIdMap);
        }

        internal List<int> RemoveLineLoad(int revitId)
        {
            return RemoveElement(revitId, LineLoadsIdMap);
        }

        internal List<int> RemoveAreaLoad(int revitId)
        {
            return RemoveElement(revitId, AreaLoadsIdMap);
        }

        /// <summary>
        /// One-to-one removal yields at most one SMX id, and that id is read before the entry is
        /// removed. For example, Revit 12 mapped to SMX 3 returns [3], and an unmapped Revit 13
        /// returns an empty list.
        /// </summary>
        internal List<int> RemoveElement(int revitId, IdMap1To1 map)
        {
            List<int> removedSmxIds = new List<int>();

            if (map.ByNativeId.ContainsKey(revitId))
            {
                removedSmxIds.Add(map.ByNativeId[revitId].SmxId);
                map.RemovElementOfNativeId(revitId);
            }
            return removedSmxIds;
        }

        /// <summary>
        /// N-to-1 removal first collects every SMX entry under the Revit id, then removes them one
        /// by one, so the removals do not change the sequence being enumerated. Revit id 8 with SMX
        /// entries 4 and 9 returns both 4 and 9.
        /// </summary>
        private List<int> RemoveElement(int revitId, IdMapNTo1 map)
        {
            List<int> removedSmxIds = new List<int>();
            if (map.ByNativeId.ContainsKey(revitId))
            {
                List<IdMapElem> elemList = new List<IdMapElem>();
                foreach (var elem in map.ByNativeId[revitId])
                {
                    removedSmxIds.Add(elem.SmxId);
                    elemList.Add(elem);
                }

                elemList.ForEach(o => { map.RemoveElement(o); });
            }
            return removedSmxIds;
        }

        /// <summary>
        /// Records a Revit id in ElementIds; adding an id already present has no effect.
        /// </summary>
        public void AddElement(int revitId)
        {
            ElementIds.Add(revitId);
        }

        /// <summary>
        /// Items that are not Schema.Element, or whose Revit id comes back null, are skipped
        /// without error.
        /// </summary>
        private void FillIdMap(System.Collections.IEnumerable collection, IdMap1To1 map, string session)
        {
            foreach(var item in collection)
            {
                if (item is Schema.Element)
                {
                    var elem = (Schema.Element)item;
                    var revitId = RevitExternalSmxParams.GetSmxRevitId(elem);
                    if (revitId != null)
                    {
                        AddObject(revitId.Value, elem.Id, map);                       
                    }
                }
            }
        }

        /// <summary>
        /// Same filtering as the one-to-one overload, but entries for a repeated Revit id
        /// accumulate instead of replacing each other.
        /// </summary>
        private void FillIdMap(System.Collections.IEnumerable collection, IdMapNTo1 map, string session)
        {
            foreach (var item in collection)
            {
                if (item is Schema.Element)
                {
                    var elem = (Schema.Element)item;
                    var revitId = RevitExternalSmxParams.GetSmxRevitId(elem);
                    if (revitId != null)
                    {
                        AddObject(revitId.Value, elem.Id, map);
                    }
                }
            }
        }
      
        /// <summary>
        /// Type-driven add: GetMap picks the map, and an unlisted type gives null, so nothing is
        /// added. For a 1-to-1 map, the Revit id's existing entry is removed before the new pair
        /// goes in. Mapping Revit 12 to SMX 3 and then to SMX 5 leaves only 5, while an N-to-1 map
        /// keeps both.
        /// </summary>
        public void AddObject(int revitId, int smxId, Type type)
        {
            var map = this.GetMap(type);
            if (map != null)
            {
                if (map is IdMap1To1)
                {
                    (map as IdMap1To1).RemovElementOfNativeId(revitId);
                    (map as IdMap1To1).AddMap(smxId, revitId);
                }
                else if (map is IdMapNTo1)
                {
                     (map as IdMapNTo1).AddMap(smxId, revitId);
                }
            } 
        }

        /// <summary>
        /// Replace semantics for one-to-one maps. The typed Add methods rely on this to re-point a
        /// Revit element that was already mapped.
        /// </summary>
        private void AddObject(int revitId, int smxId, IdMap1To1 map)
        {
            map.RemovElementOfNativeId(revitId);
            map.AddMap(smxId, revitId);
        }

        private void AddObject(int revitId, int smxId, IdMapNTo1 map)
        {
            map.AddMap(smxId, revitId);
        }

        /// <summary>
        /// Two-step lookup: Revit id to SMX id through the map, then SMX id to object through the
        /// dictionary. Null comes back when either step misses, and the object-typed result lets
        /// callers narrow it with an as cast.
        /// </summary>
        private object GetObjectOfRevitId<T>(int revitId, IdMap1To1 map, Dictionary<int,T> data)
        {
            if (map.ByNativeId.ContainsKey(revitId))
            {
                var smxId = map.ByNativeId[revitId].SmxId;
                T obj;
                if (data.TryGetValue(smxId, out obj))
                {
                    return obj;
                }
            }

            return null;
        }

        public void AddSection(int revitId, Schema.Section section)
        {
            this.AddObject(revitId, section.Id, SectionsIdMap);
        }


        public void AddMaterial(int revitId, Schema.Material material)
        {
            this.AddObject(revitId, material.Id, MaterialsIdMap);
        }

        public void AddPanelSection(int revitId, Schema.PanelSection panelSection)
        {
            this.AddObject(revitId, panelSection.Id, PanelsSectionIdMap);
        }

        public void AddLevel(int revitId, Schema.Level level)
        {
            this.AddObject(revitId, level.Id, LevelsIdMap);
        }

        public void AddBar(int revitId, Schema.Bar bar)
        {
            this.AddObject(revitId, bar.Id, BarsIdMap);
        }

        /// <summary>
        /// These getters read the dictionaries under a Model's Data rather than an SMXModel. The as
        /// cast yields null on a miss or when the stored value is of another type.
        /// </summary>
        public Schema.Bar GetBarOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, BarsIdMap, model.Data.BarsById) as Schema.Bar);
        }

        public Schema.Section GetSectionOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, SectionsIdMap, model.Data.SectionsById) as Schema.Section);
        }

        public Schema.Material GetMaterialOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, MaterialsIdMap, model.Data.MaterialsById) as Schema.Material);
        }

        public void AddPanel(int revitId, Schema.Panel panel)
        {
            this.AddObject(revitId, panel.Id, PanelsIdMap);
        }

        public Schema.Panel GetPanelOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, PanelsIdMap, model.Data.PanelsById) as Schema.Panel);
        }

        public void AddLoadCase(int revitId, Schema.LoadCase loadCase)
        {
            this.AddObject(revitId, loadCase.Id, LoadCasesIdMap);
        }

        public Schema.LoadCase GetLoadCaseOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, LoadCasesIdMap, model.Data.LoadCasesById) as Schema.LoadCase);
        }

        public void AddLoadCombination(int revitId, Schema.LoadCombination loadCombination)
        {
            this.AddObject(revitId, loadCombination.Id, LoadCombinationsIdMap);
        }
        public Schema.LoadCombination GetLoadCombinationOfRevitId(int revitId, Model model)
        {
            return (GetObjectOfRevitId(revitId, LoadCombinationsIdMap, model.Data.LoadCombinationsById) as Schema.LoadCombination);
        }

        public void AddPointLoad(int revitId, Schema.Load load)
        {
            this.AddObject(revitId, load.Id, PointLoadsIdMap);
        }

        public void AddLineLoad(int revitId, Schema.Load load)
        {
            this.AddObject(revitId, load.Id, LineLoadsIdMap);
        }

        public void AddAreaLoad(int revitId, Schema.Load load)
        {
            this.AddObject(revitId, load.Id, AreaLoadsIdMap);
        }

        public void AddLineSupport(int revitId, Schema.LineSupport lineSup)
        {
            this.AddObject(revitId, lineSup.Id, LineSupportsIdMap);
        }

        public void AddAreaSupport(int revitId, Schema.AreaSupport areaSup)
        {
            this.AddObject(revitId, areaSup.Id, AreaSupportsIdMap);
        }

        public void AddPointSupport(int revitId, Schema.PointSupport pointSup)
        {
            this.AddObject(revitId, pointSup.Id, PointSupportsIdMap);
        }

        /// <summary>
        /// Lists recorded Revit ids that appear in none of the bar, panel, level, support or load
        /// maps. With ElementIds {5, 7} and only 5 present in BarsIdMap, the result is [7]. An
        /// empty ElementIds gives an empty list.
        /// </summary>
        public List<int> GetRemovedElements()
        {
            var result = new List<int>();

            foreach (var elementRevitId in ElementIds)
            {
                if (!BarsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !PanelsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !LevelsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !PointSupportsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !LineSupportsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !AreaSupportsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !PointLoadsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !LineLoadsIdMap.ByNativeId.ContainsKey(elementRevitId)
                    && !AreaLoadsIdMap.ByNativeId.ContainsKey(elementRevitId))
                {
                    result.Add(elementRevitId);
                }
            }
            return result;
        }

        /// <summary>
        /// Single-type form: T serves both as the type that picks the map and as the dictionary's
        /// value type.
        /// </summary>
        public object GetElementOfRevitId<T>(int revitId, Schema.SMXModel smx)
        {
            return GetElementOfRevitId<T, T>(revitId, smx);
        }

        /// <summary>
        /// T picks the map and the dictionary, and TBase is the value type used when casting the
        /// dictionary with as, so TBase must match that value type exactly. The three load types
        /// all resolve to the shared LoadsById.
        /// </summary>
        public object GetElementOfRevitId<T, TBase>(int revitId, Schema.SMXModel smx)
        {
            return GetObjectOfRevitId(revitId, GetMap1to1(typeof(T)), GetDictById(typeof(T), smx) as Dictionary<int, TBase>);
        }

        /// <summary>
        /// Returns null for kinds held in N-to-1 maps, because the as cast fails on them, and for
        /// unlisted types.
        /// </summary>
        internal IdMap1To1 GetMap1to1(Type type)
        {
            return GetMap(type) as IdMap1To1;
        }

        /// <summary>
        /// Returned as object because the maps come in two types, so callers test the result with
        /// is or as. Comparison is by exact type, so any type not listed, including a base type of
        /// a listed one, returns null.
        /// </summary>
        internal object GetMap(Type type)
        {
            if (type == typeof(Schema.Panel))
            {
                return PanelsIdMap;
            }
            else if (type == typeof(Schema.Bar))
            {
                return BarsIdMap;
            }
            else if (type == typeof(Schema.Material))
            {
                return MaterialsIdMap;
            }
            else if (type == typeof(Schema.Section))
            {
                return SectionsIdMap;
            }
            else if (type == typeof(Schema.PanelSection))
            {
                return PanelsSectionIdMap;
            }
            else if (type == typeof(Schema.PointSupport))
            {
                return PointSupportsIdMap;
            }
            else if (type == typeof(Schema.LineSupport))
            {
                return LineSupportsIdMap;
            }
            else if (type == typeof(Schema.AreaSupport))
            {
                return AreaSupportsIdMap;
            }
            else if (type == typeof(Schema.Level))
            {
                return LevelsIdMap;
            }
            else if (type == typeof(Schema.PointLoad))
            {
                return PointLoadsIdMap;
            }
            else if (type == typeof(Schema.LineLoad))
            {
                return LineLoadsIdMap;
            }
            else if (type == typeof(Schema.AreaLoad))
            {
                return AreaLoadsIdMap;
            }
            else if (type == typeof(Schema.LoadCase))
            {
                return LoadCasesIdMap;
            }
            else if (type == typeof(Schema.LoadCombination))
            {
                return LoadCombinationsIdMap;
            }

            return null;
        }

        /// <summary>
        /// Uses the same type list as GetMap. Point, line and area loads share LoadsById, so an
        /// entry found there is not limited to the requested load kind.
        /// </summary>
        internal object GetDictById(Type type, Schema.SMXModel smx)
        {
            if (type == typeof(Schema.Panel))
            {
                return smx.PanelsById;
            }
            else if (type == typeof(Schema.Bar))
            {
                return smx.BarsById;
            }
            else if (type == typeof(Schema.Material))
            {
                return smx.MaterialsById;
            }
            else if (type == typeof(Schema.Section))
            {
                return smx.SectionsById;
            }
            else if (type == typeof(Schema.PanelSection))
            {
                return smx.PanelSectionsById;
            }
            else if (type == typeof(Schema.PointSupport))
            {
                return smx.PointSupportsById;
            }
            else if (type == typeof(Schema.LineSupport))
            {
                return smx.LineSupportsById;
            }
            else if (type == typeof(Schema.AreaSupport))
            {
                return smx.AreaSupportsById;
            }
            else if (type == typeof(Schema.Level))
            {
                return smx.LevelsById;
            }
            else if (type == typeof(Schema.PointLoad))
            {
                return smx.LoadsById;
            }
            else if (type == typeof(Schema.LineLoad))
            {
                return smx.LoadsById;
            }
            else if (type == typeof(Schema.AreaLoad))
            {
                return smx.LoadsById;
            }
            else if (type == typeof(Schema.LoadCase))
            {
                return smx.LoadCasesById;
            }
            else if (type == typeof(Schema.LoadCombination))
            {
                return smx.LoadCombinationsById;
            }

            return null;
        }

        /// <summary>
        /// Loads again map to the full Loads collection, so a caller needing one load kind must
        /// filter by type, as the model constructor does.
        /// </summary>
        internal object GetCollection(Type type, Schema.SMXModel smx)
        {
            if (type == typeof(Schema.Panel))
            {
                return smx.Panels;
            }
            else if (type == typeof(Schema.Bar))
            {
                return smx.Bars;
            }
            else if (type == typeof(Schema.Material))
            {
                return smx.Materials;
            }
            else if (type == typeof(Schema.Section))
            {
                return smx.Sections;
            }
            else if (type == typeof(Schema.PanelSection))
            {
                return smx.PanelSections;
            }
            else if (type == typeof(Schema.PointSupport))
            {
                return smx.PointSupports;
            }
            else if (type == typeof(Schema.LineSupport))
            {
                return smx.LineSupports;
            }
            else if (type == typeof(Schema.AreaSupport))
            {
                return smx.AreaSupports;
            }
            else if (type == typeof(Schema.Level))
            {
                return smx.Levels;
            }
            else if (type == typeof(Schema.PointLoad))
            {
                return smx.Loads;
            }
            else if (type == typeof(Schema.LineLoad))
            {
                return smx.Loads;
            }
            else if (type == typeof(Schema.AreaLoad))
            {
                return smx.Loads;
            }
            else if (type == typeof(Schema.LoadCase))
            {
                return smx.LoadCases;
            }
            else if (type == typeof(Schema.LoadCombination))
            {
                return smx.LoadCombinations;
            }

            return null;
        }

        /// <summary>
        /// Serializes this instance with an XmlSerializer built for its runtime type and returns
        /// the text gathered in the StringWriter. The using block disposes the writer after the
        /// text is taken.
        /// </summary>
        internal string ExportToXmlString()
        {
            using (StringWriter textWriter = new StringWriter())
            {
                XmlSerializer xsx = new XmlSerializer(this.GetType());
                xsx.Serialize(textWriter, this);

                return textWriter.ToString();
            }
        }
    }
}
