/*
 * Round-trip tests between a Robot project and an SMX model: export to SMX, import into an empty
 * project and into a project that already holds data, export again to compare, and remove the SMX
 * data embedded in a project. SampleProject builds the project through the helpers Label,
 * CreateContour and Record. Export and Import wrap SMXExporter and SMXImporter with a
 * DummyObserver. The tests look up exported elements through their Robot ids, which use prefixes
 * such as "n:" for nodes, "ps:" for point supports and "lca:" for load cases.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.RSA.ElementUtils;
using RobotOM;
using Xunit;

namespace Autodesk.SMX.RSA.Tests
{
    public class RsaTransferTests
    {
        /// <summary>
        /// The Robot id recorded on an exported SMX element. Nodes without one give null, and the
        /// node test filters those out.
        /// </summary>
        static string Id(Element e) => ExternalSmxParams.GetSmxRobotId(e);

        /// <summary>
        /// Creates a label, lets fill set its data (fill may be null, which leaves only the name,
        /// as for "IPE 200"), then stores it. The label must be stored before nodes, bars and
        /// objects can use it by name.
        /// </summary>
        static IRobotLabel Label(IRobotStructure s, IRobotLabelType type, string name, Action<object> fill)
        {
            IRobotLabel label = s.Labels.Create(type, name);
            fill?.Invoke(label.Data);
            s.Labels.Store(label);
            return label;
        }

        /// <summary>A frame (two columns, a beam), a slab with a hole beside it, supports, two cases, a combination and loads.</summary>
        static RobotApplication SampleProject()
        {
            var app = new RobotApplication();
            IRobotStructure s = app.Project.Structure;
            Label(s, IRobotLabelType.I_LT_MATERIAL, "S235", d => ((RobotMaterialData)d).LoadFromDBase("S235"));
            Label(s, IRobotLabelType.I_LT_MATERIAL, "C25/30", d => ((RobotMaterialData)d).LoadFromDBase("C25/30"));
            Label(s, IRobotLabelType.I_LT_BAR_SECTION, "IPE 200", null);
            // User-defined symmetric I: height 0.3, width 0.15, web 0.007, flange 0.01. The export
            // test checks the area computed from these values.
            Label(s, IRobotLabelType.I_LT_BAR_SECTION, "I 300x150", d =>
            {
                var section = (RobotBarSectionData)d;
                section.ShapeType = IRobotBarSectionShapeType.I_BSST_USER_I_BISYM;
                IRobotBarSectionNonstdData dims = section.CreateNonstd(0);
                dims.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_H, 0.3);
                dims.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_B, 0.15);
                dims.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TW, 0.007);
                dims.SetValue(IRobotBarSectionNonstdDataValue.I_BSNDV_I_TF, 0.01);
            });
            // Releases only RY at the end node. The export shows this as the fifth of the six
            // EndReleases flags.
            Label(s, IRobotLabelType.I_LT_BAR_RELEASES, "Hinge", d => ((RobotBarReleaseData)d).EndNode.RY = 1);
            Label(s, IRobotLabelType.I_LT_SUPPORT, "Fixed", d =>
            {
                // Fixes every fixing direction the enum defines, so the imported node 1 is later
                // expected to have RZ set.
                foreach (IRobotNodeSupportFixingDirection dir in Enum.GetValues(typeof(IRobotNodeSupportFixingDirection)))
                    ((RobotNodeSupportData)d).SetFixed(dir, 1);
            });
            Label(s, IRobotLabelType.I_LT_SUPPORT, "Line", d =>
            {
                foreach (var dir in new[] { IRobotNodeSupportFixingDirection.I_NSFD_UX, IRobotNodeSupportFixingDirection.I_NSFD_UY, IRobotNodeSupportFixingDirection.I_NSFD_UZ })
                    ((RobotNodeSupportData)d).SetFixed(dir, 1);
            });
            // An elastic support with only a stiffness of 1e7 in Z, used as the slab's area
            // support.
            Label(s, IRobotLabelType.I_LT_SUPPORT, "Area", d => ((RobotNodeSupportData)d).KZ = 1e7);
            Label(s, IRobotLabelType.I_LT_PANEL_THICKNESS, "TH20", d =>
            {
                ((RobotThicknessData)d).Thickness = 0.2;
                ((RobotThicknessData)d).MaterialName = "C25/30";
            });

            // Nodes 1 and 4 are the feet at z 0, and 2 and 3 are the frame's top at z 3, 5 apart
            // in x.
            s.Nodes.Create(1, 0, 0, 0);
            s.Nodes.Create(2, 0, 0, 3);
            s.Nodes.Create(3, 5, 0, 3);
            s.Nodes.Create(4, 5, 0, 0);
            foreach (int n in new[] { 1, 4 })
                ((RobotNode)s.Nodes.Get(n)).SetLabel(IRobotLabelType.I_LT_SUPPORT, "Fixed");
            // Each row is bar number, start node, end node: columns 1 and 3, and beam 2 across the
            // top, which also gets the I 300x150 section and the hinge.
            int[][] bars = { new[] { 1, 1, 2 }, new[] { 2, 2, 3 }, new[] { 3, 3, 4 } };
            foreach (int[] b in bars)
            {
                s.Bars.Create(b[0], b[1], b[2]);
                var bar = (RobotBar)s.Bars.Get(b[0]);
                bar.SetLabel(IRobotLabelType.I_LT_MATERIAL, "S235");
                bar.SetLabel(IRobotLabelType.I_LT_BAR_SECTION, b[0] == 2 ? "I 300x150" : "IPE 200");
                bar.StructuralType = b[0] == 2 ? IRobotObjectStructuralType.I_OST_BAR_BEAM : IRobotObjectStructuralType.I_OST_BAR_COLUMN;
            }
            ((RobotBar)s.Bars.Get(2)).SetLabel(IRobotLabelType.I_LT_BAR_RELEASES, "Hinge");

            // Contour 4 runs from x 0 to 5 and y 1 to 5. Contour 5, from x 1 to 2 and y 2 to 3,
            // lies inside it and becomes its hosted hole, which the export shows as a single hole
            // in the slab.
            CreateContour(s, 4, 0, 1, 5, 5);
            CreateContour(s, 5, 1, 2, 2, 3);
            var slab = (RobotObjObject)s.Objects.Get(4);
            slab.Main.Attribs.Meshed = 1;
            slab.StructuralType = IRobotObjectStructuralType.I_OST_Meshed;
            slab.SetLabel(IRobotLabelType.I_LT_PANEL_THICKNESS, "TH20");
            slab.SetLabel(IRobotLabelType.I_LT_SUPPORT, "Area");
            ((RobotObjEdge)slab.Main.Edges.Get(1)).SetLabel(IRobotLabelType.I_LT_SUPPORT, "Line");
            RobotSelection hosted = slab.GetHostedObjects();
            hosted.AddOne(5);
            slab.SetHostedObjects(hosted);

            s.Cases.CreateSimple(1, "DL", IRobotCaseNature.I_CN_PERMANENT, IRobotCaseAnalizeType.I_CAT_STATIC_LINEAR);
            s.Cases.CreateSimple(2, "LL", IRobotCaseNature.I_CN_EXPLOATATION, IRobotCaseAnalizeType.I_CAT_STATIC_LINEAR);
            // Combination 3 applies factor 1.35 to case 1 and 1.5 to case 2. The factors are
            // exported in that order.
            RobotCaseCombination comb = s.Cases.CreateCombination(3, "ULS", IRobotCombinationType.I_CBT_ULS, IRobotCaseNature.I_CN_PERMANENT, IRobotCaseAnalizeType.I_CAT_COMB);
            comb.CaseFactors.New(1, 1.35);
            comb.CaseFactors.New(2, 1.5);
            // Concentrated force of -10000 at relative distance 0.5 on beam 2. The beam runs from
            // (0,0,3) to (5,0,3), so the exported point load sits on a node at (2.5, 0, 3).
            Record(s, 1, IRobotLoadRecordType.I_LRT_BAR_FORCE_CONCENTRATED, 2,
                (ENodalLoad.I_BL_FZ_VALUE, -10000), (ENodalLoad.I_BL_REL_DISTANCE, 1), (ENodalLoad.I_BL_DISTANCE, 0.5));
            // Trapezoidal load on beam 2 from -3000 to -5000, exported as a line load with Fz1
            // -3000 and Fz2 -5000.
            Record(s, 2, IRobotLoadRecordType.I_LRT_BAR_TRAPEZOIDALE, 2, (ELinearLoad.I_LL_REL_DISTANCE, 1),
                (ELinearLoad.I_LL_END_LOAD_S, -3000), (ELinearLoad.I_LL_REL_DIST_B, 0), (ELinearLoad.I_LL_VALUE_S, -5000), (ELinearLoad.I_LL_REL_DIST_A, 1));
            // Uniform load of -2000 on object 4, the slab. It is exported as an area load hosted
            // by the slab, with an id that starts "lo:s4:t".
            Record(s, 2, IRobotLoadRecordType.I_LRT_UNIFORM, 4, (EArealLoad.I_LL_GLOBAL_FORCE_Z_V, -2000));

            // Base level 0 and one storey at 3 give the two exported level elevations 0 and 3.
            s.Storeys.BaseLevel = 0;
            s.Storeys.Create2("Level 1", 3);
            return app;
        }

        /// <summary>
        /// A rectangle at height 3 with its corners in order around the edge. Points are set from
        /// index 1.
        /// </summary>
        static void CreateContour(IRobotStructure s, int number, double x1, double y1, double x2, double y2)
        {
            var points = (RobotPointsArray)new RobotComponentFactory().Create(IRobotComponentType.I_CT_POINTS_ARRAY);
            points.SetSize(4);
            points.Set(1, x1, y1, 3);
            points.Set(2, x2, y1, 3);
            points.Set(3, x2, y2, 3);
            points.Set(4, x1, y2, 3);
            s.Objects.CreateContour(number, points);
        }

        /// <summary>
        /// Adds one load record of the given type on one element to a simple case. Each tuple sets
        /// one slot, taking the enum's numeric value as the Int16 slot number the record expects.
        /// </summary>
        static void Record(IRobotStructure s, int caseNumber, IRobotLoadRecordType type, int element, params (Enum slot, double value)[] values)
        {
            RobotLoadRecordMngr records = ((RobotSimpleCase)s.Cases.Get(caseNumber)).Records;
            // New returns the index of the new record, and Get fetches that record so its values
            // can be set.
            IRobotLoadRecord record = records.Get(records.New(type));
            record.Objects.AddOne(element);
            foreach (var v in values)
                record.SetValue(Convert.ToInt16(v.slot), v.value);
        }

        static Model Export(RobotApplication app) => new SMXExporter(app, new DummyObserver()).ExportToSmx();

        static ETransferResult Import(Model smx, RobotApplication app)
        {
            // The using block disposes the importer right after the import, including when the
            // import throws.
            using (var importer = new SMXImporter(smx, app, new DummyObserver()))
                return importer.ImportFromSMX(true);
        }

        static RobotBar Bar(RobotApplication app, int number) => (RobotBar)app.Project.Structure.Bars.Get(number);

        [Fact]
        public void ExportToSmx_exports_the_whole_project_with_robot_ids()
        {
            SMXModel d = Export(SampleProject()).Data;

            Assert.Equal(new[] { "n:1", "n:2", "n:3", "n:4" }, d.Nodes.Select(Id).Where(i => i != null).OrderBy(i => i));
            Bar beam = d.Bars.Single(b => Id(b) == "2");
            var beamSection = (SectionParam)d.SectionsById[beam.SectionId];
            Assert.Equal(SectionType.IShape, beamSection.SectionType);
            // Full rectangle 0.3 by 0.15 minus the two voids beside the web, each (0.15 - 0.007)
            // wide and (0.3 - 2 × 0.01) high: 0.045 - 0.04004 = 0.00496, compared to 9 decimal
            // places.
            Assert.Equal(0.3 * 0.15 - 0.143 * 0.28, beamSection.Characteristics.A, 9);
            // The column section, taken by name from the section database, is exported as a
            // database section and not a parametric one.
            Assert.Equal("IPE 200", Assert.IsType<SectionDB>(d.SectionsById[d.Bars.Single(b => Id(b) == "1").SectionId]).ROName);
            Assert.Equal("S235", d.MaterialsById[beam.MaterialId].Name);
            Assert.Equal(new long[] { 0, 0, 0, 0, 1, 0 }, beam.EndReleases);
            Panel slab = d.Panels.Single();
            Assert.Equal("4", Id(slab));
            Assert.Single(slab.Holes);
            Assert.Equal(0.2, d.PanelSectionsById[slab.PanelSectionId].Thickness);
            Assert.Equal(new[] { "ps:1", "ps:4" }, d.PointSupports.Select(Id).OrderBy(i => i));
            Assert.Equal("ls:4:1", Id(d.LineSupports.Single()));
            Assert.Equal("as:4", Id(d.AreaSupports.Single()));
            // Only the two simple cases are exported as load cases. The combination goes to
            // LoadCombinations.
            Assert.Equal(new[] { "lca:1", "lca:2" }, d.LoadCases.Select(Id));
            Assert.Equal(new[] { 1.35, 1.5 }, d.LoadCombinations.Single().Components.Select(c => c.Coefficient));
            PointLoad point = d.Loads.OfType<PointLoad>().Single();
            Assert.Equal(-10000, point.Fz);
            Assert.Equal(new Point3D(2.5, 0, 3), SMXModel.Node2Point3D(d.NodesById[point.Node]));
            LineLoad line = d.Loads.OfType<LineLoad>().Single();
            Assert.Equal(new[] { -3000.0, -5000.0 }, new[] { line.Fz1, line.Fz2 });
            Assert.Equal(slab.Id, d.Loads.OfType<AreaLoad>().Single().HostId);
            Assert.StartsWith("lo:s4:t", Id(d.Loads.OfType<AreaLoad>().Single()));
            Assert.Equal(new[] { 0.0, 3.0 }, d.Levels.Select(l => l.Elevation));
        }

        [Fact]
        public void ExportToSmx_of_a_selection_exports_the_selected_elements()
        {
            // Exported with two lists of numbers. The result must be marked as a selection and
            // hold only bar 1 and no panel.
            Model smx = new SMXExporter(SampleProject(), new DummyObserver()).ExportToSmx(new List<long> { 1, 2 }, new List<long> { 1 });

            Assert.True(smx.Data.Selection);
            Assert.Equal("1", Id(smx.Data.Bars.Single()));
            Assert.Empty(smx.Data.Panels);
        }

        [Fact]
        public void ImportFromSMX_into_an_empty_project_builds_the_structure()
        {
            var app = new RobotApplication();
            Assert.Equal(ETransferResult.Okay, Import(Export(SampleProject()), app));

            IRobotStructure s = app.Project.Structure;
            Assert.Equal(3, s.Bars.GetAll().Count);
            Assert.Equal(6, s.Nodes.GetAll().Count); // the frame's and the ends of the line support
            Assert.Equal("I 300x150", Bar(app, 2).GetLabelName(IRobotLabelType.I_LT_BAR_SECTION));
            // The database section "IPE 200" is expected to come back named without the space.
            Assert.Equal("IPE200", Bar(app, 1).GetLabelName(IRobotLabelType.I_LT_BAR_SECTION));
            Assert.Equal(1, ((RobotBarReleaseData)Bar(app, 2).GetLabel(IRobotLabelType.I_LT_BAR_RELEASES).Data).EndNode.RY);
            IRobotCollection objects = s.Objects.GetAll();
            var slab = Enumerable.Range(1, objects.Count).Select(i => (RobotObjObject)objects.Get(i)).Single(o => o.Main.Attribs.Meshed == 1);
            Assert.Equal(0.2, ((RobotThicknessData)slab.GetLabel(IRobotLabelType.I_LT_PANEL_THICKNESS).Data).Thickness);
            Assert.Equal(1, slab.GetHostedObjects().Count);
            Assert.Equal(1, ((RobotNodeSupportData)((RobotNode)s.Nodes.Get(1)).GetLabel(IRobotLabelType.I_LT_SUPPORT).Data).RZ);
            Assert.Equal(3, s.Cases.GetAll().Count);
            // Case 1 has one record, the concentrated force. Case 2 has two, the trapezoidal load
            // and the slab's uniform load.
            Assert.Equal(new[] { 1, 2 }, new[] { 1, 2 }.Select(c => ((RobotSimpleCase)s.Cases.Get(c)).Records.Count));
        }

        [Fact]
        public void ImportFromSMX_gives_a_concrete_T_beam_its_flange_and_web_widths()
        {
            Model smx = Export(SampleProject());
            var section = (SectionParam)smx.Data.SectionsById[smx.Data.Bars.Single(b => Id(b) == "2").SectionId];
            section.SectionType = SectionType.TSection;
            section.MaterialType = MaterialType.C;
            // For the T-section: total width b 0.8, height h 0.7, and flange overhangs l1 and l2
            // of 0.25 each.
            section.Dimensions = new SectionParamDimensions { h = 0.7, b = 0.8, h1 = 0.5, l1 = 0.25, l2 = 0.25 };
            var app = new RobotApplication();
            Import(smx, app);

            var tBeam = (RobotBarSectionData)Bar(app, 2).GetLabel(IRobotLabelType.I_LT_BAR_SECTION).Data;
            // The flange width is b, 0.8, and the web width is b - l1 - l2 = 0.8 - 0.25 - 0.25 =
            // 0.3. Both are rounded to 9 decimals before comparing.
            Assert.Equal(new[] { 0.8, 0.3 }, new[] { IRobotBarSectionConcreteDataValue.I_BSCDV_BF, IRobotBarSectionConcreteDataValue.I_BSCDV_B }.Select(v => Math.Round(tBeam.Concrete.GetValue(v), 9)));
        }

        [Fact]
        public void Export_of_an_imported_project_gives_the_same_elements()
        {
            RobotApplication project = SampleProject();
            // Adds a uniform bar load and a free 3D line load from (10,0,0) to (10,5,0), so the
            // round trip also covers these two record types.
            Record(project.Project.Structure, 1, IRobotLoadRecordType.I_LRT_BAR_UNIFORM, 1, (ELinearLoad.I_LL_VALUE_S, -1000));
            RobotLoadRecordMngr records = ((RobotSimpleCase)project.Project.Structure.Cases.Get(1)).Records;
            var freeLineLoad = (RobotLoadRecordLinear3D)records.Get(records.New(IRobotLoadRecordType.I_LRT_LINEAR_3D));
            freeLineLoad.SetPoint(1, 10, 0, 0);
            freeLineLoad.SetPoint(2, 10, 5, 0);
            freeLineLoad.SetValue((short)ELinearFieldLoad.I_LL_FORCE_Z_FIRST, -1000);
            Model first = Export(project);
            var app = new RobotApplication();
            Import(first, app);
            Model second = Export(app);

            Assert.Equal(Summary(first), Summary(second));
        }

        /// <summary>
        /// Builds a comparable text from node coordinates, bar section and material names, panel
        /// holes and thickness, support counts, case and combination names, and load type names.
        /// Panels and case names are not sorted, so their order must survive the round trip as
        /// well.
        /// </summary>
        static string Summary(Model m)
        {
            SMXModel d = m.Data;
            return string.Join("|", new IEnumerable<object>[]
            {
                d.Nodes.Select(n => n.X + "," + n.Y + "," + n.Z).OrderBy(t => t),
                d.Bars.Select(b => d.SectionsById[b.SectionId].Name + "/" + d.MaterialsById[b.MaterialId].Name).OrderBy(t => t),
                d.Panels.Select(p => p.Holes.Count + "/" + d.PanelSectionsById[p.PanelSectionId].Thickness),
                new object[] { d.PointSupports.Count, d.LineSupports.Count, d.AreaSupports.Count },
                d.LoadCases.Select(c => c.Name).Concat(d.LoadCombinations.Select(c => c.Name)),
                d.Loads.Select(l => l.GetType().Name).OrderBy(t => t),
            }.Select(part => string.Join(" ", part)));
        }

        [Fact]
        public void ImportFromSMX_updates_a_project_with_inserts_updates_and_deletes()
        {
            var app = new RobotApplication();
            Import(Export(SampleProject()), app);
            Model changed = Export(app);
            SMXModel d = changed.Data;
            // Node (5,0,3) is the beam's end and the top of column 3. Moving it to x 6 must move
            // both bars' shared node in the project.
            Node moved = d.Nodes.Single(n => n.X == 5 && n.Y == 0 && n.Z == 3);
            moved.X = 6;
            d.Bars.Remove(d.Bars.Single(b => Id(b) == "1"));
            var section = new SectionParam { Name = "I 400x180", SectionType = SectionType.IShape, MaterialType = MaterialType.S235 };
            section.Dimensions.h = 0.4;
            section.Dimensions.b = 0.18;
            d.Sections.Add(section);
            d.Bars.Single(b => Id(b) == "2").SectionId = section.Id;
            // A point load on a new free node at (10,10,0) in the first load case. It is expected
            // as the second record of case 1, with X coordinate 10.
            d.Loads.Add(new PointLoad { Node = d.EnsureNode(new Point3D(10, 10, 0)).Id, Fz = -7000, LoadCaseId = d.LoadCases.First().Id });
            d.Panels.Single().Holes.Clear();
            // Level 1 moves to elevation 4, and B at 3 and C at 8 are added. Storeys are expected
            // in elevation order: B, Level 1, C.
            d.Levels.Single(l => l.Name == "Level 1").Elevation = 4;
            d.Levels.Add(new Level { Name = "B", Elevation = 3, BuildingStory = true });
            d.Levels.Add(new Level { Name = "C", Elevation = 8, BuildingStory = true });

            Assert.Equal(ETransferResult.Okay, Import(changed, app));

            IRobotStructure s = app.Project.Structure;
            Assert.Null(s.Bars.Get(1));
            Assert.Equal("I 400x180", Bar(app, 2).GetLabelName(IRobotLabelType.I_LT_BAR_SECTION));
            RobotNode end = (RobotNode)s.Nodes.Get(Bar(app, 2).EndNode);
            Assert.Equal(new[] { 6.0, 0, 3 }, new[] { end.X, end.Y, end.Z });
            // Bar 3 must still start at the moved node, so the move updates the node and does not
            // create a new one.
            Assert.Equal(end.Number, Bar(app, 3).StartNode);
            Assert.Equal(3, s.Nodes.GetAll().Count);
            RobotLoadRecordMngr records = ((RobotSimpleCase)s.Cases.Get(1)).Records;
            Assert.Equal(2, records.Count);
            Assert.Equal(10, records.Get(2).GetValue((short)ENodalLoad.I_IL_COORD_X));
            Assert.Equal(new[] { "B", "Level 1", "C" }, Enumerable.Range(1, s.Storeys.Count).Select(i => s.Storeys.Get(i).Name));
            IRobotCollection objects = s.Objects.GetAll();
            // The holes were cleared in the SMX model, so the slab must end up with no hosted
            // objects.
            Assert.Equal(0, Enumerable.Range(1, objects.Count).Select(i => (RobotObjObject)objects.Get(i)).Single(o => o.Main.Attribs.Meshed == 1).GetHostedObjects().Count);
        }

        [Fact]
        public void Reset_removes_the_embedded_SMX_data()
        {
            var app = new RobotApplication();
            Import(Export(SampleProject()), app);
            var reset = new SMXReset(app, new DummyObserver());
            // After an import the project must hold embedded SMX data, readable back as a non-null
            // value.
            Assert.True(reset.IsEmbededSMXData());
            Assert.NotNull(reset.GetEmbededSmxFromParams());

            reset.RemoveEmbededSMXData();

            Assert.False(reset.IsEmbededSMXData());
            Assert.Null(reset.GetEmbededSmxFromParams());
        }
    }
}
