Imports System.Windows.Forms
Imports System.Xml.Linq

''' <summary>
''' The optional parts of a transfer (grids and levels, views, reinforcement, steel connections) from Host cad: the main
''' dialog opens the send or update options, the part is checked there, and the epilog carries it to the other host's
''' file. The dialogs are answered as in CadSmxTransferTests (its Cad runner is used).
''' </summary>
Public Class OptionalAspectsTests

    Public Sub New()
        NewSession.Begin()
    End Sub

    ''' <summary>Runs Host cad on a copy of OptionalAspectsTests.model.xml with the project; checks the given boxes of the options.</summary>
    Private Shared Function Cad(model As String, project As String, update As Boolean, ParamArray boxes As String()) As Autodesk.Revit.UI.Result
        Dim answer As Func(Of Form, Integer, Boolean) =
            Function(f, n)
                If f.GetType().Name = "RSAIntegrationCmdsSmx" Then
                    If n = 1 AndAlso update Then Click(f, "RadioButtonUpdate")
                    Click(f, If(n = 1, "ButtonOptions", "cmdOK"))
                    Return True
                End If
                If f.GetType().Name <> "SendOptionsSmx" AndAlso f.GetType().Name <> "UpdateOptionsSmx" Then Return False
                For Each box As CheckBox In AllControls(f).OfType(Of CheckBox)().Where(Function(c) c.Name.StartsWith("CheckBox") AndAlso c.Enabled)
                    box.Checked = boxes.Contains(box.Name)
                Next
                Click(f, "cmdOK")
                Return True
            End Function
        Return CadSmxTransferTests.Cad(model, project, {}, answer)
    End Function

    ''' <summary>Sends a copy of the model with the given options into a new project; returns (model, project).</summary>
    Private Shared Function Send(ParamArray boxes As String()) As String()
        Dim model As String = Copy("OptionalAspectsTests.model.xml")
        Dim project As String = TempFile("project.xml")
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, Cad(model, project, False, boxes))
        Return {model, project}
    End Function

    Private Shared Function Elements(model As String, [class] As String) As List(Of XElement)
        Return XDocument.Load(model).Root.Elements("Element").Where(Function(e) CStr(e.Attribute("class")) = [class]).ToList()
    End Function

    <Fact>
    Public Sub GridsAndLevelsBecomeTheProjectsAxesAndStoreysAndAxesComeBackAsGrids()
        Dim files = Send()
        Dim project As XDocument = XDocument.Load(files(1))
        Assert.Equal({"Level 2"}, project.Descendants("i").Where(Function(i) CStr(i.Attribute("t")) = "RobotStorey").Select(Function(i) CStr(i.Attribute("Name"))))
        Dim axes As XElement = project.Descendants("i").Single(Function(i) CStr(i.Attribute("t")) = "RobotStructuralAxisGridCartesian")
        Assert.Equal("Revit", CStr(axes.Attribute("Name")))
        Assert.Equal({"A", "B"}, axes.Element("X").Element("_labels").Elements().Select(Function(e) CStr(e.Attribute("v"))))
        Assert.Equal({"1", "2"}, axes.Element("Y").Element("_labels").Elements().Select(Function(e) CStr(e.Attribute("v"))))

        ' In the project an axis C is added 3 m beyond B; the update draws it as a grid across axes 1 to 2.
        axes.Element("X").Element("_sequences").Add(New XElement("i", New XAttribute("t", "RobotStructuralAxisSequence"), New XAttribute("Step", "3"), New XAttribute("Count", "1")))
        axes.Element("X").Element("_labels").Add(New XElement("e", New XAttribute("k", "3"), New XAttribute("v", "C")))
        project.Save(files(1))
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, Cad(files(0), files(1), True))
        Dim grids = Elements(files(0), "Grid")
        Assert.Equal({"A", "B", "1", "2", "C"}, grids.Select(Function(g) CStr(g.Attribute("name"))))
        Dim line = grids.Last().Element("Line")
        Assert.Equal(9.096 / 0.3048, Double.Parse(CStr(line.Attribute("p0")).Split(" "c)(0), Globalization.CultureInfo.InvariantCulture), 6)
        Assert.Equal("0", CStr(line.Attribute("p0")).Split(" "c)(1))
        Assert.Equal("15", CStr(line.Attribute("p1")).Split(" "c)(1))
    End Sub

    <Fact>
    Public Sub PlanViewsBecomeTheProjectsBackgrounds()
        Dim project As String = Send("CheckBoxViews")(1)
        ' The two plans (not the elevation) as drawings at their levels' heights.
        Dim backgrounds = CadSmxTransferTests.Items(project, "RobotBackground")
        Assert.Equal({"Level 1", "Level 2"}, backgrounds.Select(Function(b) CStr(b.Attribute("Name"))))
        Assert.Equal({"0", "3.048"}, backgrounds.Select(Function(b) CStr(b.Element("InsertParams").Attribute("PositionOnNormalAxis"))))
        Dim drawing As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(backgrounds(1).Attribute("Content"))))
        Assert.StartsWith("DRAWING Level 2 Meter", drawing)
    End Sub

    <Fact>
    Public Sub ConcreteMembersGetTheirDesignComponentsAndTheirReinforcementComesBack()
        Dim files = Send("CheckBoxReinforcement")
        ' Beam 45 (bar 6) carries the design's mark: it gets a beam design of its own in the project.
        Dim component = CadSmxTransferTests.Items(files(1), "RobotProjectComponent").Single()
        Assert.Equal("I_PCT_CBEAM", CStr(component.Attribute("Type")))
        Assert.Equal("6", component.Element("Data").Element("_numbers").Element("v").Value)

        ' The update hands that design to the extension, which writes it onto the beam.
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, Cad(files(0), files(1), True, "CheckBoxReinforcement"))
        Dim design = Elements(files(0), "AnalyticalMember").Single(Function(e) CStr(e.Attribute("id")) = "45").Element("Entity")
        Assert.Equal(CStr(component.Attribute("Name")), CStr(design.Element("Field").Attribute("value")))
    End Sub

    <Fact>
    Public Sub SteelConnectionsReachTheProjectAndComeBack()
        Dim files = Send("CheckBoxConnections")
        ' Connection 92 joins column 40 (bar 1) and beam 44 (bar 5) at the column's top (node 5).
        Dim connection = CadSmxTransferTests.Items(files(1), "RobotJointConnection").Single()
        Assert.Equal({"I_JCT_KNEE_BOLTED", "5"}, {CStr(connection.Attribute("Type")), CStr(connection.Attribute("Node"))})
        Assert.Equal({"1", "5"}, connection.Element("_elements").Elements().Select(Function(v) v.Value))

        ' In the project the connection becomes welded and the model loses its connection element; the update brings a
        ' welded one back at the same point.
        Dim project As XDocument = XDocument.Load(files(1))
        project.Descendants("i").Single(Function(i) CStr(i.Attribute("t")) = "RobotJointConnection").SetAttributeValue("Type", "I_JCT_KNEE_WELDED")
        project.Save(files(1))
        Dim model As XDocument = XDocument.Load(files(0))
        model.Root.Elements("Element").Single(Function(e) CStr(e.Attribute("id")) = "92").Remove()
        model.Save(files(0))
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, Cad(files(0), files(1), True, "CheckBoxConnections"))
        Dim created = Elements(files(0), "FamilyInstance").Single()
        Assert.Equal({"18", "0 0 10"}, {CStr(created.Attribute("symbol")), CStr(created.Attribute("point"))})

        ' A bar number that no model element maps to gives no connection.
        project.Descendants("i").Single(Function(i) CStr(i.Attribute("t")) = "RobotJointConnection").Element("_elements").Elements().Last().Value = "44"
        project.Save(files(1))
        model = XDocument.Load(files(0))
        model.Root.Elements("Element").Single(Function(e) CStr(e.Attribute("id")) = CStr(created.Attribute("id"))).Remove()
        model.Save(files(0))
        Assert.Equal(Autodesk.Revit.UI.Result.Succeeded, Cad(files(0), files(1), True, "CheckBoxConnections"))
        Assert.Empty(Elements(files(0), "FamilyInstance"))
    End Sub

End Class
