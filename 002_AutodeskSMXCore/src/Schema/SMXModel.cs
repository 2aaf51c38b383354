using System;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Xml;
using Autodesk.SMX.Core;
using System.Linq;
using System.Windows.Media.Media3D;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Collections.Specialized;
namespace Autodesk.SMX.Core.Schema
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("Xsd2Code", "3.4.0.38968")]
    [System.SerializableAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://autodesk.smx.0.2.com")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://autodesk.smx.0.2.com", IsNullable=false)]
    public class SMXModel {
        [System.Xml.Serialization.XmlArrayAttribute(Order=0)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Panel> Panels
        {
            get
            {
                return this.panelsField;
            }
            set
            {
                this.panelsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=1)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Bar> Bars
        {
            get
            {
                return this.barsField;
            }
            set
            {
                this.barsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=2)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<RigidLink> RigidLinks
        {
            get
            {
                return this.rigidLinksField;
            }
            set
            {
                this.rigidLinksField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=3)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Node> Nodes
        {
            get
            {
                return this.nodesField;
            }
            set
            {
                this.nodesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=4)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Section> Sections
        {
            get
            {
                return this.sectionsField;
            }
            set
            {
                this.sectionsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=5)]
        [System.Xml.Serialization.XmlArrayItemAttribute("PanelSections", IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<PanelSection> PanelSections
        {
            get
            {
                return this.panelSectionsField;
            }
            set
            {
                this.panelSectionsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=6)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Material> Materials
        {
            get
            {
                return this.materialsField;
            }
            set
            {
                this.materialsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=7)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Level> Levels
        {
            get
            {
                return this.levelsField;
            }
            set
            {
                this.levelsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=8)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<PointSupport> PointSupports
        {
            get
            {
                return this.pointSupportsField;
            }
            set
            {
                this.pointSupportsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=9)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<LineSupport> LineSupports
        {
            get
            {
                return this.lineSupportsField;
            }
            set
            {
                this.lineSupportsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=10)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<AreaSupport> AreaSupports
        {
            get
            {
                return this.areaSupportsField;
            }
            set
            {
                this.areaSupportsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=11)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<PointSupportType> PointSupportTypes
        {
            get
            {
                return this.pointSupportTypesField;
            }
            set
            {
                this.pointSupportTypesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=12)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<LineSupportType> LineSupportTypes
        {
            get
            {
                return this.lineSupportTypesField;
            }
            set
            {
                this.lineSupportTypesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=13)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<AreaSupportType> AreaSupportTypes
        {
            get
            {
                return this.areaSupportTypesField;
            }
            set
            {
                this.areaSupportTypesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=14)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<Load> Loads
        {
            get
            {
                return this.loadsField;
            }
            set
            {
                this.loadsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=15)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<LoadCase> LoadCases
        {
            get
            {
                return this.loadCasesField;
            }
            set
            {
                this.loadCasesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Order=16)]
        [System.Xml.Serialization.XmlArrayItemAttribute(IsNullable=false)]
        public System.Collections.ObjectModel.ObservableCollection<LoadCombination> LoadCombinations
        {
            get
            {
                return this.loadCombinationsField;
            }
            set
            {
                this.loadCombinationsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=17)]
        public ExternalParams ExternalParams
        {
            get
            {
                return this.externalParamsField;
            }
            set
            {
                this.externalParamsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        [System.ComponentModel.DefaultValueAttribute(false)]
        public bool Selection
        {
            get
            {
                return this.selectionField;
            }
            set
            {
                this.selectionField = value;
            }
        }

        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string ForeignIdName
        {
            get
            {
                return this.foreignIdNameField;
            }
            set
            {
                this.foreignIdNameField = value;
            }
        }

        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
        public System.Collections.ObjectModel.ObservableCollection<System.Xml.XmlAttribute> AnyAttr
        {
            get
            {
                return this.anyAttrField;
            }
            set
            {
                this.anyAttrField = value;
            }
        }

        // no need to save optimized accessor collections

        [XmlIgnoreAttribute()]
        public Dictionary<long, Node> NodesById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, RigidLink> RigidLinksById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Bar> BarsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Panel> PanelsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Level> LevelsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, PointSupportType> PointSupportTypesById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, LineSupportType> LineSupportTypesById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, AreaSupportType> AreaSupportTypesById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, PointSupport> PointSupportsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, LineSupport> LineSupportsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, AreaSupport> AreaSupportsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Section> SectionsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, PanelSection> PanelSectionsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Material> MaterialsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, LoadCase> LoadCasesById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, LoadCombination> LoadCombinationsById { get; private set; }

        [XmlIgnoreAttribute()]
        public Dictionary<long, Load> LoadsById { get; private set; }


        // get any element type within the zone, defined by the box
        // WARNING: generic functions are not compatible with code
        //          generation performed by xsd2code
        public IEnumerable<ElementType> GetElementsInBox<ElementType>(
            Box3D box)
        {
            return _geomElemsTree
                .GetElementsInside(box)
                .Where(e =>
                    e.Element is ElementType)
                .Select(e => (ElementType)(e.Element));
        }

        // get any element type that intersects the zone, defined by the box
        public IEnumerable<ElementType> GetElementsIntersectBox<ElementType>(
            Box3D box)
        {
            return _geomElemsTree
                .GetElementsIntersect(box)
                .Where(e =>
                    e.Element is ElementType)
                .Select(e => (ElementType)(e.Element));
        }

        // for test purposes
        public int GetOcTreeSize()
        {
            return GetOcTreeSize(_geomElemsTree.Root);
        }

        public static int GetOcTreeSize(OctanNode octanNode)
        {
            int size = octanNode.Elements.Count;
            octanNode.Children.ForEach(child =>
                size += GetOcTreeSize(child));
            return size;
        }



        public IEnumerable<ElementType> GetElementsInBoxEps<ElementType>(
            Box3D box)
        {
            return GetElementsInBox<ElementType>(
                new Box3D(box.MinPoint - Geometry.VectorEps,
                          box.MaxPoint + Geometry.VectorEps));
        }

        [XmlIgnoreAttribute()]
        bool _collectionsObserversInitialized = false;

        internal void InitCollectionsObservers()
        {
            if (_collectionsObserversInitialized)
                throw new InvalidOperationException(
                    "double initialization of collection observers");

            NodesById = Nodes.ToDictionary(elem => elem.Id);
            RigidLinksById = RigidLinks.ToDictionary(elem => elem.Id);
            BarsById = Bars.ToDictionary(elem => elem.Id);
            PanelsById = Panels.ToDictionary(elem => elem.Id);
            LevelsById = Levels.ToDictionary(elem => elem.Id);
            PointSupportTypesById = PointSupportTypes.ToDictionary(e => e.Id);
            LineSupportTypesById = LineSupportTypes.ToDictionary(e => e.Id);
            AreaSupportTypesById = AreaSupportTypes.ToDictionary(e => e.Id);
            PointSupportsById = PointSupports.ToDictionary(e => e.Id);
            LineSupportsById = LineSupports.ToDictionary(e => e.Id);
            AreaSupportsById = AreaSupports.ToDictionary(e => e.Id);
            SectionsById = Sections.ToDictionary(e => e.Id);
            PanelSectionsById = PanelSections.ToDictionary(e => e.Id);
            MaterialsById = Materials.ToDictionary(e => e.Id);

            RegisterGeomElemCollection(Nodes, n => n.GetBox3D());
            RegisterGeomElemCollection(Bars, b => b.GetBox3D(this));
            RegisterGeomElemCollection(Panels, p => p.GetBox3D(this));

            LoadCasesById = LoadCases.ToDictionary(e => e.Id);
            LoadCombinationsById = LoadCombinations.ToDictionary(e => e.Id);
            LoadsById = Loads.ToDictionary(e => e.Id);

            _idManagerNodes.RegisterIds(NodesById.Keys);
            _idManagerRigidLinks.RegisterIds(RigidLinksById.Keys);
            _idManagerBarsPanels.RegisterIds(BarsById.Keys);
            _idManagerBarsPanels.RegisterIds(PanelsById.Keys);
            _idManagerLevels.RegisterIds(LevelsById.Keys);
            _idManagerPointSupports.RegisterIds(PointSupportsById.Keys);
            _idManagerLineSupports.RegisterIds(LineSupportsById.Keys);
            _idManagerAreaSupports.RegisterIds(AreaSupportsById.Keys);
            _idManagerPointSupportTypes.RegisterIds(PointSupportTypesById.Keys);
            _idManagerLineSupportTypes.RegisterIds(LineSupportTypesById.Keys);
            _idManagerAreaSupportTypes.RegisterIds(AreaSupportTypesById.Keys);
            _idManagerSections.RegisterIds(SectionsById.Keys);
            _idManagerPanelSections.RegisterIds(PanelSectionsById.Keys);
            _idManagerMaterials.RegisterIds(MaterialsById.Keys);
            _idManagerLoadCasesAndCombinations.RegisterIds(LoadCasesById.Keys);
            _idManagerLoadCasesAndCombinations.RegisterIds(LoadCombinationsById.Keys);
            _idManagerLoads.RegisterIds(LoadsById.Keys);

            // !!! Nodes.CollectionChanged may generate
            // sub change events

            Nodes.CollectionChanged += Nodes_CollectionChanged;
            RigidLinks.CollectionChanged += RigidLinks_CollectionChanged;
            Bars.CollectionChanged += Bars_CollectionChanged;
            Panels.CollectionChanged += Panels_CollectionChanged;
            Levels.CollectionChanged += Levels_CollectionChanged;
            PointSupports.CollectionChanged += 
                PointSupports_CollectionChanged;
            LineSupports.CollectionChanged += LineSupports_CollectionChanged;
            AreaSupports.CollectionChanged += AreaSupports_CollectionChanged;
            PointSupportTypes.CollectionChanged += 
                PointSupportTypes_CollectionChanged;
            LineSupportTypes.CollectionChanged += 
                LineSupportTypes_CollectionChanged;
            AreaSupportTypes.CollectionChanged += 
                AreaSupportTypes_CollectionChanged;
            Sections.CollectionChanged += Sections_CollectionChanged;
            PanelSections.CollectionChanged += PanelSections_CollectionChanged;
            Materials.CollectionChanged += Materials_CollectionChanged;
            LoadCases.CollectionChanged += LoadCases_CollectionChanged;
            LoadCombinations.CollectionChanged += LoadCombinations_CollectionChanged;
            Loads.CollectionChanged += Loads_CollectionChanged;

            _collectionsObserversInitialized = true;
        }

        private void RigidLinks_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange<RigidLink>(
                sender, e,
                RigidLinksById,
                _idManagerRigidLinks);
        }

        private void Loads_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange<Load>(
                sender, e,
                LoadsById,
                _idManagerLoads);
        }

        private void LoadCombinations_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange<LoadCombination>(
                sender, e,
                LoadCombinationsById,
                _idManagerLoadCasesAndCombinations);
            if (e.Action == NotifyCollectionChangedAction.Reset)
                _idManagerLoadCasesAndCombinations.RegisterIds(LoadCasesById.Keys);
        }

        private void LoadCases_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                LoadCasesById,
                _idManagerLoadCasesAndCombinations);
            if (e.Action == NotifyCollectionChangedAction.Reset)
                _idManagerLoadCasesAndCombinations.RegisterIds(LoadCombinationsById.Keys);
        }

        private void Materials_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                MaterialsById,
                _idManagerMaterials);
        }

        private void Sections_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                SectionsById,
                _idManagerSections);
        }

        private void PanelSections_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                PanelSectionsById,
                _idManagerPanelSections);
        }

        private void AreaSupportTypes_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                AreaSupportTypesById,
                _idManagerAreaSupportTypes);
        }

        private void LineSupportTypes_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(sender, e,
                LineSupportTypesById,
                _idManagerLineSupportTypes);
        }

        private void PointSupportTypes_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e,
                PointSupportTypesById,
                _idManagerPointSupportTypes);
        }

        private void AreaSupports_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                AreaSupportsById, 
                _idManagerAreaSupports);
        }

        private void LineSupports_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                LineSupportsById, 
                _idManagerLineSupports);
        }

        private void PointSupports_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                PointSupportsById, 
                _idManagerPointSupports);
        }

        private void Levels_CollectionChanged(object sender,
            NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                LevelsById, 
                _idManagerLevels);
        }

        private void Panels_CollectionChanged(
            object sender, 
            NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                PanelsById,
                _idManagerBarsPanels);
            if (e.Action == NotifyCollectionChangedAction.Reset)
                _idManagerBarsPanels.RegisterIds(BarsById.Keys);
            HandleGeomElemCollectionChange(
                (ObservableCollection<Panel>)sender, e, 
                panel => panel.GetBox3D(this));
        }

        private void Nodes_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                NodesById, 
                _idManagerNodes);
            HandleGeomElemCollectionChange(
                (ObservableCollection<Node>)sender, e, 
                node => node.GetBox3D());
        }

        private void Bars_CollectionChanged(
            object sender, NotifyCollectionChangedEventArgs e)
        {
            HandleCollectionChange(
                sender, e, 
                BarsById, 
                _idManagerBarsPanels);
            if (e.Action == NotifyCollectionChangedAction.Reset)
                _idManagerBarsPanels.RegisterIds(PanelsById.Keys);
            HandleGeomElemCollectionChange(
                (ObservableCollection<Bar>)sender, e,
                bar => bar.GetBox3D(this));
        }

        // may be used at initialization time only
        void RegisterGeomElemCollection<T>(
            IEnumerable<T> collection,
            Func<T, Box3D> boxComputing)
        {
            foreach (var element in collection)
            {
                var box = boxComputing(element);
                if (!box.IsEmpty)
                    AddElementToTree(new OctanElement(box, element));
            }
        }

        void HandleCollectionChange<ElemType>(
            object sender,
            NotifyCollectionChangedEventArgs e,
            IDictionary<long, ElemType> dictionary,
            IdManager idManager)
            where ElemType : Element
        {
            var collection = (ObservableCollection<ElemType>)sender;
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (ElemType newItem in e.NewItems)
                    {
                        // assign an available id to an element without one
                        if (newItem.Id == 0) newItem.Id = idManager.FreeId;
                        var id = newItem.Id;
                        dictionary.Add(id, newItem);
                        idManager.RegisterId(id);
                    }
                    break;
                case NotifyCollectionChangedAction.Move:
                    throw new NotImplementedException();
                case NotifyCollectionChangedAction.Remove:
                    foreach (ElemType oldItem in e.OldItems)
                    {
                        var id = oldItem.Id;
                        dictionary.Remove(id);
                    }
                    break;
                case NotifyCollectionChangedAction.Replace:
                    throw new NotImplementedException();
                case NotifyCollectionChangedAction.Reset:
                    dictionary.Clear();
                    idManager.Reset();
                    break;
                default:
                    break;
            }
        }

        void HandleGeomElemCollectionChange<T>(
            ObservableCollection<T> collection,
            NotifyCollectionChangedEventArgs e,
            Func<T, Box3D> boxComputing)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (T newItem in e.NewItems)
                    {
                        var box = boxComputing(newItem);
                        if (!box.IsEmpty)
                        {
                            var octanElement = new OctanElement(box, newItem);
                            AddElementToTree(octanElement);
                        }
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (T oldItem in e.OldItems)
                    {
                        RemoveElementFromTree(oldItem);
                    }
                    break;
                case NotifyCollectionChangedAction.Reset:
                    foreach (T oldItem in _geomElems2OctNode.Keys.OfType<T>().ToList())
                    {
                        RemoveElementFromTree(oldItem);
                    }
                    break;
                default:
                    throw new NotImplementedException();
            }
        }

        private void RemoveElementFromTree(object element)
        {
            if (_geomElems2OctNode.ContainsKey(element))
            {
                _geomElemsTree.RemoveElement(
                    _geomElems2OctNode[element]);
                _geomElems2OctNode.Remove(element);
            }
        }

        private void AddElementToTree(OctanElement octanElement)
        {
            _geomElems2OctNode.Add(
                octanElement.Element,
                octanElement);
            _geomElemsTree.AddElement(octanElement);
        }

        [XmlIgnore]
        private OctanTree _geomElemsTree = new OctanTree()
        {
            MinimumWidth = 0.1
        };

        [XmlIgnore]
        private Dictionary<object, OctanElement>
            _geomElems2OctNode = new Dictionary<object, OctanElement>();

        public SMXModel()
        {
            this.anyAttrField = new ObservableCollection<XmlAttribute>();
            this.externalParamsField = new ExternalParams();
            this.loadCombinationsField = new ObservableCollection<LoadCombination>();
            this.loadCasesField = new ObservableCollection<LoadCase>();
            this.loadsField = new ObservableCollection<Load>();
            this.areaSupportTypesField = new ObservableCollection<AreaSupportType>();
            this.lineSupportTypesField = new ObservableCollection<LineSupportType>();
            this.pointSupportTypesField = new ObservableCollection<PointSupportType>();
            this.areaSupportsField = new ObservableCollection<AreaSupport>();
            this.lineSupportsField = new ObservableCollection<LineSupport>();
            this.pointSupportsField = new ObservableCollection<PointSupport>();
            this.levelsField = new ObservableCollection<Level>();
            this.materialsField = new ObservableCollection<Material>();
            this.panelSectionsField = new ObservableCollection<PanelSection>();
            this.sectionsField = new ObservableCollection<Section>();
            this.nodesField = new ObservableCollection<Node>();
            this.rigidLinksField = new ObservableCollection<RigidLink>();
            this.barsField = new ObservableCollection<Bar>();
            this.panelsField = new ObservableCollection<Panel>();
            this.selectionField = false;
        }

        private ObservableCollection<Panel> panelsField;

        private ObservableCollection<Bar> barsField;

        private ObservableCollection<RigidLink> rigidLinksField;

        private ObservableCollection<Node> nodesField;

        private ObservableCollection<Section> sectionsField;

        private ObservableCollection<PanelSection> panelSectionsField;

        private ObservableCollection<Material> materialsField;

        private ObservableCollection<Level> levelsField;

        private ObservableCollection<PointSupport> pointSupportsField;

        private ObservableCollection<LineSupport> lineSupportsField;

        private ObservableCollection<AreaSupport> areaSupportsField;

        private ObservableCollection<PointSupportType> pointSupportTypesField;

        private ObservableCollection<LineSupportType> lineSupportTypesField;

        private ObservableCollection<AreaSupportType> areaSupportTypesField;

        private ObservableCollection<Load> loadsField;

        private ObservableCollection<LoadCase> loadCasesField;

        private ObservableCollection<LoadCombination> loadCombinationsField;

        private ExternalParams externalParamsField;

        private bool selectionField;

        private string foreignIdNameField;

        private ObservableCollection<XmlAttribute> anyAttrField;


        [XmlIgnore]
        private IdManager _idManagerBarsPanels = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerNodes = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerRigidLinks = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerLevels = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerPointSupportTypes = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerLineSupportTypes = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerAreaSupportTypes = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerPointSupports = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerLineSupports = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerAreaSupports = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerSections = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerPanelSections = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerMaterials = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerLoadCasesAndCombinations = new IdManager();

        [XmlIgnore]
        private IdManager _idManagerLoads = new IdManager();

        public static Point3D Node2Point3D(Node node)
        {
            return new Point3D(node.X, node.Y, node.Z);
        }

        public Bar UpdateBar(long smxId, Point3D pointStart, Point3D pointEnd)
        {
            Bar bar;
            if (BarsById.ContainsKey(smxId))
            {
                bar = BarsById[smxId];
                Bars.Remove(bar);
            }
            else
                bar = new Bar { Id = smxId };

            bar.StartNode = EnsureNode(pointStart).Id;
            bar.EndNode = EnsureNode(pointEnd).Id;

            Bars.Add(bar);

            return bar;
        }

        public Panel AddPanel(IEnumerable<long> nodesId)
        {
            Panel panel = new Panel
            {
                Faces = new ObservableCollection<Contour>(new Contour[]
                {
                    new Contour
                    {
                        Nodes = new ObservableCollection<long>(nodesId)
                    }
                })
            };
            Panels.Add(panel);
            return panel;
        }

        public Panel AddPanel(IEnumerable<Contour> faces, IEnumerable<Contour> holes)
        {
            Panel panel = new Panel
            {
                Faces = new ObservableCollection<Contour>(faces),
                Holes = new ObservableCollection<Contour>(holes)
            };
            Panels.Add(panel);
            return panel;
        }

        public Panel UpdatePanel(long smxId, 
            IEnumerable<Contour> faces, IEnumerable<Contour> holes)
        {
            Panel panel;
            if (PanelsById.ContainsKey(smxId))
            {
                panel = PanelsById[smxId];
                Panels.Remove(panel);
            }
            else
                panel = new Panel { Id = smxId };

            panel.Faces = new ObservableCollection<Contour>(faces);
            panel.Holes = new ObservableCollection<Contour>(holes);
            Panels.Add(panel);

            return panel;
        }

        public Panel AddPanel(Contour3D contour3D)
        {
            Contour contour = new Contour()
            {
                Nodes = new ObservableCollection<long>(
                    from p in contour3D select EnsureNode(p).Id)
            };
            Panel panel = new Panel
            {
                Faces = new ObservableCollection<Contour>(new Contour[]{ contour })
            };
            Panels.Add(panel);
            return panel;
        }

        public Bar AddBar(Point3D pointStart, Point3D pointEnd)
        {
            long nodeStartId = EnsureNode(pointStart).Id;
            long nodeEndId = EnsureNode(pointEnd).Id;

            return AddBar(nodeStartId, nodeEndId);
        }

        public Bar AddBar(long startNodeId, long endNodeId)
        {
            Bar bar = new Bar
            {
                StartNode = startNodeId,
                EndNode = endNodeId
            };
            Bars.Add(bar);
            return bar;
        }

        public RigidLink AddRigidLink(RigidLink rigidLink, bool checkDuplicate)
        {
            if (checkDuplicate &&
                RigidLinkExists(rigidLink.StartNode, rigidLink.EndNode))
                return null;

            RigidLinks.Add(rigidLink);
            return rigidLink;
        }

        public RigidLink AddRigidLink(
            Point3D pointStart, Point3D pointEnd, bool checkDuplicate)
        {
            long nodeStartId = EnsureNode(pointStart).Id;
            long nodeEndId = EnsureNode(pointEnd).Id;

            if (checkDuplicate &&
                RigidLinkExists(nodeStartId, nodeEndId))
                return null;

            RigidLink rigidLink = new RigidLink
            {
                StartNode = nodeStartId,
                EndNode = nodeEndId
            };
            RigidLinks.Add(rigidLink);
            return rigidLink;
        }

        public RigidLink GetExistingRigidLink(long startNode, long endNode)
        {
            foreach (RigidLink rigidLink in RigidLinks)
            {
                if ((rigidLink.StartNode == startNode &&
                     rigidLink.EndNode == endNode) ||
                    (rigidLink.StartNode == endNode &&
                     rigidLink.EndNode == startNode))
                    return rigidLink;
            }
            return null;
        }

        private bool RigidLinkExists(long startNode, long endNode)
        {
            if (GetExistingRigidLink(startNode, endNode) != null)
                return true;
            return false;
        }

        public Node EnsureNode(Node other)
        {
            return EnsureNode(new Point3D(other.X, other.Y, other.Z));
        }

        public Node EnsureNode(Point3D point)
        {
            Node node = GetExistingNode(point);
            if (node != null)
                return node;
            Node newNode = new Node
            {
                X = point.X,
                Y = point.Y,
                Z = point.Z
            };
            Nodes.Add(newNode);
            _idManagerNodes.RegisterId(newNode.Id);
            return newNode;
        }

        public PointSupport GetPointSupportOfNode(Node node)
        {
            var pointSupports = PointSupports.Where(p => p.Node == node.Id);
            if (pointSupports.Count() > 0)
                return pointSupports.First();
            return null;
        }

        public Node GetExistingNode(Point3D point)
        {
            return GetElementsInBox<Node>(
                new Box3D(point - Geometry.VectorEps,
                          point + Geometry.VectorEps))
                .FirstOrDefault();
        }

        public Level EnsureLevel(double elevation)
        {
            foreach (Level level in Levels)
            {
                if(Geometry.PointsEqual(
                    new Point3D(0, 0, level.Elevation),
                    new Point3D(0, 0, elevation)))
                    return level;
            }
            Level newLevel = new Level
            {
                Elevation = elevation,
                BuildingStory = true,
                Name = ""
            };
            Levels.Add(newLevel);
            return newLevel;
        }

        public void RemoveNodes(IEnumerable<long> nodesToDelete)
        {
            foreach (long nodeToDelete in nodesToDelete)
            {
                Node node = NodesById[nodeToDelete];
                Nodes.Remove(node);
            }
        }

        public void RemoveBars(IEnumerable<long> barsToDelete)
        {
            foreach (long barToDelete in barsToDelete)
            {
                Bar bar = BarsById[barToDelete];
                Bars.Remove(bar);
            }
        }

        public void RemoveSections(IEnumerable<long> sectionsToDelete)
        {
            foreach (long sectionToDelete in sectionsToDelete)
            {
                Section section = SectionsById[sectionToDelete];
                Sections.Remove(section);
            }
        }

        public void RemoveMaterials(IEnumerable<long> materialsToDelete)
        {
            foreach (long materialToDelete in materialsToDelete)
            {
                Material material = MaterialsById[materialToDelete];
                Materials.Remove(material);
            }
        }

        public void RemovePanelSections(IEnumerable<long> panelSectionsToDelete)
        {
            foreach (long panelSectionToDelete in panelSectionsToDelete)
            {
                PanelSection panelSection = PanelSectionsById[panelSectionToDelete];
                PanelSections.Remove(panelSection);
            }
        }

        public void RemovePanels(IEnumerable<long> panelsToDelete)
        {
            foreach (long panelToDelete in panelsToDelete)
            {
                Panel panel = PanelsById[panelToDelete];
                Panels.Remove(panel);
            }
        }

        public void RemoveLevels(IEnumerable<long> levelsToDelete)
        {
            foreach (long levelToDelete in levelsToDelete)
            {
                Level level = LevelsById[levelToDelete];
                Levels.Remove(level);
            }
        }

        public void RemoveLineSupports(IEnumerable<long> lineSupportsToDelete)
        {
            foreach (long lineSupportToDelete in lineSupportsToDelete)
            {
                LineSupport lineSupport = LineSupportsById[lineSupportToDelete];
                LineSupports.Remove(lineSupport);
            }
        }

        public void RemoveLoads(IEnumerable<long> loadsToDelete)
        {
            foreach (long loadToDelete in loadsToDelete)
            {
                Load load = LoadsById[loadToDelete];
                Loads.Remove(load);
            }
        }

        public void RemovePointSupports(IEnumerable<long> pointSupportsToDelete)
        {
            foreach (long pointSupportToDelete in pointSupportsToDelete)
            {
                PointSupport pointSupport = PointSupportsById[pointSupportToDelete];
                PointSupports.Remove(pointSupport);
            }
        }

        public void RemoveAreaSupports(IEnumerable<long> areaSupportsToDelete)
        {
            foreach (long areaSupportToDelete in areaSupportsToDelete)
            {
                AreaSupport areaSupport = AreaSupportsById[areaSupportToDelete];
                AreaSupports.Remove(areaSupport);
            }
        }

        public void RemoveRigidLinks(IEnumerable<long> rigidLinksToDelete)
        {
            foreach (long rigidLinkToDelete in rigidLinksToDelete)
            {
                RigidLink rigidLink = RigidLinksById[rigidLinkToDelete];
                RigidLinks.Remove(rigidLink);
            }
        }
        
        public void RemovePointSupportTypes(IEnumerable<long> pointSupportsTypesToDelete)
        {
            foreach (long pointSupportsTypeToDelete in pointSupportsTypesToDelete)
            {
                PointSupportType pointSupportType = PointSupportTypesById[pointSupportsTypeToDelete];
                PointSupportTypes.Remove(pointSupportType);
            }
        }

        public void RemoveLineSupportTypes(IEnumerable<long> LineSupportsTypesToDelete)
        {
            foreach (long LineSupportsTypeToDelete in LineSupportsTypesToDelete)
            {
                LineSupportType lineSupportType = LineSupportTypesById[LineSupportsTypeToDelete];
                LineSupportTypes.Remove(lineSupportType);
            }
        }

        public void RemoveAreaSupportTypes(IEnumerable<long> AreaSupportsTypesToDelete)
        {
            foreach (long AreaSupportsTypeToDelete in AreaSupportsTypesToDelete)
            {
                AreaSupportType areaSupportType = AreaSupportTypesById[AreaSupportsTypeToDelete];
                AreaSupportTypes.Remove(areaSupportType);
            }
        }

        public PointSupportType EnsurePointSupportType(
           BoundaryConditionsDegreesOfFreedom UX,
           BoundaryConditionsDegreesOfFreedom UY,
           BoundaryConditionsDegreesOfFreedom UZ,
           BoundaryConditionsDegreesOfFreedom RX,
           BoundaryConditionsDegreesOfFreedom RY,
           BoundaryConditionsDegreesOfFreedom RZ,
           double UXSpring,
           double UYSpring,
           double UZSpring,
           double RXSpring,
           double RYSpring,
           double RZSpring)
        {
            PointSupportType potentialNew = new PointSupportType
            {
                UX = UX,
                UY = UY,
                UZ = UZ,
                RX = RX,
                RY = RY,
                RZ = RZ,
                UXSpring = UXSpring,
                UYSpring = UYSpring,
                UZSpring = UZSpring,
                RXSpring = RXSpring,
                RYSpring = RYSpring,
                RZSpring = RZSpring
            };
            return EnsurePointSupportType(potentialNew);
        }

        public PointSupportType EnsurePointSupportType(PointSupportType potentialNew)
        {
            foreach (PointSupportType PointSupportType in PointSupportTypes)
            {
                if (PointSupportType.CompareTo(potentialNew))
                {
                    return PointSupportType;
                }
            }
            PointSupportTypes.Add(potentialNew);
            return potentialNew;
        }

        public LineSupportType EnsureLineSupportType(
            BoundaryConditionsDegreesOfFreedom UX,
            BoundaryConditionsDegreesOfFreedom UY,
            BoundaryConditionsDegreesOfFreedom UZ,
            BoundaryConditionsDegreesOfFreedom RX,
            double UXSpring,
            double UYSpring,
            double UZSpring,
            double RXSpring)
        {
            var potentialNew = new LineSupportType
            {
                UX = UX,
                UY = UY,
                UZ = UZ,
                RX = RX,
                UXSpring = UXSpring,
                UYSpring = UYSpring,
                UZSpring = UZSpring,
                RXSpring = RXSpring
            };
            return EnsureLineSupportType(potentialNew);
        }

        public LineSupportType EnsureLineSupportType(LineSupportType potentialNew)
        {
            foreach (LineSupportType lineSupportType in LineSupportTypes)
            {
                if (lineSupportType.CompareTo(potentialNew))
                {
                    return lineSupportType;
                }
            }
            LineSupportTypes.Add(potentialNew);
            return potentialNew;
        }

        public AreaSupportType EnsureAreaSupportType(
            BoundaryConditionsDegreesOfFreedom UX,
            BoundaryConditionsDegreesOfFreedom UY,
            BoundaryConditionsDegreesOfFreedom UZ,
            double UXSpring,
            double UYSpring,
            double UZSpring)
        {
            AreaSupportType potentialNew = new AreaSupportType
            {
                UX = UX,
                UY = UY,
                UZ = UZ,
                UXSpring = UXSpring,
                UYSpring = UYSpring,
                UZSpring = UZSpring
            };
            return EnsureAreaSupportType(potentialNew);
        }

        public AreaSupportType EnsureAreaSupportType(AreaSupportType potentialNew)
        {
            foreach (AreaSupportType areaSupportType in AreaSupportTypes)
            {
                if (areaSupportType.CompareTo(potentialNew))
                {
                    return areaSupportType;
                }
            }
            AreaSupportTypes.Add(potentialNew);
            return potentialNew;
        }

        public PointSupport AddPointSupport(
            long pointSupportTypeId, long nodeId, BoundaryConditionOrigin origin)
        {
            PointSupport pointSupport = new PointSupport
            {
                PointSupportTypeId = pointSupportTypeId,
                Node = nodeId,
                Origin = origin
            };
            PointSupports.Add(pointSupport);
            return pointSupport;
        }

        public PointSupport AddPointSupport(
             long pointSupportTypeId, long nodeId)
        {
            return AddPointSupport(pointSupportTypeId, nodeId,
                BoundaryConditionOrigin.BoundaryCondition);
        }
        
        public LineSupport AddLineSupport(
            long lineSupportTypeId, IEnumerable<long> nodesId)
        {
            return AddLineSupport(
                lineSupportTypeId, nodesId,
                BoundaryConditionOrigin.BoundaryCondition);
        }

        public LineSupport AddLineSupport(
            long lineSupportTypeId, IEnumerable<long> nodesId,
             BoundaryConditionOrigin origin)
        {
            LineSupport lineSupport = new LineSupport
            {
                LineSupportTypeId = lineSupportTypeId,
                Nodes = new ObservableCollection<long>(nodesId),
                Origin = origin
            };
            LineSupports.Add(lineSupport);
            return lineSupport;
        }

        public AreaSupport AddAreaSupport(long areaSupportTypeId, Contour contour)
        {
            AreaSupport areaSupport = new AreaSupport
            {
                AreaSupportTypeId = areaSupportTypeId,
                Contour = contour
            };
            AreaSupports.Add(areaSupport);
            return areaSupport;
        }

        public Box3D GetBoundingBox()
        {
            var retBox = new Box3D(new Point3D[0]);
            foreach (Bar bar in Bars)
            {
                retBox.ExtendBy(_geomElems2OctNode[bar].Box);
            }

            foreach (Panel panel in Panels)
            {
                retBox.ExtendBy(_geomElems2OctNode[panel].Box);
            }

            return retBox;
        }

        public Dictionary<long, HashSet<int>> GetMapSmxId2Attribute(
            string attrName,
            Type[] types)
        {
            Dictionary<long, HashSet<int>> retMap =
                new Dictionary<long, HashSet<int>>();

            foreach (Type type in types)
            {
                var elems = GetElementsCollection(type);

                foreach (var elem in elems)
                {
                    long id = elem.Id;
                    var attrList = ExternalParameters
                        .GetSmxAttributeListInt(elem, attrName);

                    foreach (int attrInt in attrList)
                    {
                        if (!retMap.ContainsKey(id))
                            retMap.Add(id, new HashSet<int>());

                        retMap[id].Add(attrInt);
                    }
                }
            }
            return retMap;
        }

        /// <summary>
        /// Returns a mapping which associates each value of the first attribute
        /// with the values of the second attribute found on the same elements
        /// </summary>
        public Dictionary<int, HashSet<int>> GetAttributesMap(
            string attributeName1,
            string attributeName2,
            Type[] types)
        {
            Dictionary<int, HashSet<int>> retMap =
                new Dictionary<int, HashSet<int>>();

            foreach (Type type in types)
            {
                var elems = GetElementsCollection(type);

                foreach (var elem in elems)
                {
                    var att1List = ExternalParameters
                        .GetSmxAttributeListInt(elem, attributeName1);
                    var att2List = ExternalParameters.GetSmxAttributeListInt(elem, attributeName2);
                    if (att1List != null && att2List != null)
                    {
                        foreach (int attr1 in att1List)
                        {
                            foreach (int attr2 in att2List)
                            {
                                if (!retMap.ContainsKey(attr1))
                                    retMap.Add(attr1, new HashSet<int>());
                                retMap[attr1].Add(attr2);
                            }
                        }
                    }
                }
            }
            return retMap;
        }

        private IEnumerable<Element> GetElementsCollection(
            Type type)
        {
            if (type == typeof(Bar))
                return Bars.Cast<Element>();
            if (type == typeof(Panel))
                return Panels.Cast<Element>();
            if (type == typeof(Node))
                return Nodes.Cast<Element>();
            return null;
        }

        public IEnumerable<LoadCombination> GetLoadCombinationsInTopologicalOrder()
        {
            LoadCombinationsTopologicalSorter lcTopoSorter
                = new LoadCombinationsTopologicalSorter(LoadCombinationsById);
            return lcTopoSorter.Compute();
        }

        class LoadCombinationsTopologicalSorter
        {
            Dictionary<long, LoadCombination> LoadCombinationsById;
            HashSet<long> V;
            List<long> L;
            HashSet<long> M;

            public LoadCombinationsTopologicalSorter(
                Dictionary<long, LoadCombination> LoadCombinationsById)
            {
                this.LoadCombinationsById = LoadCombinationsById;
            }

            public IEnumerable<LoadCombination> Compute()
            {
                V = new HashSet<long>(LoadCombinationsById.Keys);
                L = new List<long>();
                M = new HashSet<long>();

                while (V.Count > 0)
                {
                    long lcid = V.First();
                    var lc = LoadCombinationsById[lcid];
                    if (!Visit(lc)) // a cycle has been detected
                    {
                        // clean the order
                        L.Clear();
                        // exit the loop
                        break;
                    }
                }

                return L.Select(lcid => LoadCombinationsById[lcid]);
            }

            bool Visit(LoadCombination lc)
            {
                if (M.Contains(lc.Id))
                    return false;

                if (V.Contains(lc.Id))
                {
                    M.Add(lc.Id);

                    foreach (var lcComp in lc.Components)
                    {
                        if (LoadCombinationsById.ContainsKey(lcComp.LoadCaseId) &&
                            !Visit(LoadCombinationsById[lcComp.LoadCaseId]))
                            return false;
                    }

                    M.Remove(lc.Id);
                    V.Remove(lc.Id);
                    L.Add(lc.Id);
                }

                return true;
            }
        }
    }
}
