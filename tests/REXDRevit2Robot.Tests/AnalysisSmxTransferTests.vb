Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Autodesk.REX.Framework
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Revit2RobotConnector
Imports REX.DRevit2Robot

''' <summary>
''' The analysis host's transfers run from Host analysis as a user runs them: each dialog is answered when it comes on
''' top. The direct ones talk to the connector started in this process on loopback, serving a CAD document.
''' </summary>
Public Class AnalysisSmxTransferTests

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test starts in a fresh
    ''' session begun here.
    ''' </summary>
    Public Sub New()
        NewSession.Begin()
    End Sub

    ''' <summary>
    ''' The tests call this on the last entry Drive returns, to check that a transfer ran to its end
    ''' and showed the finished summary rather than stopping at an error message.
    ''' </summary>
    Private Shared Function IsSummary(seen As String) As Boolean
        Return seen.Contains(Strings.GetString("R2R_FinishedMessage05"))
    End Function

    ''' <summary>The example project with a second bar (2, a beam from the column's top), and bar forces and a reaction.</summary>
    Private Shared Function TwoBarProjectWithResults() As String
        ' Node 3 is made at (4, 0, 3) and bar 2 runs from node 2 to node 3. The bar gets the same
        ' section and material labels a transferred bar would need. The project is then saved so
        ' its XML can be edited below.
        Dim project As String = Copy("project.xml")
        Dim robot As New RobotOM.RobotApplication()
        robot.Project.Open(project)
        robot.Project.Structure.Nodes.Create(3, 4, 0, 3)
        robot.Project.Structure.Bars.Create(2, 2, 3)
        robot.Project.Structure.Bars.Get(2).SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION, "HEB 200")
        robot.Project.Structure.Bars.Get(2).SetLabel(RobotOM.IRobotLabelType.I_LT_MATERIAL, "S235")
        robot.Project.SaveAs(project)
        ' Any results the save wrote are removed and replaced by one handmade result server. It
        ' holds bar 1 in case 1 at positions 0 and 1 with values -12000 and -11000, and node 1 in
        ' case 1 with 23000. The send-with-results test later looks for the -12000 as Fx in the
        ' CAD document.
        Dim file As XDocument = XDocument.Load(project)
        file.Root.Element("Structure").Elements("Results").Remove()
        file.Root.Element("Structure").Add(XElement.Parse(
            "<Results t=""RobotResultServer""><_records>" &
            "<i t=""RobotResultRecord"" Kind=""Bar"" Element=""1"" Case=""1"" Position=""0""><Values><e k=""165"" v=""-12000"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Bar"" Element=""1"" Case=""1"" Position=""1""><Values><e k=""165"" v=""-11000"" /></Values></i>" &
            "<i t=""RobotResultRecord"" Kind=""Node"" Element=""1"" Case=""1""><Values><e k=""111"" v=""23000"" /></Values></i>" &
            "</_records></Results>"))
        file.Save(project)
        Return project
    End Function

    ''' <summary>A copy of the example model without the elements of the given classes.</summary>
    Private Shared Function ModelFile(Optional dropClasses As String() = Nothing) As String
        ' With dropClasses Nothing the Where condition is false for every element, so the copy
        ' keeps the whole model. Otherwise each Element whose class attribute is in the list is
        ' removed.
        Dim file As String = Copy("model.xml")
        Dim model As XDocument = XDocument.Load(file)
        model.Root.Elements("Element").Where(Function(e) dropClasses IsNot Nothing AndAlso dropClasses.Contains(CStr(e.Attribute("class")))).Remove()
        model.Save(file)
        Return file
    End Function

    ''' <summary>The CAD side's export of a model file, as the connector makes it.</summary>
    Private Shared Function CadSmx(modelFile As String) As Autodesk.SMX.Core.Model
        ' The document is opened by the CAD application and passed through the send transfer with
        ' default settings. The XML the transfer returns is parsed back into an exchange model, so
        ' tests can save or import it as the CAD side would hand it over.
        Dim document = New Autodesk.Revit.ApplicationServices.Application().OpenDocumentFile(modelFile)
        Return Autodesk.SMX.Core.Model.ImportFromXmlString(RobotTransferRVT.RunTransferRSA(document, SettingsXml(New RobotTransferSettings()), New NetToComObserverWarapper(Nothing), False))
    End Function

    ''' <summary>
    ''' The settings travel as XmlSerializer text. This helper makes the same string for the CAD
    ''' transfer and for TransferEpilog.OptionsRSA2RST.
    ''' </summary>
    Friend Shared Function SettingsXml(settings As RobotTransferSettings) As String
        Dim writer As New StringWriter()
        Call New Xml.Serialization.XmlSerializer(GetType(RobotTransferSettings)).Serialize(writer, settings)
        Return writer.ToString()
    End Function

    ''' <summary>Nodes (place, support restraints), bars (ends, type, labels) and load cases of a project file.</summary>
    Private Shared Function Content(project As String) As List(Of String)
        ' The lines give positions, types and label names, never node or bar numbers, and they are
        ' sorted at the end. So two projects compare equal even when a transfer renumbers or
        ' reorders objects.
        Dim robot As New RobotOM.RobotApplication()
        robot.Project.Open(project)
        ' Coordinates use the invariant culture and at most three decimals. A node at z = 3.048
        ' prints "3.048", and one at z = 3 prints "3".
        Dim where = Function(number As Integer) As String
                        Dim node = robot.Project.Structure.Nodes.Get(number)
                        Return String.Format(CultureInfo.InvariantCulture, "({0:0.###} {1:0.###} {2:0.###})", node.X, node.Y, node.Z)
                    End Function
        Dim lines As New List(Of String)
        Dim nodes = robot.Project.Structure.Nodes.GetAll()
        For i As Integer = 1 To nodes.Count
            Dim node = nodes.Get(i)
            ' HasLabel returns a number, and anything but 0 means the node has a support label.
            ' The six restraint values are then joined with no separator.
            Dim support = If(node.HasLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT) <> 0, node.GetLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT).Data, Nothing)
            lines.Add("node " & where(node.Number) & If(support Is Nothing, "", " support " & String.Join("", support.UX, support.UY, support.UZ, support.RX, support.RY, support.RZ)))
        Next
        Dim bars = robot.Project.Structure.Bars.GetAll()
        For i As Integer = 1 To bars.Count
            Dim bar = bars.Get(i)
            lines.Add("bar " & where(bar.StartNode) & where(bar.EndNode) & " " & bar.StructuralType.ToString() & " " &
                        bar.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_SECTION) & " " & bar.GetLabelName(RobotOM.IRobotLabelType.I_LT_MATERIAL))
        Next
        Dim cases = robot.Project.Structure.Cases.GetAll()
        For i As Integer = 1 To cases.Count
            lines.Add("case " & cases.Get(i).Name & " " & cases.Get(i).Nature.ToString())
        Next
        lines.Sort()
        Return lines
    End Function

    ''' <summary>
    ''' The CAD host in this process: the connector add-in started on a free loopback port, the host's loop running the
    ''' raised events on a document of a model file (no document for Nothing), and the settings by which the analysis
    ''' host's side finds both (README).
    ''' </summary>
    Friend NotInheritable Class CadHost : Implements IDisposable
        ''' <summary>
        ''' The three variables the constructor sets and Dispose clears again. Later tests without a
        ''' CadHost then find no connector address left over from this one.
        ''' </summary>
        Private Shared ReadOnly Variables As String() = {RobotSnifferEndpoint.AddressVariable, RobotTransfer.ConnectorFolderVariable, RobotTransfer.CadHostProcessVariable}
        Public ReadOnly Document As Autodesk.Revit.DB.Document
        Private ReadOnly connector As New Revit2RobotConnectorApplication()
        Private ReadOnly controlled As New UIControlledApplication()
        Private ReadOnly hostLoop As Thread
        Private stopping As Boolean

        Public Sub New(modelFile As String)
            ' Binding to port 0 lets the system choose a free loopback port. The listener is
            ' stopped right away so that the connector can take that port.
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
            listener.Stop()
            ' The address the analysis side uses to reach the connector, on the port just found.
            Environment.SetEnvironmentVariable(RobotSnifferEndpoint.AddressVariable, "net.tcp://localhost:" & port & "/Revit2RobotConnector")
            Environment.SetEnvironmentVariable(RobotTransfer.ConnectorFolderVariable, AppDomain.CurrentDomain.BaseDirectory)
            Environment.SetEnvironmentVariable(RobotTransfer.CadHostProcessVariable, "Revit2RobotConnector")
            Dim application As New Autodesk.Revit.ApplicationServices.Application()
            Dim ui As New UIApplication(application)
            ' Without a model file no document is opened and no active UI document is set.
            ' UpdateFromTheCadHostBringsItsModel relies on this to get the no-active-document
            ' message.
            If modelFile IsNot Nothing Then
                Document = application.OpenDocumentFile(modelFile)
                ui.ActiveUIDocument = New UIDocument(Document)
            End If
            ' The connector must start before the loop runs, because events it raises are only
            ' carried out by that loop.
            Assert.Equal(Result.Succeeded, connector.OnStartup(controlled))
            ' Pending external events run on this thread every 10 ms, as the CAD host's own loop
            ' would run them. The thread is a background thread, so it cannot keep the test
            ' process alive.
            hostLoop = New Thread(Sub()
                                      While Not stopping
                                          ExternalEvent.ExecutePending(ui)
                                          Thread.Sleep(10)
                                      End While
                                  End Sub) With {.IsBackground = True}
            hostLoop.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag ends the loop, and Join waits for the last pending events to finish. Only
            ' then is the connector shut down, so no event runs after OnShutdown.
            stopping = True
            hostLoop.Join()
            connector.OnShutdown(controlled)
            For Each variable As String In Variables
                Environment.SetEnvironmentVariable(variable, Nothing)
            Next
        End Sub
    End Class

    <Fact>
    Public Sub SendToFileWritesTheSelectedBarsToAnExchangeFile()
        ' The project's bars 1 and 2 both carry labels. The test expects only bar 2, the one
        ' passed to Analysis, to reach the exchange file.
        Dim project As String = TwoBarProjectWithResults()
        Dim file As String = TempFile("sent.smxx")
        Dim seen = Drive(Sub() Host.Program.Analysis(project, 2),
                         Sub(form, count)
                             Select Case form.GetType().Name
                                 Case "RobotMainDlg"
                                     ' On the main dialog's first showing the options dialog is
                                     ' opened; when the main dialog comes back, OK starts the
                                     ' send.
                                     Click(form, If(count = 1, "ButtonOptions", "cmdOK"))
                                 Case "RobotSendOptionsDlg"
                                     Click(form, "RadioButtonSelCurrentRobot")
                                     Click(form, "cmdOK")
                                 Case "DialogForm"
                                     PickFile(form, file)
                                 Case Else
                                     Usual(form)
                             End Select
                         End Sub)
        Assert.True(IsSummary(seen.Last()), String.Join(" | ", seen))
        ' The file must hold a single bar, and that bar must come from analysis bar 2. Bar 1 was
        ' left out because it was not in the current selection.
        Dim sent = Autodesk.SMX.Core.Model.LoadEncrypted(file, "SMX_PASSWORD_PLACEHOLDER")
        Assert.Single(sent.Data.Bars)
        Assert.Contains("<Bar Id=""1"" RobotId=""2""", sent.ExportToXmlString())
    End Sub

    <Fact>
    Public Sub CancelledFileDialogKeepsTheMainDialogOpen()
        ' OK on the main dialog opens the file dialog, and cancelling it must bring back the main
        ' dialog rather than end the run. The second showing is then cancelled.
        Dim project As String = Copy("project.xml")
        Dim result As REXResultType = REXResultType.REXERR
        Dim seen = Drive(Sub() result = Host.Program.Analysis(project),
                         Sub(form, count)
                             Select Case form.GetType().Name
                                 Case "RobotMainDlg"
                                     Click(form, If(count = 1, "cmdOK", "cmdCancel"))
                                 Case "DialogForm"
                                     Click(form, "Cancel")
                             End Select
                         End Sub)
        Assert.Equal({"RobotMainDlg", "DialogForm", "RobotMainDlg"}, seen)
        ' Cancelling the whole dialog still gives REXOK, not an error result.
        Assert.Equal(REXResultType.REXOK, result)
    End Sub

    <Fact>
    Public Sub UpdateFromFileIntoAnEmptyProjectGivesBarsWithoutSectionTheMappedOne()
        Dim model As String = Copy("model.xml")
        ' Renaming the family type away from "IPE 200" leaves a name the section databases do not
        ' know. The update then has to ask for a mapping, and the first mapping row is set to "IPE
        ' 300".
        IO.File.WriteAllText(model, IO.File.ReadAllText(model).Replace("name=""IPE 200""", "name=""Custom beam 1"""))
        Dim file As String = TempFile("cad.smxx")
        CadSmx(model).SaveAsEncrypted(file, "SMX_PASSWORD_PLACEHOLDER")
        Dim project As String = TempFile("project.xml")
        Dim empty As New RobotOM.RobotApplication()
        empty.Project.New(RobotOM.IRobotProjectType.I_PT_FRAME_3D)
        empty.Project.SaveAs(project)
        Dim seen = Drive(Sub() Host.Program.Analysis(project),
                         Sub(form, count)
                             Select Case form.GetType().Name
                                 Case "RobotMainDlg"
                                     Click(form, "RadioButtonUpdate")
                                     Click(form, "cmdOK")
                                 Case "DialogForm"
                                     PickFile(form, file)
                                 Case "ContentMapperDialog"
                                     CType(AllControls(form).First(Function(c) c.Name = "Map0"), ComboBox).SelectedItem = "IPE 300"
                                     Click(form, "ButtonOK")
                                 Case Else
                                     Usual(form)
                             End Select
                         End Sub)
        Assert.Contains("ContentMapperDialog", seen)
        Assert.True(IsSummary(seen.Last()), String.Join(" | ", seen))
        ' The mapped name is the label the new bars get, along with the steel material.
        Assert.Contains(Content(project), Function(line) line.StartsWith("bar ") AndAlso line.EndsWith(" IPE 300 Steel S235"))
    End Sub

    <Fact>
    Public Sub SendWithResultsToTheCadHostBringsTheResultsToItsDocument()
        Dim project As String = TwoBarProjectWithResults()
        ' A full model in the CAD host, so the bars of the project match its members and results
        ' can be attached to them.
        Dim model As String = ModelFile()
        Using cad As New CadHost(model)
            Dim seen = Drive(Sub() Host.Program.Analysis(project),
                             Sub(form, count)
                                 Select Case form.GetType().Name
                                     Case "RobotMainDlg"
                                         Click(form, "RadioButtonSendResults")
                                         Click(form, "cmdOK")
                                     Case "UpdateResults"
                                         Click(form, "cmdOK")
                                     Case Else
                                         Usual(form)
                                 End Select
                             End Sub)
            Assert.Contains("UpdateResults", seen)
            ' Saving writes the CAD document back to the model file, which is read as XML after
            ' the host is disposed.
            cad.Document.Save()
        End Using
        Dim saved As XDocument = XDocument.Load(model)
        ' The five members of the model must still be there: sending results adds a results
        ' package and must not add or remove members.
        Assert.Equal(5, saved.Root.Elements("Element").Count(Function(e) CStr(e.Attribute("class")) = "AnalyticalMember"))
        Dim package As XElement = saved.Root.Element("ResultsPackage")
        Assert.NotNull(package)
        ' The -12000 from bar 1's first result record must reach the package as Fx.
        Assert.Contains(package.Descendants(), Function(e) CStr(e.Attribute("Fx")) = "-12000")
    End Sub

    <Fact>
    Public Sub UpdateFromTheCadHostBringsItsModel()
        Dim project As String = Copy("project.xml")
        Dim update As Action(Of Form, Integer) =
            Sub(form, count)
                If form.GetType().Name = "RobotMainDlg" Then
                    Click(form, "RadioButtonUpdate")
                    Click(form, "RadioButtonDirect")
                    Click(form, "cmdOK")
                Else
                    Usual(form)
                End If
            End Sub
        Using cad As New CadHost(Nothing)
            ' Without an open document the direct update stops with the no-active-document message
            ' right after the main dialog. No summary is shown.
            Assert.Equal({"RobotMainDlg", "MessageBoxForm: " & Strings.GetString("R2R_RevitNoActiveDoc")}, Drive(Sub() Host.Program.Analysis(project), update))
        End Using
        Using cad As New CadHost(ModelFile())
            Dim seen = Drive(Sub() Host.Program.Analysis(project), update)
            Assert.True(IsSummary(seen.Last()), String.Join(" | ", seen))
        End Using
        Dim lines = Content(project)
        ' After the update from the full model the project has four bars. One is the beam at z =
        ' 3.048 between x = 0 and x = 6.096 with IPE 200 in S235.
        Assert.Equal(4, lines.Where(Function(line) line.StartsWith("bar ")).Count())
        Assert.Contains("bar (0 0 3.048)(6.096 0 3.048) I_ST_BEAM IPE 200 Steel S235", lines)
    End Sub

    <Fact>
    Public Sub SendToTheCadHostThenUpdateFromItLeavesTheProjectUnchanged()
        Dim project As String = Copy("project.xml")
        Dim before = Content(project)
        Dim direct = Function(direction As String) As Action(Of Form, Integer)
                         Return Sub(form, count)
                                    If form.GetType().Name = "RobotMainDlg" Then
                                        Click(form, direction)
                                        Click(form, "RadioButtonDirect")
                                        Click(form, "cmdOK")
                                    Else
                                        Usual(form)
                                    End If
                                End Sub
                     End Function
        ' A document with the model's levels, families and materials, but no structural elements.
        Using cad As New CadHost(ModelFile({"AnalyticalMember", "BoundaryConditions", "PointLoad", "LoadCase"}))
            ' The project's bars are sent into a document that has the model's levels, families
            ' and materials but no members. Updating from it must rebuild exactly what was sent.
            Assert.True(IsSummary(Drive(Sub() Host.Program.Analysis(project), direct("RadioButtonSend")).Last()))
            Assert.True(IsSummary(Drive(Sub() Host.Program.Analysis(project), direct("RadioButtonUpdate")).Last()))
        End Using
        ' Content holds positions, types and labels only, so this checks the round trip without
        ' depending on numbering.
        Assert.Equal(before, Content(project))
    End Sub

    <Fact>
    Public Sub ShiftDeleteRemovesTheEmbeddedSmxData()
        Dim project As String = Copy("project.xml")
        ' An update from the CAD side leaves its data in the project.
        Dim robot As New RobotOM.RobotApplication()
        ' The project is opened in a visible analysis application before the CAD export is
        ' imported. The schema check after the import shows that the project now carries the
        ' exchange data.
        robot.Project.Open(project)
        robot.Visible = -1
        RobotTransferUtility.ImportFromString(CadSmx(ModelFile()).ExportToXmlString(), "", Nothing)
        Assert.True(robot.Project.Structure.ExtParams.Schemas.Exist("SMXParametersSchema"))
        robot.Project.SaveAs(project)
        Dim seen = Drive(Sub() Host.Program.Analysis(project),
                         Sub(form, count)
                             If form.GetType().Name = "RobotMainDlg" AndAlso count = 1 Then
                                 Dim radio As Control = AllControls(form).First(Function(c) c.Name = "RadioButtonSend")
                                 ' OnKeyUp is protected, so it is invoked by reflection to deliver
                                 ' Shift+Delete on the send option. That key combination is what
                                 ' removes the embedded data here.
                                 GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(radio, {New KeyEventArgs(Keys.Delete Or Keys.Shift)})
                             ElseIf form.GetType().Name = "RobotMainDlg" Then
                                 Click(form, "cmdCancel")
                             Else
                                 Usual(form)
                             End If
                         End Sub)
        ' Three dialogs are seen: the main dialog, what Usual answers, and the main dialog again,
        ' which is then cancelled.
        Assert.Equal(3, seen.Count)
        robot.Project.Open(project)
        ' Reopening the saved project shows the schema gone, so the removal was stored in the
        ' file.
        Assert.False(robot.Project.Structure.ExtParams.Schemas.Exist("SMXParametersSchema"))
    End Sub

    <Fact>
    Public Sub OptionsDialogsGiveTheSettingsTheTransferUses()
        Dim dialog As New RobotMainDlg()
        ' The dialog starts as an update with an analysis selection. On its first showing it
        ' switches to direct and opens the update options; on its second it switches to send and
        ' opens the send options; on its third it confirms.
        dialog.SetSettings(New RobotTransferSettings() With {.Direction = RobotTransferSettings.EDirection.Update})
        dialog.SelectedInRobot = True
        Dim deadLoadEnabled As Boolean = False
        Dim seen = Drive(Sub() dialog.ShowDialog(),
                         Sub(form, count)
                             Select Case form.GetType().Name
                                 Case "RobotMainDlg"
                                     If count = 1 Then Click(form, "RadioButtonDirect")
                                     If count = 2 Then Click(form, "RadioButtonSend")
                                     Click(form, If(count < 3, "ButtonOptions", "cmdOK"))
                                 Case "RobotUpdateOptionsDlg"
                                     ' The state is read when the update options open; the assert
                                     ' below needs the dead-load group enabled for a direct
                                     ' update.
                                     deadLoadEnabled = AllControls(form).First(Function(c) c.Name = "GroupBoxDeadLoadCase").Enabled
                                     Click(form, "RadioButtonSelCurrent")
                                     Click(form, "CheckBoxViews")
                                     Click(form, "CheckBoxReinforcement")
                                     Click(form, "cmdOK")
                                 Case "RobotSendOptionsDlg"
                                     Click(form, "RadioButtonSelCurrentRobot")
                                     Click(form, "CheckBoxConnections")
                                     Click(form, "cmdOK")
                             End Select
                         End Sub)
        Assert.Equal({"RobotMainDlg", "RobotUpdateOptionsDlg", "RobotMainDlg", "RobotSendOptionsDlg", "RobotMainDlg"}, seen)
        Assert.True(deadLoadEnabled)
        Dim settings As RobotTransferSettings = dialog.GetSettings()
        ' No exchange file name is set, since OK confirmed a direct transfer and asked for no
        ' file.
        Assert.Null(settings.SmxxFileName)
        Assert.Equal(RobotTransferSettings.EDirection.Send, settings.Direction)

        ' The CAD host's side of the transfer reads them so.
        Dim globals As Type = GetType(RobotTransfer).Assembly.GetType("REX.DRevit2Robot.Revit2Robot")
        ' The option objects are read late bound from the shared fields of the CAD side's module,
        ' which is found by reflection.
        Dim field = Function(name As String) globals.GetField(name).GetValue(Nothing)
        ' As the asserts read, a Send direction gives the CAD side the choices made in the send
        ' options dialog. Connections are on, reinforcement is off, and the update selection is
        ' the analysis's current selection.
        TransferEpilog.OptionsRSA2RST(SettingsXml(settings))
        Assert.True(field("TheCommonOptions").Connections)
        Assert.False(field("TheCommonOptions").Reinforcement)
        Assert.Equal(clUpdateOptions.SelectionEnum.CurrentRobotSelection, field("TheUpdateOptions").Selection)
        ' With Update, the choices from the update options dialog are read instead: views and
        ' reinforcement on, connections off, and the current CAD selection.
        settings.Direction = RobotTransferSettings.EDirection.Update
        TransferEpilog.OptionsRSA2RST(SettingsXml(settings))
        Assert.True(field("TheSendOptions").Views)
        Assert.True(field("TheCommonOptions").Reinforcement)
        Assert.False(field("TheCommonOptions").Connections)
        Assert.Equal(clSendOptions.SelectionEnum.CurrentSelection, field("TheSendOptions").Selection)

        ' Results are only sent directly, so OK asks for no exchange file.
        dialog = New RobotMainDlg()
        dialog.SetSettings(New RobotTransferSettings() With {.Direction = RobotTransferSettings.EDirection.SendWithResults})
        ' Any form other than the dialog's first showing is closed. Only the main dialog may
        ' appear, so OK with results opens no file dialog.
        seen = Drive(Sub() dialog.ShowDialog(), Sub(form, count) If form Is dialog AndAlso count = 1 Then Click(form, "cmdOK") Else form.Close())
        Assert.Equal({"RobotMainDlg"}, seen)
    End Sub

End Class
