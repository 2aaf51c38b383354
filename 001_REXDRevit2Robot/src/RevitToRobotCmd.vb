' Sends a Revit structural model to a Robot application or to a file, or hands the update
' direction to the update commands. RevitToRobotCmd.Execute resets the shared Revit2Robot state,
' prepares options and parameters, and shows the options dialog unless silent mode is on.
' ExecuteSilent then picks one of four transfer classes by subject, direction and file mode. Those
' classes report back through Revit2Robot's shared result, which they read with GetRevitResult and
' GetRevitMessage. Text comparison makes string tests here case-insensitive, including the
' cancellation message check and the blank file-name tests.
Option Compare Text

Imports System.ComponentModel
Imports REX.Common.Engine.Support
Imports REX.Common

''' <summary>
''' Transfers the model straight into a running Robot application, through SMX or through the older
''' parameter-based export chosen by the inherited UseSMX flag.
''' </summary>
Public Class SendToRobot
    Inherits RevitTransfer
    Sub New(useSmx As Boolean)
        MyBase.New(useSmx)
    End Sub

    ''' <summary>
    ''' Walks groups recursively, so nested groups are flattened in visit order with each group id
    ''' ahead of its members: group G holding A and group H, where H holds B, gives G, A, H, B.
    ''' </summary>
    Private Sub AddToSelection(ByRef selection As Generic.List(Of Autodesk.Revit.DB.ElementId), element As Autodesk.Revit.DB.ElementId)
        selection.Add(element)

        Dim arevitElement = RevitUtl.TheRevitDocument.GetElement(element)
        If TypeOf arevitElement Is Autodesk.Revit.DB.Group Then
            Dim memberIds As IList(Of Autodesk.Revit.DB.ElementId) = (CType(arevitElement, Autodesk.Revit.DB.Group)).GetMemberIds()
            ' The group's own id has already been added, so a group that reports no member list
            ' still takes part in the export.
            If memberIds Is Nothing Then Return
            For Each memberId In memberIds
                AddToSelection(selection, memberId)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The result stays Failed unless the try block runs to its end (bChecked False) and bSuccess
    ''' holds, in which case the shared Revit2Robot result and message are returned. When an
    ''' exception is caught, bSuccess stays True but bChecked stays True, so the method returns
    ''' Failed with the message set in the catch and shows no dialog.
    ''' </summary>
    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal Elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result
        Dim revitApp = commandData.Application.Application
        Dim res As Autodesk.Revit.UI.Result = Autodesk.Revit.UI.Result.Failed
        'Send to robot functionality.
        Dim bSuccess = True
        Dim bChecked = True
        Dim appPtr As RobotOM.RobotApplication
        Dim smx As Autodesk.SMX.Core.Model

        Try
            If (bSuccess) Then
                ' Every path that clears bSuccess hides the progress first, because the final
                ' ProgressHide only runs when bSuccess is still True.
                Progress.ProgressShow()
                ' Ensure that revit is active application over the other ones
                RevitUtl.RevitAppActivate()
                Progress.SetProgressHeader(My.Resources.R2R_SEND)
                Revit2Robot.TheRevitParameters.PAR_Debug = False
                'report result of transformation to the robot
                'on success show report message and report the robot 

                Progress.SetProgressText(My.Resources.R2R_Export)
                If Me.UseSMX Then
                    appPtr = New RobotOM.RobotApplication
                    ' A failed version or licence check has already shown its own message, and the
                    ' not-sent box follows at the end.
                    If Not CheckEntitlements(appPtr) Then
                        Progress.ProgressHide()
                        bSuccess = False
                    Else
                        smx = Nothing
                        Using smxExproter = New Autodesk.SMX.RvtNewAM.SMXExporter(RevitUtl.TheRevitDocument, Me)
                            ' Only the current selection with an active filter restricts the
                            ' export. Selected groups are expanded into their members first. In
                            ' every other case the whole document is exported.
                            If Revit2Robot.TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection AndAlso Not Revit2Robot.TheFilter.NoFilter Then
                                Dim selectedElementsIds As List(Of Autodesk.Revit.DB.ElementId) = New List(Of Autodesk.Revit.DB.ElementId)
                                For Each selementId In commandData.Application.ActiveUIDocument.Selection.GetElementIds()
                                    AddToSelection(selectedElementsIds, selementId)
                                Next
                                smx = smxExproter.ExportToSmx(selectedElementsIds, False)
                            Else
                                smx = smxExproter.ExportToSmx()
                            End If
                        End Using

                        ' The epilog step runs only after Robot reports a successful import.
                        If ExecuteInRobot(smx, appPtr) Then
                            TransferEpilog.RST2RSA(False, RevitUtl.TheRevitDocument, Nothing)
                        Else
                            Progress.ProgressHide()
                            bSuccess = False
                        End If
                    End If
                Else
                    ' The older export may write to the document, so it runs inside a Revit
                    ' transaction. It gets an empty file name, whereas the file variant passes the
                    ' chosen path.
                    Using transaction As New Autodesk.Revit.DB.Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                        transaction.Start()
                        Revit2Robot.Revit2RobotExport("")
                        transaction.Commit()
                    End Using
                End If
                ' Marks that the transfer ran to its end, so the shared result and message are
                ' read afterwards.
                bChecked = False
            End If

        Catch ex As Exception

            ' Robot being unreachable is the only case that also stores Failed in the shared
            ' result. Any other error gets the generic message.
            If clRSACheck.IsRobotAccessible() = False Then
                Revit2Robot.m_resultMessage = My.Resources.R2R_ERROR_NO_ROBOT
                Revit2Robot.m_result = Autodesk.Revit.UI.Result.Failed
                message = Revit2Robot.m_resultMessage
            Else
                message = My.Resources.R2R_GP
            End If

            Revit2Robot.TheLogger.Log(REXLogger.Level.lvERROR, message, ex)
        End Try
        If (bSuccess) Then
            Progress.ProgressHide()
            If Not bChecked Then
                message = Revit2Robot.GetRevitMessage()
                res = Revit2Robot.GetRevitResult()
            End If
            RevitUtl.RevitAppActivate()
            ' The finished report is shown only in interactive runs, so journal playback is not
            ' blocked. Robot is brought to the front in both cases.
            If res = Autodesk.Revit.UI.Result.Succeeded Then
                If Revit2Robot.TheRevitJournal.UserInteraction Then RevitUtl.RevitUtl_ShowFinishedMessageAndReport(My.Resources.R2R_SendFinished)
                Revit2RobotRSAOnly.RobotAppActivate()
            End If
        Else
            ' Unlike the file variant, this box is not gated by UserInteraction.
            MsgBox(My.Resources.R2R_STRUCTURE_NOT_SENT, MsgBoxStyle.Exclamation, My.Resources.R2R_TITLE)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Rejects a Robot version of 14.99 or below, so 14.6 fails and 15 passes. For a 360
    ''' installation it requires the building entitlement, showing a separate message for not
    ''' entitled and for any other non-entitled status. Each rejection shows its message and returns
    ''' False.
    ''' </summary>
    Public Shared Function CheckEntitlements(robotApp As RobotOM.RobotApplication) As Boolean
        If Not (CType(robotApp, RobotOM.IRobotApplication)).Version > 14.99 Then
            MessageBox.Show(RevitUtl.TheRevitI32Window, My.Resources.R2R_ERROR_NO_ROBOT, My.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        If (CType(robotApp, RobotOM.IRobotApplication)).Is360 Then

            Dim eLicenseEntitlementStatus = (CType(robotApp, RobotOM.IRobotApplication)).LicenseCheckEntitlement(RobotOM.IRobotLicenseEntitlement.I_LE_BUILDING360)

            If eLicenseEntitlementStatus <> RobotOM.IRobotLicenseEntitlementStatus.I_LEST_IS_ENTITLED Then

                If eLicenseEntitlementStatus = RobotOM.IRobotLicenseEntitlementStatus.I_LEST_IS_NOT_ENTITLED Then
                    MessageBox.Show(RevitUtl.TheRevitI32Window, My.Resources.R2R_ERROR_360_NOT_ENTITLED, My.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    MessageBox.Show(RevitUtl.TheRevitI32Window, My.Resources.R2R_ERROR_360_LOGIN_REQUIRED, My.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                Return False
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Picks one of two import routes by Robot version. Above 14.6, the model and the settings are
    ''' handed as XML strings to a background worker, and this thread waits for it. At 14.6 or
    ''' below, SMXImporter runs directly on this thread. Either way the view is set up afterwards,
    ''' and False means cancelled or not imported.
    ''' </summary>
    Private Function ExecuteInRobot(smx As Autodesk.SMX.Core.Model, robotApp As RobotOM.IRobotApplication) As Boolean
        Dim bSuccess As Boolean = True
        ' The COM interface uses -1 for true.
        robotApp.Visible = -1
        If Not (robotApp.Version <= 14.6) Then
            Dim smxC = CType(robotApp.Project, RobotOM._IRobotSMX)

            Dim bw As New RobotBackgroundWorker(Me)
            AddHandler bw.DoWork,
                New DoWorkEventHandler(AddressOf bw.bw_DoWorkSend)
            AddHandler bw.RunWorkerCompleted,
                New RunWorkerCompletedEventHandler(AddressOf bw.bw_RunWorkerCompleted)

            ' Both cultures are captured on the calling thread before the worker starts, so the
            ' stored values are the main thread's.
            mainThreadUICultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
            mainThreadCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

            ' A new frame BIM project is created only when none is open, and its preferences are
            ' then synchronised with the application's.
            If Not robotApp.Project.IsActive Then
                robotApp.Project.[New](RobotOM.IRobotProjectType.I_PT_FRAME_BIM)
                ProjectInfo.SynchronizeSettings(robotApp.Project.Preferences, robotApp.Preferences)
            End If

            Dim settings = New RobotTransferSettings()
            ' Direction is changed only for sending. Otherwise the default from
            ' RobotTransferSettings is serialised.
            If Revit2Robot.TheCommonOptions.IsTransferDirSend Then
                settings.Direction = RobotTransferSettings.EDirection.Send
            End If

            ' The settings cross to the worker as an XML string, matching the model string set
            ' below.
            Dim xmlSerializer = New System.Xml.Serialization.XmlSerializer(settings.[GetType]())
            Dim writer = New System.IO.StringWriter()
            xmlSerializer.Serialize(writer, settings)
            writer.Close()

            bw.runWorkerSMX = smx.ExportToXmlString()
            bw.runWorkerSettings = writer.ToString()
            bw.RunWorkerAsync()

            ' Polls until the worker signals completion. DoEvents keeps the Revit window
            ' processing messages, and Sleep(1) avoids a tight spin.
            While Not bw.runWorkerIsCompleted
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(1)
            End While
            If bw.runWorkerError IsNot Nothing Then
                ' Cancellation is recognised only by this message text. It returns False and
                ' stores Cancelled, while any other worker error is rethrown into Execute's catch.
                If bw.runWorkerError.Message = "importfromsmx.cancelled" Then
                    bSuccess = False
                    Revit2Robot.m_result = Autodesk.Revit.UI.Result.Cancelled
                Else
                    Throw bw.runWorkerError
                End If
            End If
        Else
            If Not robotApp.Project.IsActive Then
                robotApp.Project.[New](RobotOM.IRobotProjectType.I_PT_FRAME_BIM)
            End If
            Using smxImpoter = New Autodesk.SMX.RSA.SMXImporter(smx, CType(robotApp, RobotOM.RobotApplication), Me)

                ' Any transfer result other than Success counts as failure. The importer is
                ' disposed by the Using block either way.
                Dim transferResult = smxImpoter.ImportFromSMX(True, Nothing, Nothing, Nothing)
                If transferResult <> Autodesk.SMX.Core.ETransferResult.Success Then
                    bSuccess = False
                End If
            End Using
        End If

        ' Runs after both routes, including a failed import. The view is shown only if Robot
        ' returns one for the shared view index.
        Dim robotView = robotApp.Project.ViewMngr.GetView(Revit2Robot.RM_ViewIndex)
        If robotView IsNot Nothing Then
            robotView.Visible = -1
            robotView.Projection = RobotOM.IRobotViewProjection.I_VP_ISOMETRIC_SW
            robotView.Redraw(1)
        End If

        ' Hands Robot over to the user once the automated import is finished.
        robotApp.UserControl = True
        Return bSuccess
    End Function
End Class

''' <summary>
''' Writes the model to a file instead of to Robot: an encrypted SMX file, or the older export
''' written to the given path.
''' </summary>
Public Class SendToRobotFile
    Inherits RevitTransfer

    Sub New(useSmx As Boolean)
        MyBase.New(useSmx)
    End Sub

    Public Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal Elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result
        Dim res As Autodesk.Revit.UI.Result = Autodesk.Revit.UI.Result.Failed
        Dim revitApp = commandData.Application.Application

        'Send to robot functionality.
        Dim sFileName As String = Revit2Robot.TheFilePath

        ' An empty or blank path (for example the one cleared at command start) makes RevitUtl
        ' take part in choosing a path. If the name is still blank afterwards, nothing is exported
        ' and the not-saved message is shown in interactive runs.
        If Trim(sFileName) = "" Then
            RevitUtl.SetFilePath(sFileName, Me.UseSMX, False)
        End If

        If Trim(sFileName) <> "" Then
            Dim bSuccess As Boolean = True
            Dim bChecked As Boolean = True

            Dim smx As Autodesk.SMX.Core.Model
            Try

                If (bSuccess) Then
                    Progress.ProgressShow()
                    ' Ensure that revit is active application over the other ones
                    RevitUtl.RevitAppActivate()
                    If Me.UseSMX Then
                        Progress.SetProgressHeader(My.Resources.R2R_SEND_SMX)
                    Else
                        Progress.SetProgressHeader(My.Resources.R2R_SEND)
                    End If
                    Revit2Robot.TheRevitParameters.PAR_Debug = False

                    Progress.SetProgressText(My.Resources.R2R_ExportFile)
                    If Me.UseSMX Then

                        Using smxExproter = New Autodesk.SMX.RvtNewAM.SMXExporter(RevitUtl.TheRevitDocument, Me)
                            smx = Nothing
                            ' Unlike SendToRobot, selected ids are passed as they are, without
                            ' expanding groups into their members.
                            If Revit2Robot.TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection AndAlso Not Revit2Robot.TheFilter.NoFilter Then
                                Dim selectedElementsIds As List(Of Autodesk.Revit.DB.ElementId) = New List(Of Autodesk.Revit.DB.ElementId)
                                For Each selementId In commandData.Application.ActiveUIDocument.Selection.GetElementIds()
                                    selectedElementsIds.Add(selementId)
                                Next
                                smx = smxExproter.ExportToSmx(selectedElementsIds, False)
                            Else
                                smx = smxExproter.ExportToSmx()
                            End If

                            ' The encrypted file goes to the chosen path. With bDecryptedSMX set,
                            ' a plain copy is also written beside it, so model.smxx also yields
                            ' model.smx.
                            smx.SaveAsEncrypted(sFileName, "SMX_PASSWORD_PLACEHOLDER")
                            If bDecryptedSMX Then
                                smx.SaveAs(IO.Path.ChangeExtension(sFileName, "smx"))
                            End If
                        End Using
                    Else
                        Using transaction As New Autodesk.Revit.DB.Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                            transaction.Start()
                            ' Here the older export receives the chosen file path and runs inside
                            ' its own transaction.
                            Revit2Robot.Revit2RobotExport(sFileName)
                            transaction.Commit()
                        End Using
                    End If
                    bChecked = False
                End If

            Catch ex As Exception
                message = My.Resources.R2R_GP
                Revit2Robot.TheLogger.Log(REXLogger.Level.lvERROR, message, ex)
            End Try
            If (bSuccess) Then
                Progress.ProgressHide()
                ' bChecked still True means an exception stopped the export, so the generic
                ' message replaces anything set before and the result stays Failed.
                If bChecked Then
                    message = My.Resources.R2R_GP
                Else
                    message = Revit2Robot.GetRevitMessage
                    res = Revit2Robot.GetRevitResult
                    If res = Autodesk.Revit.UI.Result.Succeeded Then
                        If Revit2Robot.TheRevitJournal.UserInteraction Then RevitUtl.RevitUtl_ShowFinishedMessageAndReport(My.Resources.R2R_SendFinished)
                    End If
                End If
            Else
                If Revit2Robot.TheRevitJournal.UserInteraction Then MsgBox(My.Resources.R2R_FILE_NOT_SAVED, MsgBoxStyle.Exclamation, My.Resources.R2R_TITLE)
            End If
        Else
            If Revit2Robot.TheRevitJournal.UserInteraction Then MsgBox(My.Resources.R2R_FILE_NOT_SAVED, MsgBoxStyle.Exclamation, My.Resources.R2R_TITLE)
        End If
        Return res
    End Function
End Class

''' <summary>
''' The Revit external command entry point. It prepares the shared state, collects options
''' interactively or from stored parameters, and dispatches the transfer.
''' </summary>
Public Class RevitToRobotCmd
    Implements Autodesk.Revit.UI.IExternalCommand

    ''' <summary>
    ''' Evaluated when Revit creates the command: holding Ctrl at launch selects the older
    ''' parameter-based transfer, and not holding it selects SMX.
    ''' </summary>
    Protected bUseSMX As Boolean = Not My.Computer.Keyboard.CtrlKeyDown

    Function Execute(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String,
        ByVal Elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result _
        Implements Autodesk.Revit.UI.IExternalCommand.Execute

        ' The REX assemblies are initialised before any other REX or Robot code runs.
        Dim assemblies As REXAssemblies = New REXAssemblies()
        assemblies.Initialize()

        Dim res As Autodesk.Revit.UI.Result = Autodesk.Revit.UI.Result.Failed

        If bUseSMX Then clOptions.UseRevitParams = False
        Revit2Robot.InitRevitContext()
        ' Each run starts as a success with no message and no file; later steps may overwrite these.
        Revit2Robot.m_resultMessage = ""
        Revit2Robot.m_result = Autodesk.Revit.UI.Result.Succeeded
        Revit2Robot.TheFilePath = ""
        ' If binding the command data fails while Robot is unreachable, the command ends Failed.
        ' Otherwise the call is repeated once, and a second exception goes straight back to Revit.
        Try
            Revit2Robot.TheRevitJournal.SetCommandData(commandData)
        Catch ex As Exception
            If clRSACheck.IsRobotAccessible() = False Then
                message = My.Resources.R2R_ERROR_NO_ROBOT
                res = Autodesk.Revit.UI.Result.Failed
                Return res
            End If
            Revit2Robot.TheRevitJournal.SetCommandData(commandData)
        End Try

        ' Logger, log, document and option objects are created anew on each run, so nothing
        ' carries over from a previous command.
        Revit2Robot.TheLog = New clLog()
        Revit2Robot.TheLogger = New REXLogger()
        Revit2Robot.SetRevitDocument(commandData)

        Revit2Robot.TheCommonOptions = New clCommonOptions()
        Revit2Robot.TheSendOptions = New clSendOptions()
        Revit2Robot.TheUpdateOptions = New clUpdateOptions()

        ' The older transfer keeps its options in parameters of the document: their bindings and
        ' the values the dialogs store are written in one transaction, ended before the transfer.
        Dim optionsTransaction As New Autodesk.Revit.DB.Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
        ' Only the older mode opens this transaction, and each later commit checks HasStarted so
        ' the SMX mode never commits it.
        If Not bUseSMX Then optionsTransaction.Start()
        ' Must run after the option objects exist and the transaction is open, because it creates
        ' parameter bindings and writes default values.
        Me.PrepareToExecution()

        ' Read first only to learn whether silent mode is on. The silent branch reads all three
        ' option sets again.
        Revit2Robot.TheCommonOptions.FromParams()

        If Not Revit2Robot.TheCommonOptions.SilentMode Then

            Dim dialog As OptionsBase
            If bUseSMX Then
                dialog = New RSAIntegrationCmdsSmx()
            Else
                dialog = New RSAIntegrationCmds()
            End If

            If Not dialog Is Nothing Then
                Dim dlgResult As System.Windows.Forms.DialogResult
                RevitUtl.RevitAppActivate()

                Dim tryAgain As Boolean
                Try
                    ' The dialog is owned by the Revit window. If that throws, the window handles
                    ' and process name are logged and the dialog is shown once more without an
                    ' owner.
                    dlgResult = dialog.ShowDialog(RevitUtl.TheRevitI32Window)
                    tryAgain = False
                Catch ex As Exception
                    tryAgain = True
                    Dim errorMessage As String = "ShowDialog exception!"
                    errorMessage += String.Format("CtxWindowHandle: {0:X}; ", RevitUtl.TheRevitI32Window.Handle)
                    errorMessage += String.Format("CPWindowHandle: {0:X}; ", Process.GetCurrentProcess().MainWindowHandle)
                    errorMessage += String.Format("CPName: {0};", Process.GetCurrentProcess().ProcessName)
                    Revit2Robot.TheLogger.Log(REXLogger.Level.lvCRITICAL, errorMessage, ex)
                End Try
                If (tryAgain) Then
                    'Workaround (sorry, do not have better sousion at this moment for this WinXP problem).
                    Try
                        dlgResult = dialog.ShowDialog()
                        tryAgain = False
                    Catch exa As Exception
                        tryAgain = True
                        Dim errorMessage As String = "ShowDialog exception!"
                        errorMessage += String.Format("CtxWindowHandle: {0:X};", RevitUtl.TheRevitI32Window.Handle)
                        errorMessage += String.Format("CPWindowHandle: {0:X};", Process.GetCurrentProcess().MainWindowHandle)
                        errorMessage += String.Format("CPName: {0};", Process.GetCurrentProcess().ProcessName)
                        Revit2Robot.TheLogger.Log(REXLogger.Level.lvCRITICAL, errorMessage, exa)
                    End Try
                End If

                Revit2Robot.TheRegressionTest.AfterDialogAction()
                ' The options transaction has to be committed before the transfer, which starts
                ' its own Revit transaction on the same document.
                If optionsTransaction.HasStarted() Then optionsTransaction.Commit()

                Dim allowExecution As Boolean = True

                ' When the dialog reports that it removed the SMX data, the command ends as
                ' succeeded without any transfer.
                If bUseSMX AndAlso CType(dialog, RSAIntegrationCmdsSmx).SMXRemoved Then
                    res = Autodesk.Revit.UI.Result.Succeeded
                    allowExecution = False
                End If

                ' If both dialog attempts threw, the result stays Failed. A dialog closed with
                ' anything other than OK counts as Succeeded.
                If allowExecution AndAlso Not tryAgain Then

                    If dlgResult = Windows.Forms.DialogResult.OK Then
                        RevitUtl.RevitAppActivate()
                        res = Me.ExecuteSilent(commandData, message, Elements)
                    Else
                        res = Autodesk.Revit.UI.Result.Succeeded
                    End If

                End If
                dialog.Dispose()
                RevitUtl.RevitAppActivate()
            End If
        Else
            ' Silent mode takes all options and the file path from stored parameters, suspends the
            ' progress display, and skips the dialog.
            Progress.SetProgressSuspended(True)
            Revit2Robot.TheCommonOptions.FromParams()
            Revit2Robot.TheSendOptions.FromParams()
            Revit2Robot.TheUpdateOptions.FromParams()
            Revit2Robot.TheFilePath = CStr(Revit2Robot.TheCommonOptions.SilentModeFileName)
            If optionsTransaction.HasStarted() Then optionsTransaction.Commit()
            res = Me.ExecuteSilent(commandData, message, Elements)
        End If

        Return res
    End Function


    ''' <summary>
    ''' The order matters: the selection filter and the project info element come before parameter
    ''' setup. The REX shared parameter file is active while the extension GUID is read, and
    ''' RMParams.txt is assigned before the option bindings are created. Defaults fill only unset
    ''' parameters, and the element prescan runs last.
    ''' </summary>
    Private Sub PrepareToExecution()

        Revit2Robot.TheRegressionTest.BeforeShowDialogAction()

        Revit2Robot.PrepareRevitSelectionFilter()

        RevitUtl.TheRevitProjectInfoElement = Nothing
        RevitUtl.TheRevitProjectInfoElement = RevitUtl.GetProjectInfoElement()

        Revit2Robot.TheRevitParameters.RevitParametersInit()
        Revit2Robot.TheRevitParameters.AssignSharedParameterFile(Revit2Robot.TheRevitParameters.GetREXParamsName())
        Revit2Robot.TheRevitParameters.GetExtensionsParameterGUID()
        Revit2Robot.TheRevitParameters.AssignSharedParameterFile("RMParams.txt")
        ProjectInfo.SetCommonOptionsInProjectInfoInstanceBindings()
        ProjectInfo.SetSendOptionsInProjectInfoInstanceBindings()
        ProjectInfo.SetUpdateOptionsInProjectInfoInstanceBindings()

        Dim optionsmngr As New clOptions

        'no Params bootstrap
        optionsmngr.SetParamIfHasNoValue("SOptMaterials", 1)
        optionsmngr.SetParamIfHasNoValue("SOptDeadLoadCase", 1)
        optionsmngr.SetParamIfHasNoValue("SOptReleases", 2)

        Revit2Robot.PreScanRSTElements()
    End Sub

    ''' <summary>
    ''' Routes by subject, direction and file mode. For example, Model, send and file mode gives
    ''' SendToRobotFile, while Model, update and Robot mode gives UpdateFromRobot. Reinforcement,
    ''' connection and any other subject return Failed without doing anything.
    ''' </summary>
    Private Function ExecuteSilent(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData,
            ByRef message As String,
            ByVal Elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result

        Dim result As Autodesk.Revit.UI.Result
        If Revit2Robot.TheCommonOptions.TransferSubject = clCommonOptions.TransferSubjectEnum.Model Then
            If Revit2Robot.TheCommonOptions.IsTransferDirSend Then
                If Revit2Robot.TheCommonOptions.IsFileMode Then
                    Dim sendFile = New SendToRobotFile(Me.bUseSMX)
                    result = sendFile.Execute(commandData, message, Elements)
                Else
                    Dim sendRobot = New SendToRobot(Me.bUseSMX)
                    result = sendRobot.Execute(commandData, message, Elements)
                End If
            Else
                If Revit2Robot.TheCommonOptions.IsFileMode Then
                    Dim updateFile = New UpdateFromRobotFile(Me.bUseSMX)
                    result = updateFile.Execute(commandData, message, Elements)
                Else
                    Dim updateRobot = New UpdateFromRobot(Me.bUseSMX)
                    result = updateRobot.Execute(commandData, message, Elements)
                End If
            End If
        ElseIf Revit2Robot.TheCommonOptions.TransferSubject = clCommonOptions.TransferSubjectEnum.ReinforcementProject Then
            result = Autodesk.Revit.UI.Result.Failed
        ElseIf Revit2Robot.TheCommonOptions.TransferSubject = clCommonOptions.TransferSubjectEnum.ConnectionProject Then
            result = Autodesk.Revit.UI.Result.Failed
        Else
            result = Autodesk.Revit.UI.Result.Failed
        End If
        Return result
    End Function

End Class
