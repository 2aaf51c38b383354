Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.REX.Framework
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Revit2RobotConnector

''' <summary>
''' The starts of stubs/Host (the CAD host, the analysis host, any other host) and the connector add-in with the
''' plug-in's client. Dialogs are answered by a timer on the test's thread, as a user would.
''' </summary>
Public Class StartTests

    Public Sub New()
        NewSession.Begin()
    End Sub

    ''' <summary>
    ''' Runs start; each dialog that shows is cancelled (Cancel button, else closed). Returns the first one's class
    ''' name and, for a message box, its text.
    ''' </summary>
    Private Shared Function CancelFirstDialog(start As Action) As String
        Return Drive(start, Sub(dialog, n) If dialog.CancelButton IsNot Nothing Then dialog.CancelButton.PerformClick() Else dialog.Close()).First()
    End Function

    ''' <summary>A copy of an example file of stubs/Host/examples, dated long ago so that saving it shows.</summary>
    Private Shared Function OldCopy(example As String) As String
        Dim path As String = Copy(example)
        File.SetLastWriteTimeUtc(path, New DateTime(2000, 1, 1))
        Return path
    End Function

    Private Shared Function Saved(path As String) As Boolean
        Return File.GetLastWriteTimeUtc(path).Year > 2000
    End Function

    <Fact>
    Public Sub CadStartRunsTheCommandToItsDialogAndSavesTheDocument()
        Dim model As String = OldCopy("model.xml")
        Dim message As String = Nothing
        Dim result As Result = Result.Failed
        Assert.Equal("RSAIntegrationCmdsSmx", CancelFirstDialog(Sub() result = Host.Program.Cad(model, {44L}, False, message)))
        Assert.Equal(Result.Succeeded, result)
        Assert.True(Saved(model))
    End Sub

    <Fact>
    Public Sub AnalysisStartOpensTheExtensionsDialogAndSavesTheProject()
        Dim project As String = OldCopy("project.xml")
        Dim result As REXResultType = REXResultType.REXERR
        Assert.Equal("RobotMainDlg", CancelFirstDialog(Sub() result = Host.Program.Analysis(project)))
        Assert.Equal(REXResultType.REXOK, result)
        Assert.True(Saved(project))
    End Sub

    <Fact>
    Public Sub OtherStartShowsThePlugInsMessage()
        Dim resources As New Resources.ResourceManager("REX.DRevit2Robot.Resources", GetType(REX.DRevit2Robot.Application).Assembly)
        Assert.Equal("MessageBoxForm: " & String.Format(resources.GetString("R2R_ExtOnlyOnRevitOrRobot"), "2027"),
                     CancelFirstDialog(Sub() Host.Program.Other()))
    End Sub

    <Fact>
    Public Sub ConnectorServesThePlugInsClient()
        Using cad As New AnalysisSmxTransferTests.CadHost(OldCopy("model.xml"))
            ' The client side as the analysis host's side of a direct transfer makes it.
            Dim context As New REXContext()
            context.Product.Type = REXInterfaceType.REXRobot
            Call New REXEnvironment().LoadEngine(context)
            Assert.True(New REX.DRevit2Robot.Application().Create(context))
            Dim transfer As New REX.DRevit2Robot.RobotTransfer(context, New REX.DRevit2Robot.RobotTransferSettings(), False)
            Dim args As Object() = {Nothing, Nothing, Nothing, Nothing}
            GetType(REX.DRevit2Robot.RobotTransfer).GetMethod("CreateRobotSniffer", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(transfer, args)
            Dim sniffer = CType(args(1), REX.DRevit2Robot.IRobotSniffer)

            Assert.True(sniffer.RevitIsSniffing())

            ' A transfer from the CAD host: the host's loop runs the raised event, the call returns once Finished is sent.
            sniffer.RunTransfer("", AnalysisSmxTransferTests.SettingsXml(New REX.DRevit2Robot.RobotTransferSettings()), GetType(REX.DRevit2Robot.RobotTransfer).Assembly.Location)
            Dim callBack As Object = args(3)
            Assert.True(callBack.Started AndAlso callBack.Finished)
            Assert.Equal("", callBack.ErrorMessage)
            Assert.Contains("<Bar Id=""3"" RevitId=""44""", callBack.StrOutSMX)

            Revit2RobotConnectorApplication.Cancelled = False
            sniffer.Cancel()
            Assert.True(Revit2RobotConnectorApplication.Cancelled)
            CType(args(2), ServiceModel.ICommunicationObject).Abort()
        End Using
    End Sub

End Class
