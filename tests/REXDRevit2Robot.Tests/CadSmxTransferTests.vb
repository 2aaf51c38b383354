Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Autodesk.Revit.UI
Imports Autodesk.SMX.Core
Imports REX.DRevit2Robot

''' <summary>
''' The CAD host's SMX jobs run from Host cad as a user runs them: each dialog is answered when it comes on top, and the
''' stand-ins' files (model file, analysis project file, exchange files) are read afterwards.
''' </summary>
Public Class CadSmxTransferTests

    Public Sub New()
        NewSession.Begin()
    End Sub

    ''' <summary>
    ''' Runs Host cad on a model file with the given elements selected and the given analysis project as the running
    ''' analysis host's. Each dialog that comes on top is given to answer (on its thread) with how many times a dialog of
    ''' its class came on top; one answer leaves (returns False) gets the usual answer: Yes to a question, No to seeing the
    ''' report, OK to a message. Returns the command's result; seen gets the dialogs in turn (class name, box text).
    ''' </summary>
    Friend Shared Function Cad(model As String, project As String, selected As Long(), answer As Func(Of Form, Integer, Boolean),
                                Optional seen As List(Of String) = Nothing) As Result
        Dim result As Result = Result.Failed
        Environment.SetEnvironmentVariable(RobotOM.RobotApplication.RunningProjectVariable, project)
        Try
            Dim shown = Drive(Sub() result = Host.Program.Cad(model, selected, False, Nothing), Sub(f, n) If Not answer(f, n) Then Usual(f))
            seen?.AddRange(shown)
        Finally
            ' The running analysis host ends with the run: its project is written to its file as when the process ends.
            GetType(RobotOM.RobotApplication).GetMethod("SaveRunning", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
            Environment.SetEnvironmentVariable(RobotOM.RobotApplication.RunningProjectVariable, Nothing)
            GetType(RobotOM.RobotApplication).GetField("s_running", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        End Try
        Return result
    End Function

    ''' <summary>Answers the main dialog by checking the given radio buttons and pressing OK.</summary>
    Private Shared Function MainDialog(form As Form, ParamArray radios As String()) As Boolean
        If form.GetType().Name <> "RSAIntegrationCmdsSmx" Then Return False
        For Each radio As String In radios
            Click(form, radio)
        Next
        Click(form, "cmdOK")
        Return True
    End Function

    Private Shared Function Press(form As Form, name As String) As Boolean
        Click(form, name)
        Return True
    End Function

    Private Shared Function Pick(form As Form, path As String) As Boolean
        PickFile(form, path)
        Return True
    End Function

    ''' <summary>A copy of a model file of this folder (CadSmxTransferTests.*.xml).</summary>
    Private Shared Function ModelCopy(name As String) As String
        Return Copy("CadSmxTransferTests." & name & ".xml")
    End Function

    ''' <summary>The items of a class (attribute t) in an analysis project file.</summary>
    Friend Shared Function Items(project As String, type As String) As List(Of XElement)
        Return XDocument.Load(project).Root.Descendants("i").Where(Function(i) CStr(i.Attribute("t")) = type).ToList()
    End Function

    Private Shared Function Label(item As XElement, type As String) As String
        Return item.Element("_labels")?.Elements("e").Where(Function(e) CStr(e.Attribute("k")) = type).Select(Function(e) CStr(e.Attribute("v"))).FirstOrDefault()
    End Function

    ''' <summary>The elements of a model file by id, as text.</summary>
    Private Shared Function Elements(model As String) As Dictionary(Of String, String)
        Return XDocument.Load(model).Root.Elements("Element").ToDictionary(Function(e) CStr(e.Attribute("id")), Function(e) e.ToString())
    End Function

    Private Shared Function Element(model As String, id As Long) As XElement
        Return XDocument.Load(model).Root.Elements("Element").Single(Function(e) CLng(e.Attribute("id")) = id)
    End Function

    ''' <summary>Sends a model directly (main dialog OK on its defaults) into a new analysis project; returns the project file.</summary>
    Private Shared Function Send(model As String) As String
        Dim project As String = TempFile("project.xml")
        Assert.Equal(Result.Succeeded, Cad(model, project, {}, Function(f, n) MainDialog(f)))
        Assert.True(File.Exists(project))
        Return project
    End Function

    ''' <summary>Updates a model directly from an analysis project (with results when asked, the results dialog on OK).</summary>
    Private Shared Function Update(model As String, project As String, Optional withResults As Boolean = False) As Result
        Return Cad(model, project, {},
                   Function(f, n) MainDialog(f, If(withResults, "RadioButtonUpdateResults", "RadioButtonUpdate")) OrElse
                                  (f.GetType().Name = "UpdateResults" AndAlso Press(f, "cmdOK")))
    End Function

    <Fact>
    Public Sub SendDirectlyPutsTheModelIntoTheAnalysisProject()
        Dim project As String = Send(ModelCopy("model"))

        Dim bars = Items(project, "RobotBar")
        Assert.Equal({"Column 40", "Column 41", "Column 42", "Column 43", "Beam 44", "Beam 45", "Beam 46"}, bars.Select(Function(b) CStr(b.Attribute("_nameTemplate"))))
        Assert.Equal({"HEB 200", "HEB 200", "HEB 200", "HEB 200", "IPE 200", "B300x500", "IPE 200"}, bars.Select(Function(b) Label(b, "I_LT_BAR_SECTION")))
        Assert.Equal({"Steel S235", "Concrete C30"}, bars.Select(Function(b) Label(b, "I_LT_MATERIAL")).Distinct())
        Assert.Contains("Floor 50", Items(project, "RobotObjObject").Select(Function(o) CStr(o.Attribute("_nameTemplate"))))
        Assert.Equal(2, Items(project, "RobotNode").Where(Function(n) Label(n, "I_LT_SUPPORT") IsNot Nothing).Count())
        Assert.Equal({"DL1", "LL1"}, Items(project, "RobotSimpleCase").Select(Function(c) CStr(c.Attribute("Name"))))
        Assert.Single(Items(project, "RobotCaseCombination"))
        Dim records = XDocument.Load(project).Root.Descendants("Records").Descendants("i").Select(Function(r) CStr(r.Attribute("Type"))).ToList()
        Assert.Contains("I_LRT_BAR_FORCE_CONCENTRATED", records)
        Assert.Contains("I_LRT_BAR_TRAPEZOIDALE", records)
        Assert.Contains("I_LRT_UNIFORM", records)
    End Sub

    <Fact>
    Public Sub SendOnlyTheSelectionWithTheMembersOfSelectedGroups()
        Dim project As String = TempFile("project.xml")
        ' Selected: the group of columns 41 and 43, and beam 44; the send options take the current selection.
        Assert.Equal(Result.Succeeded, Cad(ModelCopy("model"), project, {91, 44},
            Function(f, n)
                If f.GetType().Name = "RSAIntegrationCmdsSmx" Then Click(f, If(n = 1, "ButtonOptions", "cmdOK")) : Return True
                If f.GetType().Name <> "SendOptionsSmx" Then Return False
                Click(f, "RadioButtonSelCurrent")
                Click(f, "cmdOK")
                Return True
            End Function))
        Assert.Equal({"Column 41", "Column 43", "Beam 44"}, Items(project, "RobotBar").Select(Function(b) CStr(b.Attribute("_nameTemplate"))))
        Assert.Empty(Items(project, "RobotObjObject"))
    End Sub

    <Fact>
    Public Sub SendOptionsPutTheSelfWeightIntoTheChosenCase()
        Dim project As String = TempFile("project.xml")
        Assert.Equal(Result.Succeeded, Cad(ModelCopy("frame"), project, {},
            Function(f, n)
                If f.GetType().Name = "RSAIntegrationCmdsSmx" Then Click(f, If(n = 1, "ButtonOptions", "cmdOK")) : Return True
                If f.GetType().Name <> "SendOptionsSmx" Then Return False
                Dim cases = AllControls(f).OfType(Of ComboBox)().Single()
                cases.SelectedIndex = cases.Items.Count - 1
                Click(f, "cmdOK")
                Return True
            End Function))
        Dim withDeadLoad = Items(project, "RobotSimpleCase").Where(Function(c) c.Descendants("i").Any(Function(r) CStr(r.Attribute("Type")) = "I_LRT_DEAD"))
        Assert.Equal({"LL1"}, withDeadLoad.Select(Function(c) CStr(c.Attribute("Name"))))
    End Sub

    <Fact>
    Public Sub SendToAFileWritesAnEncryptedModelThatReadsBack()
        Dim model As String = ModelCopy("frame")
        Dim seen As New List(Of String)
        Dim toFile = Function(f As Form, n As Integer) MainDialog(f, "RadioButtonUseSmxx")
        ' No file chosen: nothing is written, the user is told.
        Cad(model, Nothing, {}, Function(f, n) toFile(f, n) OrElse (f.Text = Strings.GetString("R2R_SaveSMXXFileTitle") AndAlso Pick(f, Nothing)), seen)
        Assert.Contains("MessageBoxForm: " & Strings.GetString("R2R_FILE_NOT_SAVED"), seen)

        Dim file As String = TempFile("model.smxx")
        Assert.Equal(Result.Succeeded, Cad(model, Nothing, {}, Function(f, n) toFile(f, n) OrElse (f.Text = Strings.GetString("R2R_SaveSMXXFileTitle") AndAlso Pick(f, file))))
        Dim smx = Autodesk.SMX.Core.Model.LoadEncrypted(file, Consts.smxEncryptionPassword)
        Assert.Equal(7, smx.Data.Bars.Count)
        Assert.Equal(2, smx.Data.LoadCases.Count)
    End Sub

    <Fact>
    Public Sub UpdateDirectlyTakesTheChangesOfTheAnalysisProject()
        Dim model As String = ModelCopy("frame")
        Dim project As String = Send(model)
        ' In the analysis project: the node at the top of column 41 moves up, beam 46 is deleted, beam 44 gets the
        ' section HEB 200, and a second point load lies on beam 45.
        Dim file As XDocument = XDocument.Load(project)
        Dim structureItem = file.Root.Element("Structure")
        Dim bar = Function(name As String) structureItem.Descendants("i").Single(Function(i) CStr(i.Attribute("_nameTemplate")) = name)
        structureItem.Descendants("i").Single(Function(i) CStr(i.Attribute("t")) = "RobotNode" AndAlso CStr(i.Attribute("X")) = "6.096" AndAlso CStr(i.Attribute("Y")) = "0" AndAlso CStr(i.Attribute("Z")) = "3.048").SetAttributeValue("Z", "3.5")
        bar("Beam 46").Remove()
        bar("Beam 44").Element("_labels").Elements("e").Single(Function(e) CStr(e.Attribute("k")) = "I_LT_BAR_SECTION").SetAttributeValue("v", "HEB 200")
        Dim load As XElement = structureItem.Descendants("i").First(Function(i) CStr(i.Attribute("Type")) = "I_LRT_BAR_FORCE_CONCENTRATED")
        Dim added As New XElement(load)
        added.SetAttributeValue("UniqueId", 1000)
        added.Descendants("v").Single().Value = CStr(bar("Beam 45").Attribute("Number"))
        load.AddAfterSelf(added)
        structureItem.SetAttributeValue("_lastUniqueId", 1000)
        file.Save(project)

        Assert.Equal(Result.Succeeded, Update(model, project))

        Assert.Equal("20 0 11.48293963254593", CStr(Element(model, 41).Element("Line").Attribute("p1")))
        Dim beam As XElement = Element(model, 44)
        Assert.Equal("20 0 11.48293963254593", CStr(beam.Element("Line").Attribute("p1")))
        Assert.Equal("HEB200", CStr(Element(model, CLng(beam.Attribute("section"))).Attribute("name")))
        Assert.False(Elements(model).ContainsKey("46"))
        Assert.Single(XDocument.Load(model).Root.Elements("Element").Where(Function(e) CStr(e.Attribute("class")) = "PointLoad" AndAlso CStr(e.Attribute("host")) = "45"))
    End Sub

    <Fact>
    Public Sub SendThenUpdateLeavesTheElementsUnchanged()
        Dim model As String = ModelCopy("frame")
        Dim project As String = Send(model)
        Dim sent = Elements(model)

        Assert.Equal(Result.Succeeded, Update(model, project))

        Dim updated = Elements(model)
        ' Only the project information changes: it keeps the model of the transfer.
        Assert.Contains("SMXdata", updated("1"))
        Assert.Empty(sent.Keys.Union(updated.Keys).Where(Function(id) id <> "1" AndAlso (Not sent.ContainsKey(id) OrElse Not updated.ContainsKey(id) OrElse sent(id) <> updated(id))) _
                         .Select(Function(id) If(sent.ContainsKey(id), sent(id), "") & " -> " & If(updated.ContainsKey(id), updated(id), "")))
    End Sub

    <Fact>
    Public Sub UpdateFromAFileReadsTheModel()
        Dim model As String = ModelCopy("frame")
        ' An exchange file as a send to a file writes it, with beam 44 moved 1 m down at its end.
        Dim file As String = TempFile("model.smxx")
        Dim document = New Autodesk.Revit.ApplicationServices.Application().OpenDocumentFile(model)
        Dim smx As Autodesk.SMX.Core.Model
        Using exporter As New Autodesk.SMX.RvtNewAM.SMXExporter(document, New DummyObserver())
            smx = exporter.ExportToSmx()
        End Using
        Dim beam = smx.Data.Bars.Single(Function(b) ExternalParameters.GetSmxAttribute(b, "RevitId") = "44")
        Dim moved = smx.Data.NodesById(beam.EndNode)
        Dim id As Long = smx.Data.Nodes.Max(Function(node) node.Id) + 1
        smx.Data.Nodes.Add(New Autodesk.SMX.Core.Schema.Node With {.Id = id, .X = moved.X, .Y = moved.Y, .Z = moved.Z - 1})
        beam.EndNode = id
        smx.SaveAsEncrypted(file, Consts.smxEncryptionPassword)

        Assert.Equal(Result.Succeeded, Cad(model, Nothing, {},
            Function(f, n) MainDialog(f, "RadioButtonUpdate", "RadioButtonUseSmxx") OrElse (f.Text = Strings.GetString("R2R_OpenSMXXFileTitle") AndAlso Pick(f, file))))

        Dim [end] = CStr(Element(model, 44).Element("Line").Attribute("p1")).Split(" "c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Assert.Equal(10 - 1 / 0.3048, [end](2), 6)
    End Sub

    <Fact>
    Public Sub UpdateWithResultsWritesTheProjectsResultsIntoTheDocument()
        Dim model As String = ModelCopy("model")
        Dim project As String = Send(model)
        ' Results of the project: forces along bar 5 (beam 44) and a reaction at node 1 (support 60) in case 1 (DL1), and the
        ' required reinforcement of bar 6 (beam 45) and of panel 9 (slab 50) at node 3.
        Dim file As XDocument = XDocument.Load(project)
        file.Root.Element("Structure").Element("Results").ReplaceWith(XElement.Parse(
            "<Results t=""RobotResultServer""><_records>" &
            "<i t=""RobotResultRecord"" Kind=""Bar"" Element=""5"" Case=""1"" Position=""0""><Values><e k=""165"" v=""-12000"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Bar"" Element=""5"" Case=""1"" Position=""1""><Values><e k=""165"" v=""-11000"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Node"" Element=""1"" Case=""1""><Values><e k=""111"" v=""23000"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Bar"" Element=""6"" Case=""0"" Position=""0.5""><Values><e k=""919"" v=""0.0004"" /><e k=""920"" v=""0.0003"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Panel"" Element=""9"" Node=""3"" Case=""0""><Values><e k=""581"" v=""0.0005"" /><e k=""582"" v=""0.0006"" /><e k=""583"" v=""0.0007"" /><e k=""584"" v=""0.0008"" /></Values></i>" &
            "</_records></Results>"))
        file.Save(project)

        Assert.Equal(Result.Succeeded, Update(model, project, withResults:=True))

        Dim packages = XDocument.Load(model).Root.Elements("ResultsPackage").ToList()
        Dim analysis = packages.Single(Function(p) CStr(p.Attribute("type")) = "Static")
        Dim points = analysis.Elements("Bar").Single(Function(b) CStr(b.Attribute("element")) = "44" AndAlso CStr(b.Attribute("case")) = "32").Elements("Point").ToList()
        Assert.Equal({-12000.0, -11500.0, -11000.0}, {points.First(), points(points.Count \ 2), points.Last()}.Select(Function(p) CDbl(p.Attribute("Fx"))))
        Assert.Equal("23000", CStr(analysis.Elements("Node").Single(Function(n) CStr(n.Attribute("element")) = "60" AndAlso CStr(n.Attribute("case")) = "32").Attribute("Fz")))
        Dim reinforcement = packages.Single(Function(p) CStr(p.Attribute("type")) = "RequiredReinforcement")
        Assert.Contains(reinforcement.Elements("BarLinearValues"), Function(v) CStr(v.Attribute("element")) = "45" AndAlso CStr(v.Attribute("values")).StartsWith("0.0004"))
        Assert.Contains(reinforcement.Elements("SurfaceValues"), Function(v) CStr(v.Attribute("element")) = "50" AndAlso CStr(v.Attribute("values")) = "0.0005")
    End Sub

    <Fact>
    Public Sub ShiftDeleteRemovesTheEmbeddedDataWithoutATransfer()
        Dim model As String = ModelCopy("frame")
        Dim file As XDocument = XDocument.Load(model)
        file.Root.Elements("Element").Single(Function(e) CStr(e.Attribute("id")) = "1").Add(XElement.Parse(
            "<Entity schema=""77998ffb-1bd8-4eb3-8180-6a34ecf69cfb"" schemaName=""SMXdata"" documentation=""Version1""><Field name=""SMX"" container=""Simple"" type=""System.String"" value=""&lt;SMXModel xmlns=&quot;http://autodesk.smx.0.2.com&quot; /&gt;"" /></Entity>"))
        file.Save(model)
        Dim project As String = TempFile("project.xml")
        Dim seen As New List(Of String)

        Assert.Equal(Result.Succeeded, Cad(model, project, {},
            Function(f, n)
                If f.GetType().Name <> "RSAIntegrationCmdsSmx" Then Return False
                ' Shift+Delete on the focused radio button.
                Dim radio As Control = AllControls(f).Single(Function(c) c.Name = "RadioButtonSend")
                GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(radio, {New KeyEventArgs(Keys.Delete Or Keys.Shift)})
                Return True
            End Function, seen))

        Assert.Equal(2, seen.Count) ' the main dialog and the question
        Assert.DoesNotContain("SMXdata", Element(model, 1).ToString())
        Assert.False(IO.File.Exists(project))
    End Sub

    ''' <summary>Runs Host cad in silent mode with the given direction and file, as a caller in the host's process sets it.</summary>
    Private Shared Function Silent(model As String, send As Boolean, file As String, seen As List(Of String)) As Result
        clOptions.UseRevitParams = False
        Call New clCommonOptions() With {.SilentMode = True, .SilentModeFileName = file, .IsFileMode = True, .IsTransferDirSend = send}.ToParams()
        Try
            Return Cad(model, Nothing, {}, Function(f, n) False, seen)
        Finally
            Call New clCommonOptions() With {.IsTransferDirSend = True}.ToParams()
        End Try
    End Function

    <Fact>
    Public Sub SilentModeTransfersWithTheFileOfItsOptionsWithoutTheDialog()
        Dim model As String = ModelCopy("frame")
        Dim file As String = TempFile("silent.smxx")
        Dim seen As New List(Of String)
        Assert.Equal(Result.Succeeded, Silent(model, True, file, seen))
        Assert.DoesNotContain(seen, Function(s) s.StartsWith("RSAIntegrationCmdsSmx"))
        Assert.Equal(7, Autodesk.SMX.Core.Model.LoadEncrypted(file, Consts.smxEncryptionPassword).Data.Bars.Count)

        ' Updating from a file that is not there tells so and fails.
        seen.Clear()
        Assert.Equal(Result.Failed, Silent(model, False, TempFile("missing.smxx"), seen))
        Assert.Equal({"MessageBoxForm: " & Strings.GetString("R2R_FileNotExist")}, seen)
    End Sub

    <Fact>
    Public Sub AnUnknownConfirmationCodeIsRefusedNotThrown()
        Dim unknown As ObserverConfirmationDesc = CType(99, ObserverConfirmationDesc)
        Assert.False(New UpdateFromRobotFile(True).Confirm(unknown))
        Assert.False(New ComToNetObserverWarapper(New UpdateFromRobot(True)).Confirm(unknown))
    End Sub

End Class
