' Brings a structural model back into the current Revit document, either live from a running Robot
' application or from a saved file, while reporting progress and log messages. RevitTransfer is
' the shared base: it answers the transfer library's observer callbacks for progress, messages and
' confirmations, and it imports either the current Revit selection or the whole model.
' UpdateFromRobot checks that a Robot project is active, exports it to an SMX model (through a
' background worker polled from the main thread on newer Robot versions) and imports it inside one
' transaction. UpdateFromRobotFile loads the model from a file instead. After the try block, each
' Epilog hides progress, reads the final result and message held in Revit2Robot, and calls the
' module end routines.
Option Compare Text

Imports Autodesk.Revit.DB
Imports Autodesk.SMX.Core
Imports Autodesk.SMX.RvtNewAM
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms

Imports REX.DRevit2Robot.My.Resources
Imports REX.Common
Imports REX.Foundation
Imports Autodesk.REX.Framework
Imports Autodesk.Revit
Imports Autodesk.Revit.UI
Imports REX.API.DRevit2Robot

Public Class RevitTransfer
   Implements IObserver
   ''' <summary>
   ''' Read once, when the object is built, from whether Alt is held down; when True, the file
   ''' update loads the SMX file with Model.Load instead of LoadEncrypted, and the flag is also
   ''' handed to SetOpenFilePath.
   ''' </summary>
   Protected bDecryptedSMX As Boolean = My.Computer.Keyboard.AltKeyDown

   ''' <summary>
   ''' Fixed at construction; chooses between the SMX importer path and the Robot2RevitUpdate path
   ''' in both update classes.
   ''' </summary>
   Private bUseSMX As Boolean
   Protected Function UseSMX() As Boolean
      Return bUseSMX
   End Function

   Public Sub New(useSmx As Boolean)
      bUseSMX = useSmx
   End Sub

   ''' <summary>
   ''' Always True, so this observer never asks the transfer library to stop.
   ''' </summary>
   Protected Function ShouldContinue() As Boolean Implements IObserver.ShouldContinue
      Return True
   End Function

   ''' <summary>
   ''' Captured on the main thread by ExecuteInRobot just before the worker starts. Message and
   ''' Confirm copy them onto whatever thread calls them, so translated text and number formats
   ''' match the Revit session; while they are Nothing the calling thread keeps its own culture.
   ''' </summary>
   Protected mainThreadUICultureInfo As CultureInfo = Nothing
   Protected mainThreadCultureInfo As CultureInfo = Nothing

   Protected Sub Message(mess As Autodesk.SMX.Core.Message) Implements IObserver.Message
      If mainThreadUICultureInfo IsNot Nothing Then Thread.CurrentThread.CurrentUICulture = mainThreadUICultureInfo
      If mainThreadCultureInfo IsNot Nothing Then Thread.CurrentThread.CurrentCulture = mainThreadCultureInfo

      ' Progress messages only drive the progress bar and return before any logging; every other
      ' message first clears the progress stage.
      If TypeOf (mess) Is Autodesk.SMX.Core.ProgressMessage Then
         Dim progressMsg As Autodesk.SMX.Core.ProgressMessage = mess
         Select Case progressMsg.Action
            Case ProgressMessage.ProgressMessageType.Start
               ' On Start, Count becomes the number of steps, and the stage label is the
               ' translated origin and element type joined by a space, with the bar reset to 0.
               Progress.ProgressSteps = progressMsg.Count
               Progress.SetProgressStage(Smx2TextTranslator.GetText(progressMsg.Origin) & " " & Smx2TextTranslator.GetText(progressMsg.ElementType), 0, True)
               Return
            Case ProgressMessage.ProgressMessageType.Finish
               Progress.SetProgressStageEmpty()
               Return
            Case ProgressMessage.ProgressMessageType.Progress
               Progress.SetProgressText(Smx2TextTranslator.GetText(progressMsg.ElementType) & " " & progressMsg.ElementName)
               ' A Count of 3 advances the bar three steps; a Count of 0 or less still advances it
               ' one step.
               If progressMsg.Count >= 1 Then
                  For i = 1 To progressMsg.Count
                     Progress.ProgressStep()
                  Next
               Else
                  Progress.ProgressStep()
               End If
               Return
            ' A progress action not listed above clears the stage and is neither logged nor shown
            ' as text.
            Case Else
               Progress.SetProgressStageEmpty()
               Return
         End Select
      Else
         Progress.SetProgressStageEmpty()
      End If

      ' The text is built in parts: Data first with a trailing space, then each matching message
      ' kind adds its own content. For example, Data "Beam 12" on an export message gives "Beam 12
      ' " followed by the translated export content.
      Dim text = ""
      If mess.Data IsNot Nothing Then text = text & mess.Data.ToString() & " "
      If TypeOf (mess) Is Autodesk.SMX.Core.ModelMessage Then
         Dim modelMsg As Autodesk.SMX.Core.ModelMessage = mess
         text = text & modelMsg.ModelMessageContent.ToString()
      End If
      If TypeOf (mess) Is ExportMessage Then
         Dim exportMsg As ExportMessage = mess
         text = text & Smx2TextTranslator.GetText(exportMsg.ExportMessageContent)
      End If
      If TypeOf (mess) Is TransferActionMessage Then
         Dim tam As TransferActionMessage = mess
         text = text & " " & Smx2TextTranslator.GetText(tam)
      End If

      ' Message types other than Warning, Error and Info are not logged, but their text is still
      ' shown on the progress window.
      Select Case mess.Type
         Case Autodesk.SMX.Core.Message.MessageType.Warning
            TheLog.AddWarning(text)
         Case Autodesk.SMX.Core.Message.MessageType.Error
            TheLog.AddError(text)
         Case Autodesk.SMX.Core.Message.MessageType.Info
            TheLog.AddInfo(text)
      End Select

      Progress.SetProgressText(text)
   End Sub

   Function Confirm(confirmation As ObserverConfirmationDesc) As Boolean Implements IObserver.Confirm
      If mainThreadUICultureInfo IsNot Nothing Then Thread.CurrentThread.CurrentUICulture = mainThreadUICultureInfo
      If mainThreadCultureInfo IsNot Nothing Then Thread.CurrentThread.CurrentCulture = mainThreadCultureInfo

      Select Case confirmation
         Case ObserverConfirmationDesc.IncomingTooBig
            ' The default button is No (Button2), so pressing Enter declines importing a model
            ' that differs greatly from the one being updated.
            Return MessageBox.Show(TheRevitI32Window, My.Resources.R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated, My.Resources.R2R_MsgConfirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes
         Case ObserverConfirmationDesc.SuppressIncomingTooBig
            ' Shows no dialog; the registry value stored under the enum member's name is returned
            ' as the answer, so a choice saved earlier can silence the size question.
            Return REXEnvironment.Current.GetRegistryData(ObserverConfirmationDesc.SuppressIncomingTooBig.ToString())
         Case ObserverConfirmationDesc.ShouldImportStructuralTemplate
            Return MessageBox.Show(TheRevitI32Window, My.Resources.R2R_WarnNotStructuralTemplate, My.Resources.R2R_MsgConfirmation, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2, Revit2RobotRSAOnly.topMostMessageBox) = DialogResult.Yes
         Case Else
            ' Any confirmation kind not listed here is answered No, so the import does not go on.
            Return False
      End Select
   End Function

   Public Function RunImport(importer As SMXImporter, revitUIDocument As Autodesk.Revit.UI.UIDocument,
                             aspectSelection As UpdateAspectSelection) As ETransferResult

      ' With the CurrentRevitSelection option, the ids of the selected elements are passed, and an
      ' empty selection passes an empty list. Any other option passes Nothing instead of a list.
      If Revit2Robot.TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
         Dim selectedElements As New List(Of ElementId)
         For Each id As ElementId In revitUIDocument.Selection.GetElementIds()
            selectedElements.Add(id)
         Next
         Return importer.ImportFromSMX(selectedElements, aspectSelection)
      Else
         Return importer.ImportFromSMX(Nothing, aspectSelection)
      End If
   End Function

   ''' <summary>
   ''' Returns True only when embedded SMX data was found, the user answered Yes, and the removal
   ''' was committed. The removal runs in its own transaction because it changes the document.
   ''' </summary>
   Public Shared Function TryRemoveEmbededSMXData(contextTitle As String) As Boolean
      Dim result As Boolean = False

      Using reset As New SMXReset(RevitUtl.TheRevitDocument, Nothing)
         If reset.IsEmbededSMXData() Then
            Dim informMessage = "The current project contains information coming from a previous use of integration option." & vbCrLf & "You are about to remove this information from the model." & vbCrLf & "Are you sure you want to continue?"
            If MessageBox.Show(TheRevitI32Window, informMessage, contextTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
               Using transaction As New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                  transaction.Start()
                  reset.RemoveEmbededSMXData()
                  transaction.Commit()
               End Using
               result = True
            End If
         End If
      End Using

      Return result
   End Function
End Class

Public Class UpdateFromRobot
   Inherits RevitTransfer
   Public Sub New(useSmx As Boolean)
      MyBase.New(useSmx)
   End Sub

   Public Function Execute(commandData As ExternalCommandData,
         ByRef message As String,
         Elements As ElementSet) _
         As Result

      ' Unpacks the command data and delegates to Execute1. Execute1's transactions and import use
      ' RevitUtl.TheRevitDocument and RevitUtl.TheRevitCommandData rather than its own document
      ' argument.
      Execute = ([Execute1](commandData.Application.Application, commandData.Application.ActiveUIDocument.Document, message, Elements))

   End Function

   Public Function Execute1(application As Autodesk.Revit.ApplicationServices.Application,
         document As Document,
         ByRef message As String,
         Elements As ElementSet) _
         As Result

      Dim commandResult = Result.Failed

      ' Stays True unless the try block reaches its end. Epilog reads it to decide whether to
      ' write the update log and take the result and message from Revit2Robot.
      Dim Wasgpf As Boolean = True
      Try
         SectionsCommon.SectionsInit()
         ' A fresh groups scope is stored in shared state; Epilog calls Restore on it.
         Revit2Robot.TheRevitGroupsScope = New clRevitGroupsScope

         Progress.ProgressShow()
         RevitUtl.RevitAppActivate()

         Progress.SetProgressHeader(R2R_UPDATE)

         Revit2Robot.TheRevitParameters.PAR_Debug = False

         Progress.SetProgressText(R2R_Update1)

         If UseSMX() Then
            Revit2Robot.ClearError()
            Dim app As New RobotOM.RobotApplicationClass()
            ' Robot must be visible and have an active project. Otherwise the structure-not-active
            ' message and Failed are stored for Epilog to report.
            If (app.Visible <> 0) AndAlso (app.Project.IsActive <> 0) Then
               Dim OkToContinue = True
               ' When the entitlement check fails, progress is hidden and the transfer is skipped
               ' without setting m_result here.
               If Not SendToRobot.CheckEntitlements(app) Then
                  Progress.ProgressHide()
                  OkToContinue = False
               ElseIf Results.RES_UpdateWithResults Then
                  Revit2RobotRSAOnly.TheRobotApplication = app

                  Try
                     Revit2RobotRSAOnly.TheRobotStructure = Revit2RobotRSAOnly.TheRobotApplication.Project.Structure
                     If Revit2RobotRSAOnly.TheRobotStructure IsNot Nothing Then
                        If Not Revit2RobotRSAOnly.SetUpdateResults(False, Nothing) Then
                           OkToContinue = False
                        End If
                     End If
                  Catch ex As Exception
                     OkToContinue = True
                  End Try
               End If

               If OkToContinue Then
                  ' The export from Robot finishes before the Revit transaction opens, so only the
                  ' import and RSA2RST run inside the transaction.
                  Dim smxModel = ExecuteInRobot(app)

                  Using transaction As Transaction = New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                     transaction.Start()
                     ' Me is passed as the observer, so importer messages and confirmations come
                     ' back through Message and Confirm.
                     Using importer As New SMXImporter(smxModel, RevitUtl.TheRevitDocument, Me)
                        Dim aspectSelection = UpdateAspectSelection.LoadFromRegistry()
                        Dim s = RunImport(importer, RevitUtl.TheRevitCommandData.Application.ActiveUIDocument, aspectSelection)
                        ' Success maps to Succeeded, partial success to Cancelled, and anything
                        ' else to Failed; Epilog later returns this stored value.
                        If s = ETransferResult.Success Then
                           Revit2Robot.m_result = Result.Succeeded
                        ElseIf s = ETransferResult.EPartiallySuccessful Then
                           Revit2Robot.m_result = Result.Cancelled
                        Else
                           Revit2Robot.m_result = Result.Failed
                        End If
                     End Using

                     ' RSA2RST runs only after full success and inside the same transaction, so
                     ' its changes are committed together with the import.
                     If Result.Succeeded = Revit2Robot.m_result Then
                        TransferEpilog.RSA2RST(False, RevitUtl.TheRevitDocument, Nothing)
                     End If

                     transaction.Commit()
                  End Using
               End If
            Else
               Revit2Robot.m_resultMessage = R2R_ERROR_STRUCTURE_NOT_ACTIVE
               Revit2Robot.m_result = Result.Failed
            End If

         Else
            ' Without SMX, the legacy update gets an empty path, whereas the file variant passes
            ' the chosen file.
            Using transaction As Transaction = New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
               transaction.Start()
               Revit2Robot.Robot2RevitUpdate("")
               transaction.Commit()
            End Using
         End If

         Wasgpf = False

      Catch ex As Exception
         ' If Robot cannot be reached, the open-structure error becomes both the stored result
         ' message and the returned message; otherwise the general message is used. Either way the
         ' exception is logged.
         If Not clRSACheck.IsRobotAccessible() Then
            Revit2Robot.m_resultMessage = R2R_ERROR_OPEN_STRUCTURE
            Revit2Robot.m_result = Result.Failed
            message = Revit2Robot.m_resultMessage
         Else
            message = R2R_GP
         End If

         Revit2Robot.TheLogger.Log(REXLogger.Level.lvERROR, message, ex)
      End Try

      ' Runs whether or not an exception occurred; commandResult is still Failed here, and Epilog
      ' keeps that value when Wasgpf is True.
      commandResult = Epilog(Wasgpf, message, commandResult)

      Execute1 = commandResult

   End Function

   ''' <summary>
   ''' On Error Resume Next lets each later cleanup step run even if an earlier one throws. When
   ''' WasGPF is False, the update log is written and the result and message are replaced by those
   ''' stored in Revit2Robot.
   ''' </summary>
   Public Function Epilog(ByRef WasGPF As Boolean, ByRef message As String, ResultSoFar As Result) As Result
      Epilog = ResultSoFar
      On Error Resume Next
      Progress.ProgressHide()

      If Not WasGPF Then
         ' The stored super bars and the linked file's name are written in a transaction of their own.
         Dim transaction As New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
         transaction.Start()
         SectionNames.ShowUpdateLog()
         transaction.Commit()
         message = Revit2Robot.GetRevitMessage()
         Epilog = Revit2Robot.GetRevitResult()
      End If

      Revit2Robot.TheRevitGroupsScope.Restore()
      RevitUtl.RevitAppActivate()
      ' The finished report, and the warning about sections that were not found, appear only after
      ' success and only when the journal allows user interaction.
      If Epilog = Result.Succeeded Then
         If Revit2Robot.TheRevitJournal.UserInteraction() Then
            If Not SectionsCommon.AllSectionsFound() Then
               Revit2Robot.TheLog.AddWarning(R2R_SectionsNotUpdated, 0)
            End If

            RevitUtl.RevitUtl_ShowFinishedMessageAndReport(R2R_UpdateFinished)
         End If
      End If

      RevitUtl.RevitAppActivate()
      ' The module end routines run on every path through Epilog, whatever the result.
      Storeys.StoreysEnd()
      Grids.GridsEnd()
      Loads.LoadsEnd()
      BeamSystems.BeamSystemsEnd()
      CurtainWalls.CurtainWallsEnd()
      Materials.MaterialsEnd()
      SectionsCommon.SectionsEnd()
      RM_RDimLabels.RM_RDimLabelsEnd()
      BoundaryConditions.BoundaryConditionsEnd()
      Reinforcement.RCEnd()
      Connections.ConnectionsEnd()

   End Function

   Private Function ExecuteInRobot(robotApp As RobotOM.IRobotApplication) As Model
      ' Versions above 14.6 transfer through string-based calls on a background worker; older
      ' versions export directly on this thread with SMXExporter.
      If robotApp.Version > 14.6 Then
         Dim s = CType(robotApp.Project, RobotOM._IRobotSMX)

         Dim worker = New RobotBackgroundWorker(Me)
         AddHandler worker.DoWork, AddressOf worker.bw_DoWorkUpdate
         AddHandler worker.RunWorkerCompleted, AddressOf worker.bw_RunWorkerCompleted

         ' Captured before the worker starts, so observer callbacks raised on the worker thread
         ' can switch to the main thread's cultures.
         mainThreadUICultureInfo = Thread.CurrentThread.CurrentUICulture
         mainThreadCultureInfo = Thread.CurrentThread.CurrentCulture

         ' The settings are serialized to an XML string because the worker hands them to
         ' RobotTransferUtility as a string. The direction follows RES_UpdateWithResults.
         Dim settings = New RobotTransferSettings()
         If Results.RES_UpdateWithResults Then
            settings.Direction = RobotTransferSettings.EDirection.SendWithResults
         Else
            settings.Direction = RobotTransferSettings.EDirection.Send
         End If

         Dim ser As New System.Xml.Serialization.XmlSerializer(settings.[GetType]())
         Dim sw = New IO.StringWriter()
         ser.Serialize(sw, settings)
         sw.Close()

         worker.runWorkerSettings = sw.ToString()
         worker.RunWorkerAsync()

         ' Polls until bw_RunWorkerCompleted sets the flag. DoEvents keeps the Revit window
         ' responsive and lets a completion event posted to this thread run, and Sleep(1) keeps
         ' the wait from spinning the processor.
         While Not worker.runWorkerIsCompleted
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(1)
         End While

         ' A worker exception is rethrown here so Execute1's catch logs it and Epilog sees Wasgpf
         ' still True.
         If worker.runWorkerError IsNot Nothing Then Throw worker.runWorkerError

         Return Model.ImportFromXmlString(worker.runWorkerSMX)
      Else
         Using export As New Autodesk.SMX.RSA.SMXExporter(robotApp, Me)
            Return export.ExportToSmx()
         End Using
      End If
   End Function

End Class

''' <summary>
''' The public fields form a shared mailbox between the main thread and the worker: settings and SMX
''' text go in, and the SMX text, the error and the completion flag come out.
''' </summary>
Friend Class RobotBackgroundWorker
   Inherits System.ComponentModel.BackgroundWorker
   Public runWorkerIsCompleted As Boolean = False
   Public runWorkerError As Exception = Nothing
   Public runWorkerSMX As String
   Public runWorkerSettings As String

   Public revitTransfer As RevitTransfer

   Public Sub New(rt As RevitTransfer)
      Me.revitTransfer = rt
      runWorkerIsCompleted = False
      runWorkerError = Nothing
   End Sub

   ''' <summary>
   ''' Sends runWorkerSMX to Robot, so that field must be set before RunWorkerAsync. The observer is
   ''' wrapped so Robot's callbacks reach RevitTransfer.
   ''' </summary>
   Public Sub bw_DoWorkSend(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      Dim app As New RobotOM.RobotApplicationClass()
      Dim com = New ComToNetObserverWarapper(revitTransfer)
      RobotTransferUtility.ImportFromString(runWorkerSMX, runWorkerSettings, com)
   End Sub

   Public Sub bw_DoWorkUpdate(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
      Dim app As New RobotOM.RobotApplicationClass()
      Dim com = New ComToNetObserverWarapper(revitTransfer)
      ' The exported SMX text is left in runWorkerSMX for ExecuteInRobot to parse after
      ' completion.
      runWorkerSMX = RobotTransferUtility.ExportToString(runWorkerSettings, com)
   End Sub

   Public Sub bw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
      ' e.Error is Nothing when DoWork finished without throwing, so ExecuteInRobot only rethrows
      ' real failures.
      runWorkerIsCompleted = True
      runWorkerError = e.[Error]
   End Sub

End Class


Public Class UpdateFromRobotFile
   Inherits RevitTransfer

   Public Sub New(useSmx As Boolean)
      MyBase.New(useSmx)
   End Sub

   Public Function Execute(commandData As ExternalCommandData,
         ByRef message As String,
         Elements As ElementSet) _
         As Result

      Dim commandResult = Result.Failed

      Dim application = commandData.Application.Application

      ' The path comes from shared state; a blank or all-space path makes SetOpenFilePath ask for
      ' one, and the path is tested again afterwards.
      Dim filepath As String = Revit2Robot.TheFilePath
      If Trim$(filepath) = "" Then

         SetOpenFilePath(filepath, UseSMX(), bDecryptedSMX)

      End If

      If Trim$(filepath) <> "" Then

         ' A missing file only shows a message when user interaction is allowed; Epilog is skipped
         ' and Failed is returned.
         If FileUtl_FileExists(filepath) Then
            Dim Wasgpf = True

            Try
               SectionsCommon.SectionsInit()

               Progress.ProgressShow()
               RevitUtl.RevitAppActivate()

               If UseSMX() Then
                  Progress.SetProgressHeader(R2R_UPDATE_SMX)
               Else
                  Progress.SetProgressHeader(R2R_UPDATE)
               End If

               Revit2Robot.TheRevitParameters.PAR_Debug = False

               Progress.SetProgressText(R2R_UpdateFile)

               If UseSMX() Then
                  Dim smxModel As Model
                  ' Holding Alt when the command object was created selects a plain SMX file;
                  ' otherwise the file is opened as encrypted with a fixed password.
                  If bDecryptedSMX Then
                     smxModel = Model.Load(filepath)
                  Else
                     smxModel = Model.LoadEncrypted(filepath, "SMX_PASSWORD_PLACEHOLDER")
                  End If

                  Using importer As New SMXImporter(smxModel, RevitUtl.TheRevitDocument, Me)
                     Using transaction As Transaction = New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                        transaction.Start()
                        Dim aspectSelection = UpdateAspectSelection.LoadFromRegistry()
                        Dim s = RunImport(importer, RevitUtl.TheRevitCommandData.Application.ActiveUIDocument, aspectSelection)
                        ' Here Success leaves m_result as it already was, while the partial and
                        ' failed outcomes overwrite it.
                        If s = ETransferResult.EPartiallySuccessful Then
                           Revit2Robot.m_result = Result.Cancelled
                        ElseIf s <> ETransferResult.Success Then
                           Revit2Robot.m_result = Result.Failed
                        End If

                        transaction.Commit()
                     End Using
                  End Using
               Else

                  Using transaction As Transaction = New Transaction(RevitUtl.TheRevitDocument, "Revit2Robot")
                     transaction.Start()
                     Revit2Robot.Robot2RevitUpdate(filepath)
                     transaction.Commit()
                  End Using
               End If

               ' 0 converts to False, marking that the try block ran to the end.
               Wasgpf = 0

            Catch ex As Exception
               message = R2R_GP
               Revit2Robot.TheLogger.Log(REXLogger.Level.lvERROR, message, ex)
            End Try

            commandResult = Epilog(Wasgpf, message, commandResult)
         Else

            If Revit2Robot.TheRevitJournal.UserInteraction() Then
               MsgBox(R2R_FileNotExist, vbExclamation, R2R_TITLE)
            End If

         End If

      Else

         If Revit2Robot.TheRevitJournal.UserInteraction() Then
            MsgBox(R2R_FILE_NOT_SELECTED, vbExclamation, R2R_TITLE)
         End If

      End If

      RevitUtl.RevitAppActivate()

      Execute = commandResult

   End Function


   ''' <summary>
   ''' When WasGPF is True, the message becomes the general one. Unlike UpdateFromRobot's Epilog,
   ''' this one writes no update log, restores no groups scope, and calls a shorter list of end
   ''' routines.
   ''' </summary>
   Public Function Epilog(ByRef WasGPF As Boolean, ByRef message As String, ResultSoFar As Result) As Result
      Epilog = ResultSoFar
      On Error Resume Next
      Progress.ProgressHide()

      If WasGPF Then
         message = R2R_GP
      Else
         message = Revit2Robot.GetRevitMessage()
         Epilog = Revit2Robot.GetRevitResult()
      End If

      RevitUtl.RevitAppActivate()
      If Epilog = Result.Succeeded Then
         If Revit2Robot.TheRevitJournal.UserInteraction() Then
            If Not SectionsCommon.AllSectionsFound() Then
               Revit2Robot.TheLog.AddWarning(R2R_SectionsNotUpdated, -1)
            End If

            RevitUtl.RevitUtl_ShowFinishedMessageAndReport(R2R_UpdateFinished)
         End If
      End If

      Materials.MaterialsEnd()
      SectionsCommon.SectionsEnd()
      BoundaryConditions.BoundaryConditionsEnd()
      Reinforcement.RCEnd()
      Connections.ConnectionsEnd()

   End Function

End Class

''' <summary>
''' Shows the results dialog owned by the Robot window, hiding progress while it is open and showing
''' it again under Robot afterwards. On OK the six text boxes are copied into SendSettings and True
''' is returned; on Cancel the settings are left unchanged and False is returned.
''' </summary>
Public Class RobotResultsDlgLauncher

   Public Shared Function DoResultsDialog(transferSettings As RobotTransferSettings,
                                   AnalysisResultsAvailable As Boolean, RequiredReinforcementAvailable As Boolean) As Boolean
      Dim dialog As New UpdateResults()
      dialog.AnalysisResultsEnabled = AnalysisResultsAvailable
      dialog.RequiredReinforcementEnabled = RequiredReinforcementAvailable

      Dim robotOwner = New RobotI32Window()

      dialog.TransferSettings = transferSettings
      Progress.ProgressHide()
      Revit2RobotRSAOnly.RobotAppActivate()
      dialog.ShowDialog(robotOwner)
      Progress.ProgressShow(robotOwner)
      DoResultsDialog = Not dialog.Cancelled
      If DoResultsDialog Then
         transferSettings.SendSettings.SendAnalysisResultsModel = dialog.TextBoxAnalysisResultsModel.Text
         transferSettings.SendSettings.SendAnalysisResultsAnalysis = dialog.TextBoxAnalysisResultsAnalysis.Text
         transferSettings.SendSettings.SendAnalysisResultsDescription = dialog.TextBoxAnalysisResultsDescription.Text
         transferSettings.SendSettings.SendRequiredReinforcementModel = dialog.TextBoxRequiredReinforcementModel.Text
         transferSettings.SendSettings.SendRequiredReinforcementAnalysis = dialog.TextBoxRequiredReinforcementAnalysis.Text
         transferSettings.SendSettings.SendRequiredReinforcementDescription = dialog.TextBoxRequiredReinforcementDescription.Text
      End If
   End Function
End Class
