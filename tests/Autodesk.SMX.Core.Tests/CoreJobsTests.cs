/*
 * Tests for the SMX core: saving and loading a model as a plain or encrypted file, checking a
 * saved file against the schema, the transfer planner, the validator, cutting a model down to its
 * selection, the spatial box query and the model hash. Most tests build their models with
 * SampleModel or AddBar, which put bars on the x axis and can tag them with a RevitId attribute.
 * Collector takes the observer's place so a test can inspect the validator's messages. Each file
 * test writes to its own file from Path.GetTempFileName.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Media.Media3D;
using System.Xml.Schema;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Autodesk.SMX.Tools.Analyzer;
using Autodesk.SMX.Tools.Compare;
using Autodesk.SMX.Tools.Validation;
using Xunit;

namespace Autodesk.SMX.Core.Tests
{
    public class CoreJobsTests
    {
        /// <summary>
        /// Observer that stores every message it gets and answers yes to every continue and
        /// confirmation question, so a run never stops early.
        /// </summary>
        class Collector : IObserver
        {
            public List<Message> Messages = new List<Message>();
            public void Message(Message message) { Messages.Add(message); }
            public bool ShouldContinue() { return true; }
            public bool Confirm(ObserverConfirmationDesc confirmation) { return true; }
        }

        /// <summary>
        /// Puts a bar on the x axis, with y and z at zero, from x1 to x2. The RevitId attribute is
        /// set only when revitId is given, and the planner matches bars on that attribute.
        /// </summary>
        static Bar AddBar(Model model, double x1, double x2, string revitId = null)
        {
            Bar bar = model.Data.AddBar(new Point3D(x1, 0, 0), new Point3D(x2, 0, 0));
            if (revitId != null) ExternalParameters.SetSmxAttribute(bar, "RevitId", revitId);
            return bar;
        }

        /// <summary>
        /// One steel beam from x 0 to 5 with a 0.2 by 0.3 rectangular section, a 5 by 4 slab, a
        /// support at the beam's start that fixes the three translations and frees the three
        /// rotations, and a dead load case with a -1000.5 point load at the beam's end. The
        /// selection holds RevitId "100", so the selection is also saved and loaded.
        /// </summary>
        static Model SampleModel()
        {
            var model = new Model();
            var material = new Material { Name = "S235", MaterialType = MaterialType.Steel, E = 2.1e11 };
            model.Data.Materials.Add(material);
            var section = new SectionParam { Name = "R 20x30", SectionType = SectionType.Rectangular };
            section.Dimensions.h = 0.3;
            section.Dimensions.b = 0.2;
            model.Data.Sections.Add(section);
            Bar bar = AddBar(model, 0, 5, "100");
            bar.SectionId = section.Id;
            bar.MaterialId = material.Id;
            bar.StructuralType = BarStructuralType.Beam;
            Panel panel = model.Data.AddPanel(new Contour3D(new[] { new Point3D(0, 0, 0), new Point3D(5, 0, 0), new Point3D(5, 4, 0), new Point3D(0, 4, 0) }));
            panel.StructuralType = PanelStructuralType.Slab;
            var supportType = model.Data.EnsurePointSupportType(BoundaryConditionsDegreesOfFreedom.Fixed, BoundaryConditionsDegreesOfFreedom.Fixed,
                BoundaryConditionsDegreesOfFreedom.Fixed, BoundaryConditionsDegreesOfFreedom.Free, BoundaryConditionsDegreesOfFreedom.Free,
                BoundaryConditionsDegreesOfFreedom.Free, 0, 0, 0, 0, 0, 0);
            model.Data.AddPointSupport(supportType.Id, bar.StartNode);
            var loadCase = new LoadCase { Name = "G", Nature = LoadCaseNature.DEAD };
            model.Data.LoadCases.Add(loadCase);
            model.Data.Loads.Add(new PointLoad { LoadCaseId = loadCase.Id, Node = bar.EndNode, Fz = -1000.5 });
            model.SetSelection("RevitId", new[] { "100" });
            return model;
        }

        [Fact]
        public void SavedModelReadsBackEqual()
        {
            Model model = SampleModel();
            string file = Path.GetTempFileName();
            model.SaveAs(file);
            Model loaded = Model.Load(file);
            // The two XML exports are compared as whole strings, so any element or value that does
            // not survive the round trip makes this test fail.
            Assert.Equal(model.ExportToXmlString(), loaded.ExportToXmlString());
            // SampleModel sets the panel to Slab, but the loaded panel is expected to be Floor.
            Assert.Equal(PanelStructuralType.Floor, loaded.Data.Panels[0].StructuralType);
            Assert.Equal(new[] { "100" }, loaded.GetSelection("RevitId"));
        }

        [Fact]
        public void EncryptedModelReadsBackOnlyWithItsPassPhrase()
        {
            Model model = SampleModel();
            string file = Path.GetTempFileName();
            model.SaveAsEncrypted(file, "secret");
            Assert.Equal(model.ExportToXmlString(), Model.LoadEncrypted(file, "secret").ExportToXmlString());
            // The same file opened with any other pass phrase must throw. The test accepts any
            // exception type.
            Assert.ThrowsAny<Exception>(() => Model.LoadEncrypted(file, "wrong"));
        }

        [Fact]
        public void FileBreakingTheSchemaIsRefused()
        {
            string file = Path.GetTempFileName();
            SampleModel().SaveAs(file);
            Assert.True(Model.ValidateSmxFileFormat(file));
            // Puts a non-numeric value in the first node's X coordinate. The file stays
            // well-formed XML but breaks the schema, so validation throws instead of returning
            // false.
            File.WriteAllText(file, File.ReadAllText(file).Replace("<Node Id=\"1\" X=\"0\"", "<Node Id=\"1\" X=\"zero\""));
            Assert.Throws<XmlSchemaValidationException>(() => Model.ValidateSmxFileFormat(file));
        }

        [Fact]
        public void PlannerGivesInsertsUpdatesAndDeletes()
        {
            var baseModel = new Model();
            Bar kept = AddBar(baseModel, 0, 1, "1");
            Bar removed = AddBar(baseModel, 1, 2, "2");
            var incoming = new Model();
            incoming.Data.ForeignIdName = "RobotId";
            Bar changed = AddBar(incoming, 0, 1.5, "1");
            Bar added = AddBar(incoming, 5, 6);
            // The selection covers RevitIds "1" and "2". Bar "2" is in the selection but has no
            // counterpart in incoming, which is what allows the planner to delete it.
            incoming.SetSelection("RevitId", new[] { "1", "2" });

            // Matched by RevitId: base "1" and incoming "1" (now ending at x 1.5) give an update,
            // incoming bar with no id gives an insert, and base "2" gives a delete. That makes
            // three bar actions in all.
            TransferPlan plan = new TransferPlanner(baseModel, incoming, null, "RevitId", new DummyObserver()).CreatePlan();

            var bars = plan.Actions.Where(a => a.AffectedTable == ETable.Bars).ToList();
            Assert.Equal(3, bars.Count);
            var update = bars.Single(a => a.Kind == TransferAction.ActionKind.update);
            Assert.Equal(new[] { kept.Id }, update.BaseSmxIds);
            Assert.Equal(new[] { changed.Id }, update.IncomingSmxIds);
            Assert.Equal(new[] { added.Id }, bars.Single(a => a.Kind == TransferAction.ActionKind.insert).IncomingSmxIds);
            Assert.Equal(new[] { removed.Id }, bars.Single(a => a.Kind == TransferAction.ActionKind.delete).BaseSmxIds);
        }

        [Fact]
        public void ValidatorReportsUnsupportedAndEmptyModels()
        {
            var unsupported = new Model();
            AddBar(unsupported, 0, 1);
            var observer = new Collector();
            // A model with only a bare bar, with no section, material or support, must produce an
            // UnsupportedStructure error.
            new Validator(unsupported, observer).RunValidation();
            Assert.Contains(observer.Messages.OfType<ValidatorMessage>(),
                m => m.Message == ValidatorMessage.Messages.UnsupportedStructure && m.Type == Message.MessageType.Error);

            observer = new Collector();
            new Validator(new Model(), observer).RunValidation();
            Assert.Contains(observer.Messages.OfType<ValidatorMessage>(), m => m.Message == ValidatorMessage.Messages.NoAnalyticalModel);

            observer = new Collector();
            new Validator(SampleModel(), observer).RunValidation();
            // SampleModel's section has both h and b set, so no warning about a section without
            // properties may appear.
            Assert.DoesNotContain(observer.Messages.OfType<ValidatorMessage>(), m => m.Message == ValidatorMessage.Messages.SectionWithNoPropertiesIsAssignedForBar);
        }

        [Fact]
        public void ReducingToSelectionAddsSupportAtTheCut()
        {
            var model = new Model();
            Bar selected = AddBar(model, 0, 1, "1");
            selected.Selected = true;
            AddBar(model, 1, 2, "2");

            // Only bar "1" is selected. Removing bar "2" leaves the shared node at x 1 as a free
            // end, and a support is expected to be added there.
            ModelAnalyzer.ReduceModelToSelection(model.Data, true);

            Assert.Equal(new[] { selected.Id }, model.Data.Bars.Select(b => b.Id));
            PointSupport support = Assert.Single(model.Data.PointSupports);
            // The added support sits on that cut node at x 1, compared to 6 decimal places.
            Assert.Equal(1.0, model.Data.NodesById[support.Node].X, 6);
            Assert.Equal(BoundaryConditionOrigin.contourline, support.Origin);
        }

        [Fact]
        public void OctreeReturnsElementsInsideBox()
        {
            var model = new Model();
            for (int i = 0; i < 10; i++)
                for (int j = 0; j < 10; j++)
                    model.Data.EnsureNode(new Point3D(i, j, 0));

            // The box spans x 1.5 to 3.5, y 1.5 to 4.5 and z -1 to 1. On the 10 by 10 grid of
            // integer nodes, x can be 2 or 3 and y can be 2, 3 or 4, which gives 6 nodes.
            var inside = model.Data.GetElementsInBox<Node>(new Box3D(new Point3D(1.5, 1.5, -1), new Point3D(3.5, 4.5, 1))).ToList();

            Assert.Equal(6, inside.Count);
            Assert.All(inside, n => Assert.True(n.X >= 2 && n.X <= 3 && n.Y >= 2 && n.Y <= 4));
            // The query must not change the node list: all 100 grid nodes are still there.
            Assert.Equal(100, model.Data.Nodes.Count);

            model.Data.Nodes.Clear();
            // After Clear, even a box that covers the whole grid must return nothing, so the index
            // has to follow the cleared list.
            Assert.Empty(model.Data.GetElementsInBox<Node>(new Box3D(new Point3D(-1, -1, -1), new Point3D(10, 10, 1))));
        }

        [Fact]
        public void HashIgnoresDifferencesBelowItsRounding()
        {
            Func<double, Model> withNodeAt = x =>
            {
                var model = new Model();
                model.Data.Nodes.Add(new Node { X = x });
                return model;
            };
            // A difference in the seventh decimal place must give the same hash, while a
            // difference of 0.001 must give a different one.
            Assert.Equal(ModelHash.ComputeHash(withNodeAt(1.0000001)), ModelHash.ComputeHash(withNodeAt(1.0000002)));
            Assert.NotEqual(ModelHash.ComputeHash(withNodeAt(1.0000001)), ModelHash.ComputeHash(withNodeAt(1.001)));
        }
    }
}
