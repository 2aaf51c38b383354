/*
 * Round-trips structural models between Revit documents and the SMX schema, checked with xUnit.
 * Helpers open the bundled frame model or a new document from a template. They export a document
 * to an SMX `Model`, or import a `Model` into a document inside a transaction. The tests check
 * export counts, selection export, import into an empty document, and updating a document from an
 * edited model. They also check reading and resetting the embedded model, and that export, import,
 * export keeps the same bars, panel and element counts.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.SMX.Core;
using Xunit;
using Schema = Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.RvtNewAM.Tests
{
    public class CadSideTests
    {
        /// <summary>
        /// One static application serves every test, and each helper call opens a fresh document
        /// from it.
        /// </summary>
        private static readonly Autodesk.Revit.ApplicationServices.Application App = new Autodesk.Revit.ApplicationServices.Application();

        /// <summary>
        /// Model files are resolved under a "Models" folder beside the test binaries.
        /// </summary>
        private static string ModelPath(string name) => Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Models", name);

        private static Document Frame() => App.OpenDocumentFile(ModelPath("frame.xml"));

        private static Document Empty() => App.NewProjectDocument(ModelPath("template.xml"));

        /// <summary>
        /// The exporter is disposed once `ExportToSmx` returns, and only the returned `Model` is
        /// kept.
        /// </summary>
        private static Model Export(Document doc)
        {
            using (var exporter = new SMXExporter(doc, new DummyObserver()))
                return exporter.ExportToSmx();
        }

        /// <summary>
        /// The importer changes the document, so it runs between `Start` and `Commit`. If
        /// `ImportFromSMX` throws, the transaction is disposed without being committed.
        /// </summary>
        private static ETransferResult Import(Model model, Document doc)
        {
            using (var t = new Transaction(doc, "import"))
            {
                t.Start();
                ETransferResult result = new SMXImporter(model, doc, new DummyObserver()).ImportFromSMX();
                t.Commit();
                return result;
            }
        }

        /// <summary>
        /// Collects every element of class `T` in the document and returns them as a list.
        /// </summary>
        private static List<T> All<T>(Document doc) where T : Element => new FilteredElementCollector(doc).OfClass(typeof(T)).Cast<T>().ToList();

        [Fact]
        public void ExportsTheWholeDocument()
        {
            // The expected counts are those of the frame.xml sample.
            Schema.SMXModel smx = Export(Frame()).Data;
            Assert.Equal(2, smx.Levels.Count);
            Assert.Equal(7, smx.Bars.Count);
            Assert.Single(smx.Panels);
            Assert.Single(smx.Panels[0].Holes);
            Assert.Equal(2, smx.PointSupports.Count);
            Assert.Single(smx.LineSupports);
            Assert.Single(smx.AreaSupports);
            Assert.Equal(2, smx.LoadCases.Count);
            Assert.Equal(2, smx.LoadCombinations.Single().Components.Count);
            Assert.Equal(3, smx.Loads.Count);
            Assert.Single(smx.RigidLinks);
            // `GetSmxRevitId` reads back the Revit element id carried on the exported bar, here 44
            // for "Beam 44".
            Assert.Equal(44L, RevitExternalSmxParams.GetSmxRevitId(smx.Bars.Single(b => b.Name == "Beam 44")));
        }

        [Fact]
        public void ExportsASelection()
        {
            // Only ids 44 and 70 are exported. The result holds one bar with id 44, one load and
            // no panel, and is flagged as a selection.
            var selection = new List<ElementId> { new ElementId(44), new ElementId(70) };
            using (var exporter = new SMXExporter(Frame(), new DummyObserver()))
            {
                Schema.SMXModel smx = exporter.ExportToSmx(selection, false).Data;
                Assert.True(smx.Selection);
                Assert.Equal(44L, RevitExternalSmxParams.GetSmxRevitId(smx.Bars.Single()));
                Assert.Single(smx.Loads);
                Assert.Empty(smx.Panels);
            }
        }

        [Fact]
        public void ImportsIntoAnEmptyDocument()
        {
            Document doc = Empty();
            Assert.Equal(ETransferResult.Success, Import(Export(Frame()), doc));
            Assert.Equal(2, All<Level>(doc).Count);
            Assert.Equal(7, All<AnalyticalMember>(doc).Count);
            Assert.Single(All<AnalyticalPanel>(doc));
            Assert.Single(All<AnalyticalOpening>(doc));
            // There are four boundary conditions because the export held 2 point, 1 line and 1
            // area support (2 + 1 + 1).
            Assert.Equal(4, All<BoundaryConditions>(doc).Count);
            Assert.Equal(new[] { "DL1", "LL1" }, All<LoadCase>(doc).Select(c => c.Name).OrderBy(n => n));
            Assert.Equal(2, All<LoadCombination>(doc).Single().GetComponents().Count);
            Assert.Equal(3, All<LoadBase>(doc).Count);
            Assert.Single(All<AnalyticalLink>(doc));
            // The beam is found by its end points in Revit internal units, with a tolerance of
            // 1e-6.
            AnalyticalMember beam = All<AnalyticalMember>(doc).Single(m => m.GetCurve().GetEndPoint(0).IsAlmostEqualTo(new XYZ(0, 0, 10), 1e-6)
                && m.GetCurve().GetEndPoint(1).IsAlmostEqualTo(new XYZ(20, 0, 10), 1e-6));
            Assert.Equal("IPE 200", doc.GetElement(beam.SectionTypeId).Name);
            Assert.True(beam.GetReleaseConditions()[1].Mz);
            // The third argument is a precision of 6 decimal places, not a tolerance.
            Assert.Equal(-1000, All<PointLoad>(doc).Single().ForceVector.Z, 6);
            // A successful import also stores the SMX data in the document.
            Assert.True(new SMXReset(doc, null).IsEmbededSMXData());
        }

        [Fact]
        public void UpdatesADocumentFromAChangedModel()
        {
            Document doc = Empty();
            Import(Export(Frame()), doc);
            // The document is exported again, so every bar carries the Revit id of the element
            // created by the first import.
            Model changed = Export(doc);
            Schema.SMXModel smx = changed.Data;
            // This picks the one bar whose two nodes both lie at X > 7 and moves its end node to Y
            // = 6.0.
            Schema.Bar free = smx.Bars.Single(b => smx.NodesById[b.StartNode].X > 7 && smx.NodesById[b.EndNode].X > 7);
            smx.NodesById[free.EndNode].Y = 6.0;
            // `Point` rounds to three decimals, so this string match finds the bar starting at
            // (6.096, 4.572, 0).
            Schema.Bar deleted = smx.Bars.Single(b => Point(smx, b.StartNode) == "(6.096 4.572 0)");
            smx.Bars.Remove(deleted);
            // `HostId` is set before `Node` because the next line looks up the host bar's end node
            // through it.
            var load = new Schema.PointLoad { LoadCaseId = smx.LoadCases.First().Id, HostId = smx.Bars.First(b => b.StructuralType == Schema.BarStructuralType.Column).Id, Fx = 3048 };
            load.Node = smx.Bars.First(b => b.Id == load.HostId).EndNode;
            smx.Loads.Add(load);
            // The member count is taken before the import so that exactly one deletion can be
            // checked.
            int members = All<AnalyticalMember>(doc).Count;

            // The edited model goes through XML and back before import, so serialization is tested
            // as well.
            Assert.Equal(ETransferResult.Success, Import(Model.ImportFromXmlString(changed.ExportToXmlString()), doc));
            Assert.Equal(members - 1, All<AnalyticalMember>(doc).Count);
            Assert.Null(doc.GetElement(new ElementId(RevitExternalSmxParams.GetSmxRevitId(deleted).Value)));
            var moved = (AnalyticalMember)doc.GetElement(new ElementId(RevitExternalSmxParams.GetSmxRevitId(free).Value));
            // SMX lengths are in metres: 6.0 / 0.3048 ≈ 19.685 in Revit's feet.
            Assert.Equal(6.0 / 0.3048, moved.GetCurve().GetEndPoint(1).Y, 6);
            // The added force of 3048 becomes 3048 / 0.3048 = 10000 in Revit's internal units.
            Assert.Equal(10000, All<PointLoad>(doc).Single(p => p.ForceVector.X != 0).ForceVector.X, 6);
        }

        [Fact]
        public void ReadsAndResetsTheEmbeddedModel()
        {
            Document doc = Empty();
            Import(Export(Frame()), doc);
            // `EmbededModelSMX` reads the model that the import stored in the document, not a new
            // export.
            Model embedded = new SMXExporter(doc, new DummyObserver()).EmbededModelSMX;
            Assert.Equal(3, RevitExternalSmxParams.GetSmxRevitVector(embedded.Data).Count);
            // Each embedded bar's stored id must resolve to an `AnalyticalMember` in the document.
            Assert.All(embedded.Data.Bars, b => Assert.IsType<AnalyticalMember>(doc.GetElement(new ElementId(RevitExternalSmxParams.GetSmxRevitId(b).Value))));

            var reset = new SMXReset(doc, null);
            // Removing the embedded data changes the document, so calling it outside a transaction
            // throws.
            Assert.Throws<Autodesk.Revit.Exceptions.ModificationOutsideTransactionException>(() => reset.RemoveEmbededSMXData());
            using (var t = new Transaction(doc, "reset"))
            {
                t.Start();
                reset.RemoveEmbededSMXData();
                t.Commit();
            }
            Assert.False(reset.IsEmbededSMXData());
        }

        [Fact]
        public void ExportImportExportGivesTheSameElements()
        {
            // The first export comes from the sample, and the second from a copy imported into an
            // empty document.
            Schema.SMXModel first = Export(Frame()).Data;
            Document doc = Empty();
            Import(Export(Frame()), doc);
            Schema.SMXModel second = Export(doc).Data;
            // Each bar becomes "start-end section", and the strings are sorted so that bar order
            // doesn't affect the comparison.
            string Bars(Schema.SMXModel m) => string.Join(";", m.Bars.Select(b => Point(m, b.StartNode) + "-" + Point(m, b.EndNode) + " " + m.SectionsById[b.SectionId].Name).OrderBy(x => x));
            Assert.Equal(Bars(first), Bars(second));
            // Panel face nodes are compared in order, so the import has to keep the outline's node
            // sequence.
            Assert.Equal(first.Panels.Single().Faces.Single().Nodes.Select(n => Point(first, n)), second.Panels.Single().Faces.Single().Nodes.Select(n => Point(second, n)));
            Assert.Equal(first.Panels.Single().Holes.Count, second.Panels.Single().Holes.Count);
            Assert.Equal(new[] { first.PointSupports.Count, first.LineSupports.Count, first.AreaSupports.Count, first.Loads.Count, first.RigidLinks.Count },
                new[] { second.PointSupports.Count, second.LineSupports.Count, second.AreaSupports.Count, second.Loads.Count, second.RigidLinks.Count });
        }

        /// <summary>
        /// Formats a node with the invariant culture and at most three decimals, with trailing
        /// zeros dropped, so zero prints as "0".
        /// </summary>
        private static string Point(Schema.SMXModel m, long node) =>
            string.Format(System.Globalization.CultureInfo.InvariantCulture, "({0:0.###} {1:0.###} {2:0.###})", m.NodesById[node].X, m.NodesById[node].Y, m.NodesById[node].Z);
    }
}
