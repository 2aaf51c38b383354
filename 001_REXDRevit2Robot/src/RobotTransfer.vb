' Moves a structural model between the Robot application and a CAD host, in either direction. The
' transfer runs either live over a duplex net.tcp service channel or through an SMX file on disk.
' Run picks the path from the transfer direction and from whether a file name is set, shows
' progress, and ends with a summary box built from the log. Cancellations travel as
' OperationCanceledException; other exceptions are logged. The class is also the IObserver given
' to the SMX importer and exporter, so their progress and messages come back through Message and
' their questions through Confirm. Option Compare Text makes every = string comparison here
' case-insensitive, including the host error codes and module names.
Option Compare Text

Imports System.IO
Imports Autodesk.REX.Framework
Imports Autodesk.SMX
Imports Autodesk.SMX.Core
Imports Autodesk.SMX.RSA
Imports REX.Common
Imports REX.DRevit2Robot.REX.Common

Public Class RobotTransfer: Implements IDisposable, IObserver

    ''' <summary>
    ''' Seconds RobotDoEvents waits for the host to report Started before asking whether to keep
    ''' waiting. It is multiplied by 1000 to compare with Environment.TickCount milliseconds.
    ''' </summary>
    Private Const RevitResponseTimeout As Integer = 60

    ''' <summary>
    ''' Typed As Object, so calls such as Log.Finish, Log.AnyErrors and Log.AddWarning are resolved
    ''' at run time; the constructor casts the same instance to clLog for the progress wrapper.
    ''' </summary>
    Private Log As Object = New clLog
    Private Logger As Object = New REXLogger()
    Private RexContext As REXContext
    Private Progress As RobotProgress
    Private transferSettings As RobotTransferSettings
    Private mainWindow As RobotI32Window

    ''' <summary>
    ''' Starts as whether Alt was held when the instance was created; the constructor can only turn
    ''' it on. Once on, SMX files are read plain, and writing also saves a plain copy.
    ''' </summary>
    Protected bDecryptedSMX As Boolean = My.Computer.Keyboard.AltKeyDown

    ' To detect redundant calls
    Private disposedValue As Boolean

    Public Sub New(context As REXContext, transferSettingsPar As RobotTransferSettings, bDecryptedSMX_ As Boolean)
        RexContext = context
        transferSettings = transferSettingsPar
        ' Wraps the progress tool of the application context held by the global Progress type,
        ' together with this instance's log.
        Progress = New RobotProgress(Global.REX.DRevit2Robot.Progress.m_REXAppContext.Engine.System.Tools.Progress, CType(Log, clLog))
        ' Effectively an OR: the argument can set the flag but never clears a True left by the Alt
        ' key.
        If Not bDecryptedSMX Then bDecryptedSMX = bDecryptedSMX_
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' With a Selection update scope, passes the ids of the selected nodes and of the objects
    ''' selected under type code -2, so only those take part in the import. Otherwise both lists are
    ''' Nothing and the whole model is in scope.
    ''' </summary>
    Public Function RunImport(ByVal importer As SMXImporter, robotApp As RobotOM.RobotApplication, updateAspectSelection As Core.UpdateAspectSelection) As Core.ETransferResult
        If transferSettings.UpdateSettings.UpdateScope = RobotUpdateSettings.EUpdateScope.Selection Then
            Dim robInitialSelection As RobotOM.RobotSelection = CType(robotApp.Project, RobotOM.RobotProject).Structure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
            Dim robInitialSelection2 As RobotOM.RobotSelection = CType(robotApp.Project, RobotOM.RobotProject).Structure.Selections.Get(CType(-2, RobotOM.IRobotObjectType))

            Return importer.ImportFromSMX(True, RobotSelection2List(robInitialSelection), RobotSelection2List(robInitialSelection2), updateAspectSelection)
        End If
        Return importer.ImportFromSMX(True, Nothing, Nothing, updateAspectSelection)
    End Function

    ''' <summary>
    ''' Takes one of four paths. Update with no file pulls the model live from the host, and Update
    ''' with a file reads it from SMX. Any other direction with no file sends it live to the host,
    ''' and with a file writes it to SMX. Progress is shown over the Robot main window, which may be
    ''' Nothing.
    ''' </summary>
    Public Sub Run()
        mainWindow = RobotI32Window.MainWindowOrNothing()
        Progress.Show(mainWindow)
        Try
            If transferSettings.Direction = RobotTransferSettings.EDirection.Update Then
                If transferSettings.SmxxFileName Is Nothing Then
                    Global.REX.DRevit2Robot.Progress.SetProgressHeader(My.Resources.Resources.R2R_UPDATE_REVIT)
                    RunUpdateFromRevitProcess(mainWindow)
                Else ' transferSettings.SmxxFileName не Nothing
                    Global.REX.DRevit2Robot.Progress.SetProgressHeader(My.Resources.Resources.R2R_UPDATE_SMX)

                    Dim model As Core.Model
                    ' Plain loading only when the plain flag is on; otherwise the file must be
                    ' encrypted with the fixed password.
                    If bDecryptedSMX Then
                        model = Core.Model.Load(transferSettings.SmxxFileName)
                    Else
                        model = Core.Model.LoadEncrypted(transferSettings.SmxxFileName, "SMX_PASSWORD_PLACEHOLDER")
                    End If

                    Dim robotApp As New RobotOM.RobotApplication()

                    ' The per-aspect update choices are read from the registry on each run.
                    Dim updateAspectSelection As Core.UpdateAspectSelection = Core.UpdateAspectSelection.LoadFromRegistry()

                    Using importer As New SMXImporter(model, robotApp, Me)
                        ' After a normal import the section mapping dialog is offered, and any
                        ' failure in it is swallowed so the summary still follows. Any other
                        ' result raises an empty-message cancel, which ends Run silently.
                        If RunImport(importer, robotApp, updateAspectSelection) = Core.ETransferResult.Normal Then
                            Try
                                RobotTransferUtility.ShowSectionMappingDialog(robotApp, model, Global.REX.DRevit2Robot.Progress.m_REXAppContext, Me)
                            Catch
                            End Try
                        Else
                            Throw New OperationCanceledException("")
                        End If
                    End Using


                End If
            Else 'Robot ==>> Revit
                If transferSettings.SmxxFileName Is Nothing Then
                    Dim ProceedWithExport As Boolean = True

                    ' Kept in shared fields of Revit2RobotRSAOnly, so SetUpdateResults and the
                    ' exporter below work on the same application and structure.
                    Revit2RobotRSAOnly.TheRobotApplication = New RobotOM.RobotApplication()
                    Revit2RobotRSAOnly.TheRobotStructure = CType(Revit2RobotRSAOnly.TheRobotApplication.Project, RobotOM.RobotProject).Structure
                    If transferSettings.Direction = RobotTransferSettings.EDirection.SendWithResults Then
                        ' A cancelled results dialog sends nothing and ends quietly, without the
                        ' summary dialog below.
                        If Not Revit2RobotRSAOnly.SetUpdateResults(False, transferSettings) Then 'по умолчанию результаты NotAvaible
                            Throw New OperationCanceledException("")
                        End If
                    End If
                    If ProceedWithExport Then
                        Global.REX.DRevit2Robot.Progress.SetProgressHeader(My.Resources.Resources.R2R_SEND_TO_REVIT)
                        ' Attaching first means that a missing connector folder or a host that is
                        ' not running cancels before any export work is done.
                        Dim revit As Process = AttachToRevitProcess(mainWindow)

                        Using exporter As New Autodesk.SMX.RSA.SMXExporter(Revit2RobotRSAOnly.TheRobotApplication, Me)

                            Dim model As Core.Model
                            If transferSettings.SendSettings.SendScope = RobotSendSettings.ESendScope.Selection Then
                                Dim robInitialSelection As RobotOM.RobotSelection = CType(Revit2RobotRSAOnly.TheRobotApplication.Project, RobotOM.RobotProject).Structure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
                                Dim robInitialSelection2 As RobotOM.RobotSelection = CType(Revit2RobotRSAOnly.TheRobotApplication.Project, RobotOM.RobotProject).Structure.Selections.Get(CType(-2, RobotOM.IRobotObjectType))

                                model = exporter.ExportToSmx(RobotSelection2List(robInitialSelection), RobotSelection2List(robInitialSelection2))
                            Else
                                model = exporter.ExportToSmx()
                            End If

                            ' The whole model travels as one XML string, bounded by the binding's
                            ' 1,000,000,000-byte message limits set in CreateRobotSniffer.
                            Dim strSMX As String = model.ExportToXmlString()
                            RunExportInRevitProcess(mainWindow, revit, strSMX)
                        End Using
                    End If
                Else ' transferSettings.SmxxFileName не Nothing
                    Global.REX.DRevit2Robot.Progress.SetProgressHeader(My.Resources.Resources.R2R_SEND_SMX)
                    Dim robotApp As New RobotOM.RobotApplication()
                    Using exporter As New Autodesk.SMX.RSA.SMXExporter(robotApp, Me)

                        Dim model As Core.Model
                        If transferSettings.SendSettings.SendScope = RobotSendSettings.ESendScope.Selection Then
                            Dim robInitialSelection As RobotOM.RobotSelection = CType(robotApp.Project, RobotOM.RobotProject).Structure.Selections.Get(RobotOM.IRobotObjectType.I_OT_NODE)
                            Dim robInitialSelection2 As RobotOM.RobotSelection = CType(robotApp.Project, RobotOM.RobotProject).Structure.Selections.Get(CType(-2, RobotOM.IRobotObjectType))

                            model = exporter.ExportToSmx(RobotSelection2List(robInitialSelection), RobotSelection2List(robInitialSelection2))
                        Else
                            model = exporter.ExportToSmx()
                        End If

                        ' Plain mode saves the plain file under the given name and an encrypted
                        ' copy with the extension changed to smxx. For example, model.smx gives
                        ' model.smx and model.smxx. A name already ending in .smxx makes both
                        ' saves target the same path.
                        If bDecryptedSMX Then
                            model.SaveAs(transferSettings.SmxxFileName)
                            model.SaveAsEncrypted(System.IO.Path.ChangeExtension(transferSettings.SmxxFileName, "smxx"), "SMX_PASSWORD_PLACEHOLDER")
                        Else
                            model.SaveAsEncrypted(transferSettings.SmxxFileName, "SMX_PASSWORD_PLACEHOLDER")
                        End If
                    End Using
                End If
            End If

            Progress.Hide()

            ' Finish comes before AnyErrors and AnyWarnings are queried. Errors outrank warnings,
            ' which outrank the information case, in choosing the icon and the two message lines.
            Log.Finish()
            Dim _style As MsgBoxStyle = MsgBoxStyle.YesNo
            Dim _tmp As String = ""
            If Log.AnyErrors Then
                _style = _style Or MsgBoxStyle.Critical
                _tmp &= My.Resources.Resources.R2R_FinishedMessage01
                _tmp &= vbCr
                _tmp &= My.Resources.Resources.R2R_FinishedMessage02
            ElseIf Log.AnyWarnings Then
                _style = _style Or MsgBoxStyle.Exclamation
                _tmp &= My.Resources.Resources.R2R_FinishedMessage03
                _tmp &= vbCr
                _tmp &= My.Resources.Resources.R2R_FinishedMessage04
            Else
                _style = _style Or MsgBoxStyle.Information
                _tmp &= My.Resources.Resources.R2R_FinishedMessage05
                _tmp &= vbCr
                _tmp &= My.Resources.Resources.R2R_FinishedMessage06
            End If
            ' Both buttons are offered; only Yes opens the log over the main window.
            If MsgBox(_tmp, _style, My.Resources.Resources.R2R_TITLE) = MsgBoxResult.Yes Then
                Log.Show(mainWindow)
            End If
        Catch oce As OperationCanceledException
            Progress.Hide()
            ' A cancel with an empty message only hides progress. This is how user cancellations
            ' and already-reported failures end; a non-empty message is shown as a warning.
            If oce.Message.Length > 0 Then
                MessageBox.Show(mainWindow, oce.Message, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            Progress.Hide()
            ' Any other exception shows only a generic text to the user; its message and stack go
            ' to the logger.
            MessageBox.Show(mainWindow, My.Resources.Resources.R2R_GP, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.Log(REXLogger.Level.lvERROR, ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the project open in a new Robot application object. It asks for confirmation only
    ''' when embedded SMX data exists, and returns True only when the user said Yes and the data was
    ''' removed. The warning text is fixed English, not a resource.
    ''' </summary>
    Public Shared Function TryRemoveEmbededSMXData(contextTitle As String) As Boolean
        Dim ret As Boolean = False
        Using smxReset As New SMXReset(New RobotOM.RobotApplication(), Nothing)
            If smxReset.IsEmbededSMXData() Then
                Dim message As String = "The current project contains information coming from a previous use of integration option." + vbCrLf +
                "You are about to remove this information from the model." + vbCrLf +
                "Are you sure you want to continue?"

                If MessageBox.Show(RobotI32Window.MainWindowOrNothing(), message, contextTitle,
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                    smxReset.RemoveEmbededSMXData()
                    ret = True
                End If
            End If
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Robot selections are indexed from 1 to Count; an empty selection gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Private Function RobotSelection2List(selection As RobotOM.RobotSelection) As List(Of Long)
        Dim robotSelectionList As New List(Of Long)
        For i As Integer = 1 To selection.Count
            robotSelectionList.Add(selection.Get(i))
        Next

        RobotSelection2List = robotSelectionList
    End Function


    ''' <summary>
    ''' Progress messages only drive the progress window and return before logging. Every other
    ''' message clears the stage, is built from its data and its type-specific content, then is
    ''' logged at its level and shown as progress text.
    ''' </summary>
    Public Sub Message(mess As Core.Message) Implements IObserver.Message
        If TypeOf mess Is ProgressMessage Then
            Dim messProgress As ProgressMessage = CType(mess, ProgressMessage)
            Select Case messProgress.Action
                Case ProgressMessage.ProgressMessageType.BeginScope
                Case ProgressMessage.ProgressMessageType.BeginStage
                    ' The stage's Count becomes the total number of steps for the bar.
                    Progress.Steps = CInt(messProgress.Count)
                    Progress.SetProgressStage(Smx2TextTranslator.GetText(messProgress.Origin) & " " & Smx2TextTranslator.GetText(messProgress.ElementType), True)
                Case ProgressMessage.ProgressMessageType.EndStage
                    Progress.SetProgressStageEmpty()
                Case ProgressMessage.ProgressMessageType.Update
                    Progress.SetProgressText(Smx2TextTranslator.GetText(messProgress.ElementType) & " " & messProgress.ElementName)
                    ' A Count below 1 still advances one step, and a Count of 3 advances three.
                    ' These steps go through the global Progress type, not the Progress field.
                    If messProgress.Count < 1 Then
                        Global.REX.DRevit2Robot.Progress.ProgressStep()
                    Else
                        For j As Integer = 1 To CInt(messProgress.Count)
                            Global.REX.DRevit2Robot.Progress.ProgressStep()
                        Next
                    End If
                Case Else
                    Progress.SetProgressStageEmpty()
            End Select
            Exit Sub
        End If
        Progress.SetProgressStageEmpty()

        ' For example, Data "Beam 12" with export content gives "Beam 12 " followed by the
        ' translated content. A transfer action message adds a space before its own text.
        Dim mss As String = ""
        If Not (mess.Data Is Nothing) Then
            mss &= mess.Data.ToString() & " "
        End If

        If TypeOf mess Is Core.ModelMessage Then
            Dim modelMess = CType(mess, Core.ModelMessage)
            mss &= modelMess.ModelMessageContent.ToString
        End If

        If TypeOf mess Is Core.ExportMessage Then
            Dim exporterMess = CType(mess, Core.ExportMessage)
            mss &= Smx2TextTranslator.GetText(exporterMess.ExportMessageContent)
        End If

        If TypeOf mess Is Core.TransferActionMessage Then
            Dim transferMess = CType(mess, Core.TransferActionMessage)
            mss &= " " & Smx2TextTranslator.GetText(transferMess)
        End If

        ' Message types other than these three are not logged, but still reach the progress text.
        Select Case mess.Type
            Case Core.Message.MessageType.Warning
                Log.AddWarning(mss)
            Case Core.Message.MessageType.Error
                Log.AddError(mss)
            Case Core.Message.MessageType.Info
                Log.AddInfo(mss)
        End Select
        Progress.SetProgressText(mss)
    End Sub

    ''' <summary>
    ''' Always answers True, so the importer and exporter are never asked to stop from here.
    ''' </summary>
    Public Function ShouldContinue() As Boolean Implements IObserver.ShouldContinue
        Dim ret As Boolean = True

        Return ret
    End Function

    Public Function Confirm(ByVal confirmation As Core.ObserverConfirmationDesc) As Boolean Implements IObserver.Confirm
        Select Case confirmation
            Case Autodesk.SMX.Core.ObserverConfirmationDesc.ModificationIncomingModelDiffers
                ' No is the default button. A Yes lets the importer go on with a model that
                ' differs from the one being updated.
                Return MessageBox.Show(mainWindow, My.Resources.Resources.R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated, My.Resources.Resources.R2R_MsgConfirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes
            Case Autodesk.SMX.Core.ObserverConfirmationDesc.AutomaticUpdateDiscardCheckNeeded
                ' The answer is the registry value named after the enum member, converted with
                ' CBool.
                Return CBool(Autodesk.REX.Framework.REXEnvironment.Current.GetRegistryData(Autodesk.SMX.Core.ObserverConfirmationDesc.AutomaticUpdateDiscardCheckNeeded.ToString))
            Case Else
                ' Any other confirmation kind is answered No, so the import does not go on.
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The environment variable naming the folder the connector add-in is installed in, where it is
    ''' not installed in its usual folder.
    ''' </summary>
    Public Const ConnectorFolderVariable As String = "SMX_CONNECTOR_FOLDER"

    ''' <summary>
    ''' The environment variable naming the CAD host's process, where it has another name than the default one.
    ''' </summary>
    Public Const CadHostProcessVariable As String = "CAD_HOST_PROCESS"

    ''' <summary>
    ''' The running CAD host: a process of that name or, as a host run by a managed runtime bears
    ''' the runtime's name, one that has a module of that name loaded. Nothing when none runs.
    ''' </summary>
    Private Shared Function FindRevitProcess() As Process
        ' The process name comes from the CAD_HOST_PROCESS variable, or is "Revit" when the
        ' variable is unset.
        Dim name As String = If(Environment.GetEnvironmentVariable(CadHostProcessVariable), "Revit")
        ' A process with the exact name wins. Otherwise every process is scanned and the first one
        ' with a module of that base name is taken, for example Revit.dll inside a runtime host.
        Return If(Process.GetProcessesByName(name).FirstOrDefault(), Process.GetProcesses().FirstOrDefault(Function(p) HasModule(p, name)))
    End Function

    Private Shared Function HasModule(process As Process, name As String) As Boolean
        Try
            ' Compares module names without their extension, case-insensitively because of Option
            ' Compare Text.
            Return process.Modules.Cast(Of ProcessModule)().Any(Function(m) System.IO.Path.GetFileNameWithoutExtension(m.ModuleName) = name)
        Catch ex As Exception
            ' A process that cannot be inspected (another user's, or one that has ended) is not it.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The folder is taken from the connector folder variable if set, else from the fixed
    ''' shared-extensions path under Program Files. Any failure in the check, not only a missing
    ''' folder, becomes a cancel carrying the installation message.
    ''' </summary>
    Private Sub CheckToolkitInstallation(mainWindow As RobotI32Window)
        'проверим, что система правильно установлена
        Try
            If Not System.IO.Directory.Exists(If(Environment.GetEnvironmentVariable(ConnectorFolderVariable), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles) & "\Common Files\Autodesk Shared\Extensions 2027\Modules\RSA\Revit2RobotConnector")) Then
                Throw New System.IO.DirectoryNotFoundException()
            End If
        Catch ex As Exception
            Progress.Hide()

            Throw New OperationCanceledException(My.Resources.Resources.R2R_GlutMustBeInstalled)
        End Try
    End Sub

    ''' <summary>
    ''' Every failure becomes a cancellation with a message for the user: a missing connector, no
    ''' host process, or a Refresh that throws. The refreshed process is returned so the send can
    ''' bring it to the front.
    ''' </summary>
    Private Function AttachToRevitProcess(mainWindow As RobotI32Window) As Process
        CheckToolkitInstallation(mainWindow)

        'Выбираем запущенный процесс Revit
        Dim revit As Process = FindRevitProcess()

        'Если Революта нет, то выходим
        If revit Is Nothing Then
            Throw New OperationCanceledException(String.Format(My.Resources.Resources.R2R_RevitNotRun, "2027"))
        End If

        'Обновляем объект Revit
        Try
            revit.Refresh()
        Catch ex As Exception
            Progress.Hide()

            Throw New OperationCanceledException(My.Resources.Resources.R2R_RevitNotFound)
        End Try

        AttachToRevitProcess = revit
    End Function

    ''' <summary>
    ''' Checks the installation, finds the host, opens the channel, announces readiness and
    ''' serializes the settings. It then asks the host to run the transfer with an empty model
    ''' string and waits. The host's model arrives in callBack.strOutSMX and is imported, after
    ''' which the host runs its epilog and a second wait follows. Every failure leaves as
    ''' OperationCanceledException.
    ''' </summary>
    Private Sub RunUpdateFromRevitProcess(mainWindow As RobotI32Window)
        CheckToolkitInstallation(mainWindow)
        Try

            'Выбираем запущенный процесс Revit
            Dim revit As Process = FindRevitProcess()

            'Если Революта нет, то выходим
            If revit Is Nothing Then
                ' Thrown as a plain Exception; the last catch below turns it into a cancellation
                ' carrying this text.
                Throw New Exception(String.Format(My.Resources.Resources.R2R_RevitNotRun, "2027"))
            End If

            Dim revitInterface As IRobotSniffer = Nothing
            Dim pipeFactory As ServiceModel.DuplexChannelFactory(Of IRobotSniffer) = Nothing
            Dim callBack As RobotSnifferCallback = Nothing

            CreateRobotSniffer(mainWindow, revitInterface, pipeFactory, callBack)

            'Информируем революту о готовности
            revitInterface.RevitIsSniffing()

            ' The settings are serialized as XML for their runtime type, so any derived settings
            ' type is sent whole.
            Dim mySerializer = New System.Xml.Serialization.XmlSerializer(transferSettings.GetType())

            Dim stTranSettings As New StringWriter
            mySerializer.Serialize(stTranSettings, transferSettings)
            stTranSettings.Close()

            ' The same callback serves the transfer wait and the epilog wait. Both flags are
            ' cleared before each call, otherwise the second wait would end at once on the
            ' first one's Finished flag.
            callBack.Finished = False
            callBack.ErrorMessage = ""
            ' In this direction the model argument is empty; the third argument is the path of
            ' this executing assembly.
            BeginCall(callBack, Sub() revitInterface.RunTransfer("", stTranSettings.ToString, System.Reflection.Assembly.GetExecutingAssembly().Location))
            ' Brings the host window to the front while it works.
            AppActivate(revit.Id)

            Try
                RobotDoEvents(mainWindow, callBack, revitInterface)
                'Если в ходе передачи произошла ошибка -> остановим передачу
                If callBack.ErrorMessage.Length > 0 Then
                    Throw New Exception(callBack.ErrorMessage)
                End If
            Catch REXEx As Exception
                Progress.Hide()

                ' The host's error code is matched without regard to case and replaced by
                ' localized text; any other error is rethrown to the outer catches.
                If REXEx.Message = "no.active.document" Then
                    Throw New Exception(My.Resources.Resources.R2R_RevitNoActiveDoc)
                Else
                    Throw
                End If
            End Try
            ' An empty or missing model string skips both the import and the epilog.
            If Not String.IsNullOrEmpty(callBack.strOutSMX) Then
                Dim model As Core.Model = Core.Model.ImportFromXmlString(callBack.strOutSMX)
                Dim robotApp As New RobotOM.RobotApplication()
                Dim updateAspectSelection As Core.UpdateAspectSelection = Core.UpdateAspectSelection.LoadFromRegistry()

                Using importer As New SMXImporter(model, robotApp, Me)
                    If RunImport(importer, robotApp, updateAspectSelection) <> Core.ETransferResult.Normal Then
                        Throw New OperationCanceledException("")
                    End If
                End Using

                callBack.Finished = False
                callBack.ErrorMessage = ""
                ' The epilog is sent the same serialized settings as the transfer.
                BeginCall(callBack, Sub() revitInterface.RunEpilog("", stTranSettings.ToString, System.Reflection.Assembly.GetExecutingAssembly().Location))
                AppActivate(revit.Id)

                Try
                    RobotDoEvents(mainWindow, callBack, revitInterface)
                    'Если в ходе передачи произошла ошибка -> остановим передачу
                    If callBack.ErrorMessage.Length > 0 Then
                        Throw New Exception(callBack.ErrorMessage)
                    End If
                Catch REXEx As Exception
                    Progress.Hide()

                    ' Epilog failures become cancellations that carry the host's message.
                    Throw New OperationCanceledException(REXEx.Message)
                End Try
            End If
        Catch ex As Exception When TypeOf ex Is ServiceModel.EndpointNotFoundException OrElse TypeOf ex Is Net.Sockets.SocketException
            Progress.Hide()

            Throw New OperationCanceledException(String.Format(My.Resources.Resources.R2R_RevitNotRun, "2027"))
        Catch ex As Exception
            Progress.Hide()

            Throw New OperationCanceledException(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The callback handles the host's calls back to this side and is given this transfer and the
    ''' window. The binding turns security off and sets buffers and message sizes to 1,000,000,000
    ''' bytes, timeouts to 24 hours and reader quotas to the maximum. A channel made this way opens
    ''' on its first call, so a host that is not listening shows up at RevitIsSniffing.
    ''' </summary>
    Private Sub CreateRobotSniffer(mainWindow As RobotI32Window, ByRef revit As IRobotSniffer, ByRef pipeFactory As ServiceModel.DuplexChannelFactory(Of IRobotSniffer), ByRef callBack As RobotSnifferCallback)
        callBack = New RobotSnifferCallback
        callBack.robotTransfer = Me
        callBack.mainWindow = mainWindow
        Dim binding As New ServiceModel.NetTcpBinding(ServiceModel.SecurityMode.None) With {.MaxBufferPoolSize = 1000000000, .MaxBufferSize = 1000000000,
            .MaxReceivedMessageSize = 1000000000, .SendTimeout = New TimeSpan(24, 0, 0), .ReceiveTimeout = New TimeSpan(24, 0, 0),
            .ReaderQuotas = System.Xml.XmlDictionaryReaderQuotas.Max}
        pipeFactory = New ServiceModel.DuplexChannelFactory(Of IRobotSniffer)(New ServiceModel.InstanceContext(callBack), binding, RobotSnifferEndpoint.Address)
        revit = pipeFactory.CreateChannel()
    End Sub

    ''' <summary>
    ''' Makes a call to the CAD host on another thread, so that RobotDoEvents keeps this one
    ''' responsive while it waits for Finished; a call that fails finishes with its error.
    ''' </summary>
    Private Shared Sub BeginCall(callBack As RobotSnifferCallback, transferCall As Action)
        ' Only a faulted call is routed to OnFinished, with its innermost exception's message.
        ' Nothing in this continuation sets Finished when a call completes normally.
        Threading.Tasks.Task.Run(transferCall).ContinueWith(Sub(t) If t.IsFaulted Then callBack.OnFinished(t.Exception.GetBaseException().Message, Nothing))
    End Sub

    ''' <summary>
    ''' Tells the CAD host to cancel the transfer it has not started, on a channel of its own, as
    ''' Mono's service takes a channel's next call only once the running one has returned.
    ''' </summary>
    Private Sub CancelInRevit(mainWindow As RobotI32Window)
        Dim revit As IRobotSniffer = Nothing
        Dim pipeFactory As ServiceModel.DuplexChannelFactory(Of IRobotSniffer) = Nothing
        Try
            ' A fresh callback is built and discarded; the factory is closed right after Cancel is
            ' sent.
            CreateRobotSniffer(mainWindow, revit, pipeFactory, Nothing)
            revit.Cancel()
            pipeFactory.Close()
        Catch ex As Exception
            ' A CAD host that has gone has nothing left to cancel.
        End Try
    End Sub

    ''' <summary>
    ''' Waits with 1 ms sleeps and DoEvents while DisableMainWnd keeps the main window disabled
    ''' until the Using ends. The timeout applies only until the host reports Started: after 60,000
    ''' ms the user is asked, and Yes restarts the clock. No cancels in the host, informs the user
    ''' and throws an empty cancel. Once Started is set, the wait has no limit.
    ''' </summary>
    Private Sub RobotDoEvents(mainWindow As RobotI32Window, callBack As RobotSnifferCallback, revitInterface As IRobotSniffer)
        Dim startTime As Integer = Environment.TickCount
        Dim getOut As Integer = 0

        Using dsmw As New DisableMainWnd
            While Not callBack.Finished
                System.Threading.Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
                getOut += 1
                ' The timeout check runs on every 21st pass, not on every 1 ms pass.
                If getOut > 20 Then
                    getOut = 0
                    If Not callBack.Started Then
                        If Environment.TickCount > startTime + RevitResponseTimeout * 1000 Then
                            If MessageBox.Show(mainWindow, My.Resources.Resources.R2R_RevitResponseTimeout, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes Then
                                startTime = Environment.TickCount 'Продолжаем ожидать
                            Else
                                CancelInRevit(mainWindow)
                                Progress.Hide()

                                MessageBox.Show(mainWindow, My.Resources.Resources.R2R_RevitNotResponding, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, Revit2RobotRSAOnly.topMostMessageBox)
                                Throw New OperationCanceledException("") 'Ошибка: дальше идти нет смысла
                            End If
                        End If
                    End If
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Works in three phases, each with its own handling. The first opens the channel, logging
    ''' connection failures and mapping them to "not running". The second starts the transfer with
    ''' the model XML, and the third waits for the host. Other failures in the first two phases are
    ''' shown in a box and rethrown unchanged to Run.
    ''' </summary>
    Private Sub RunExportInRevitProcess(mainWindow As RobotI32Window, revitProcess As Process, strSMX As String)
        Dim revitInterface As IRobotSniffer = Nothing
        Dim pipeFactory As ServiceModel.DuplexChannelFactory(Of IRobotSniffer) = Nothing
        Dim callBack As RobotSnifferCallback = Nothing

        Try

            CreateRobotSniffer(mainWindow, revitInterface, pipeFactory, callBack)

            'Информируем революту о готовности
            revitInterface.RevitIsSniffing()
        Catch ex As Exception When TypeOf ex Is ServiceModel.EndpointNotFoundException OrElse TypeOf ex Is Net.Sockets.SocketException
            'Revit is not installed on a client machine or not running
            Progress.Hide()
            Logger.Log(REXLogger.Level.lvERROR, ex.Message, ex)

            Throw New OperationCanceledException(String.Format(My.Resources.Resources.R2R_RevitNotRun, "2027"))
        Catch ex As Exception
            Progress.Hide()

            MessageBox.Show(mainWindow, ex.Message, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)

            Throw
        End Try

        Try
            Dim mySerializer = New System.Xml.Serialization.XmlSerializer(transferSettings.GetType())

            Dim stTranSettings As New StringWriter
            mySerializer.Serialize(stTranSettings, transferSettings)
            stTranSettings.Close()

            callBack.Finished = False
            callBack.ErrorMessage = ""
            BeginCall(callBack, Sub() revitInterface.RunTransfer(strSMX, stTranSettings.ToString, System.Reflection.Assembly.GetExecutingAssembly().Location))
            AppActivate(revitProcess.Id)
        Catch ex As Exception
            Progress.Hide()

            MessageBox.Show(mainWindow, ex.Message, My.Resources.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)

            Throw
        End Try

        ' Keeps a waiting stage visible while the host imports the model.
        Progress.SetProgressStage(My.Resources.Resources.R2R_WaitingForRevit, True)

        Try
            RobotDoEvents(mainWindow, callBack, revitInterface)
            'Если в ходе передачи произошла ошибка -> остановим передачу
            If callBack.ErrorMessage.Length > 0 Then
                Throw New Exception(callBack.ErrorMessage)
            End If
        Catch ex As Exception
            Progress.Hide()

            ' Both host codes are matched without regard to case. A cancelled import in the host
            ' ends quietly with an empty cancel.
            If ex.Message = "no.active.document" Then
                Throw New OperationCanceledException(My.Resources.Resources.R2R_RevitNoActiveDoc)
            ElseIf ex.Message = "importfromsmx.cancelled" Then
                Throw New OperationCanceledException("")
            Else
                Throw
            End If
        End Try

        'Close channel
        Try
            ' The factory is closed only after a successful wait; a failure while closing is
            ' ignored.
            If pipeFactory IsNot Nothing Then pipeFactory.Close()
        Catch ex As Exception
            ' Channel is aborted. Ignore.
        End Try
    End Sub

End Class
