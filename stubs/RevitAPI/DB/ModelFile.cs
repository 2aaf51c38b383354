// Stand-in for the CAD host's project file: the stand-in's own plain XML model file, read into a Document and written back.
//
// Format (all lengths in feet, the host's internal units; forces in its internal force unit):
//   <CadModel displayUnits="METRIC|IMPERIAL">
//     <Category bic="OST_Walls" material="12"/>                      (optional: a category's default material)
//     <Element class="ClassName" id="12" name="..." [pinned="true"] [designOption="id"]>
//       class-specific attributes and children, e.g.
//         Level:             elevation="10"
//         Family:            category="OST_StructuralFraming"
//         FamilySymbol:      family="5" [active="true"]
//         Material:          asset="7"            (PropertySetElement holding the structural asset)
//         WallType/FloorType:<Layers><Layer width="0.66" function="Structure" material="6"/></Layers>, kind= / foundationSlab=
//         AnalyticalMember:  section="8" role="StructuralRoleBeam" rotation="0" startReleases="000000" endReleases="000011" <Line p0="x y z" p1="x y z"/>
//         AnalyticalPanel:   thickness="0.66" analyzeAs="SlabTwoWay" role="StructuralRoleFloor" <Loop><Line .../>...</Loop>
//         AnalyticalOpening: panel="20" <Loop>...</Loop>
//         BoundaryConditions:host="21" hostRef="StartPoint|EndPoint|Curve|Element" edge="0"
//         PointLoad:         host="21" point="x y z"; LineLoad: host= wholeMember="true" | edge="1" | <Line/>; AreaLoad: host= wholeHost="true" | <Loop/>
//         LoadCase:          category="Dead"; LoadCombination: state= type= <Component case="30" factor="1.35"/>
//         Hub:               origin="x y z";  AnalyticalLink: type= startHub= endHub=;  AnalyticalLinkType: releases="0 0 0 0 0 0"
//         FamilyInstance:    symbol= structuralType= usage= point="x y z" | <Line/> [rotation="rad"] [mirrored="true"] [superComponent="id"]
//         Mullion, Panel:    as FamilyInstance, host="curtain wall"; Panel: thickness= <Loop/> (the cell it fills)
//         CurtainGridLine:   host="curtain wall" u="true|false" <Line/>
//         Wall:              type= <Line/> (location line) [<Loop/> (its profile)]; Floor: type= level= [spanDirection="rad"] <Loop/>... (boundary first, then holes)
//         WallFoundationType:<P name="Width|Heel|Toe|Foundation Thickness" .../>; footing FamilySymbol: <P name="Width|Length|Thickness" .../>
//         Grid:              <Line/>|<Arc/> [bottom="z" top="z"] (heights it spans; default: lowest to highest level); MultiSegmentGrid: grids="id id"
//         View, ViewPlan:    type="ViewFamilyType" [viewType="Elevation|Section|ThreeD|..."] [direction="x y z"] [template="true"]; ViewPlan: level=
//         Group:             type="GroupType" members="id id"; BeamSystem: beams="id id"; Opening: host= <Loop/>
//       <P n="BUILT_IN_PARAMETER" v="value"/>                         (built-in parameter; ElementId values as numbers)
//       <P name="Named" type="Double|Integer|String|ElementId" v=""/> (other parameter)
//       <P name="Named" type=".." guid=".." dataType="spec:int" v=""/>  (shared parameter: the GUID and data type of its definition)
//       <Entity schema="guid" schemaName=".."><Field name=".." container="Simple|Map" type=".." [keyType=".."] [value=".."]><Item key="..">v</Item></Field></Entity>
//     </Element>
//     <Binding name=".." guid=".." type="spec:text" group="PG_DATA" categories="OST_ProjectInformation OST_Walls"/>
//                                                                   (shared parameter bound to categories: their elements carry it)
//     <ResultsPackage guid= name= units="Metric" type="Static|RequiredReinforcement" provider= modelName= analysisName= description=
//                     vendorDescription= vendorId= created=>      (results packages, see ResultsBuilder.cs; records per element:)
//       <Node element= case= Fx=.. Rz=../> <Bar element= case=><Point Position= Fx=.. /></Bar> <Surface element= case= lcs=><Point X= Y= Z= UX=.. /></Surface>
//       <SurfaceValues|BarDomainValues|BarLinearValues element= resultType="n" values="v v .."/>
//     </ResultsPackage>
//   </CadModel>
// Family files (Document.LoadFamily/LoadFamilySymbol) are model files holding one Family and its FamilySymbols.
// Shared-parameter files (Application.OpenSharedParameterFile) have their own plain format: see DefinitionFile in Application.cs.
// Curves are <Line p0= p1=/> or <Arc p0= p1= pm=/> (pm: a point on the arc). Ids are kept; new elements get ids above the largest.
// Hubs missing at the ends of analytical members are added on reading.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.ApplicationServices;

namespace Autodesk.Revit.DB
{
    internal static class ModelFile
    {
        public const string RootName = "CadModel";

        private static readonly Dictionary<string, Type> ElementClasses = typeof(Element).Assembly.GetTypes()
            .Where(t => typeof(Element).IsAssignableFrom(t) && !t.IsAbstract)
            .ToDictionary(t => t.Name);

        public static Document Load(Application application, XDocument file)
        {
            XElement root = file.Root;
            if (root == null || root.Name.LocalName != RootName)
                throw new FormatException("Not a model file: the root element must be <" + RootName + ">.");
            var document = new Document(application) { Loading = true };
            try
            {
                document.DisplayUnitSystem = (DisplayUnit)Enum.Parse(typeof(DisplayUnit), (string)root.Attribute("displayUnits") ?? "METRIC");
                var read = new List<KeyValuePair<Element, XElement>>();
                foreach (XElement x in root.Elements("Element"))
                {
                    string className = (string)x.Attribute("class");
                    if (className == null || !ElementClasses.TryGetValue(className, out Type type))
                        throw new FormatException("Unknown element class '" + className + "'.");
                    var element = (Element)Activator.CreateInstance(type, true);
                    document.AddLoaded(element, (long?)x.Attribute("id") ?? throw new FormatException("An element has no id."));
                    read.Add(new KeyValuePair<Element, XElement>(element, x));
                }
                foreach (var r in read)
                    r.Key.FromXml(r.Value);
                foreach (XElement r in root.Elements("ResultsPackage"))
                    document.ResultsPackages.Add(new XElement(r));
                foreach (XElement b in root.Elements("Binding"))
                    document.ParameterBindings.AddFromXml(b);
                foreach (XElement c in root.Elements("Category"))
                {
                    var bic = (BuiltInCategory)Enum.Parse(typeof(BuiltInCategory), (string)c.Attribute("bic"));
                    document.Settings.Categories[bic].MaterialId = Element.IdAttr(c, "material");
                }
                if (document.ProjectInformation == null)
                    document.AddElement(new ProjectInfo()).SetNameRaw("Project Information");
                Hub.EnsureForAllMembers(document);
            }
            finally
            {
                document.Loading = false;
            }
            return document;
        }

        public static XDocument Save(Document document)
        {
            var root = new XElement(RootName, new XAttribute("displayUnits", document.DisplayUnitSystem.ToString()));
            foreach (Category c in document.Settings.Categories.Where(c => c.MaterialId != ElementId.InvalidElementId))
                root.Add(new XElement("Category", new XAttribute("bic", c.BuiltInCategory.ToString()), new XAttribute("material", c.MaterialId.Value)));
            foreach (BindingMap.Entry b in document.ParameterBindings.Entries)
                root.Add(document.ParameterBindings.ToXml(b));
            foreach (Element e in document.Elements)
                root.Add(e.ToXml());
            foreach (XElement r in document.ResultsPackages)
                root.Add(new XElement(r));
            return new XDocument(root);
        }
    }
}
