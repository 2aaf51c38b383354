''' <summary>
''' Keeps the Robot application handle and tracing flags, and offers an update from Robot through a
''' dialog. Setting or unsetting the application fills or clears the shared handle and drops any
''' held project. Starting, restarting and stopping tracing set the flag and clear the counter, but
''' start and restart return early while no project is held. The dialog's answer may run the update
''' command, and its radio buttons choose the asking mode kept in m_Ask4Update.
''' </summary>
Friend Module RobotEvents

    Private TheRobotApplication As RobotOM.RobotApplication = Nothing
    Private m_RobotProject As RobotOM.RobotProject = Nothing

    Private Const ROBOT_EVENTS_ENABLED = False ' Dynamic events are not functional with .NET Core. They may return if ported to .NET Framework.

    Private IsTracingStarted As Boolean = False
    ''' <summary>
    ''' Cleared to 0 on every start, restart and stop of tracing.
    ''' </summary>
    Private WasStrModifiedInRM As Integer = 0

    Public Sub RobotEvents_SetRobotApplication(ByVal RobotApplication As RobotOM.RobotApplication)

        TheRobotApplication = RobotApplication
        ' Project events are not traced (ROBOT_EVENTS_ENABLED), so no project is kept to trace.
        m_RobotProject = Nothing
    End Sub

    Public Sub RobotEvents_UnSetRobotApplication()

        TheRobotApplication = Nothing
        m_RobotProject = Nothing
    End Sub

    Public Sub RobotEvents_StartTracing()

        If m_RobotProject Is Nothing Then Return
        IsTracingStarted = True
        WasStrModifiedInRM = 0
    End Sub

    Public Sub RobotEvents_RestartTracing()

        If m_RobotProject Is Nothing Then Return
        IsTracingStarted = True
        On Error Resume Next
        m_RobotProject.Close()
        WasStrModifiedInRM = 0
    End Sub

    Public Sub RobotEvents_StopTracing()

        IsTracingStarted = False
        WasStrModifiedInRM = 0
    End Sub

    Public Sub RobotProjectOnCloseHandler(ByVal is_modified As Boolean)


    End Sub

    Public Sub RobotProjectOnSaveHandler(ByVal file_path As String, ByVal is_modified As Boolean)


    End Sub

    ''' <summary>
    ''' Tries to construct the dialog at most 10 times. A failing constructor jumps to Trace1, which
    ''' resumes at try_once with the counter still raised, so after 10 failures Nothing is returned
    ''' instead of an error.
    ''' </summary>
    Private Function CreateAskDialog() As Ask4Update

        On Error GoTo Trace1
        Dim trycounter As Integer = 0
try_once:
        CreateAskDialog = Nothing
        If trycounter < 10 Then
            trycounter = trycounter + 1
            CreateAskDialog = New Ask4Update
            trycounter = trycounter - 1
        End If

        Exit Function
Trace1:
        Resume try_once
    End Function

    ''' <summary>
    ''' With no dialog the answer stays Yes, so the update runs and the asking mode is left as it
    ''' was. With a dialog, any answer but Cancel also stores the mode chosen by the radio buttons;
    ''' Yes runs the update first.
    ''' </summary>
    Private Sub AskDialogAction(ByVal AskDlg As Ask4Update)

        Dim rval As System.Windows.Forms.DialogResult = MsgBoxResult.Yes
        If Not AskDlg Is Nothing Then
            rval = AskDlg.ShowDialog(TheRevitI32Window)
        End If


        If rval = MsgBoxResult.Yes Then
            RunUpdate()
        End If

        If rval <> MsgBoxResult.Cancel AndAlso Not AskDlg Is Nothing Then

            If AskDlg.RadioButton1.Checked Then
                RobotEvents_AskOnSave()
            ElseIf AskDlg.RadioButton2.Checked Then
                RobotEvents_AskOnClose()
            Else
                RobotEvents_AskNever()
            End If
        End If

    End Sub

    Private Sub RunUpdate()

        Dim revit_message As String
        Dim command As New UpdateFromRobot(False)

        ' If Execute1 raises, control jumps to report_error with status still True, and the
        ' message shows only when user interaction is allowed. On success status is cleared before
        ' the label is reached, so nothing is shown.
        On Error GoTo report_error

        Dim status As Boolean = True


        command.Execute1(TheRevitApplication, TheRevitDocument, revit_message, Nothing)

        status = False

report_error:

        If status Then
            If TheRevitJournal.UserInteraction Then MsgBox(My.Resources.R2R_GP)
        End If

    End Sub

    Private Enum RobotEventsAsk As Integer
        ASK_ON_SAVE = 0
        ASK_ON_CLOSE = 1
        ASK_NEVER = 2
    End Enum

    ''' <summary>
    ''' Holds a RobotEventsAsk value, starting at ask-on-save; only the three RobotEvents_Ask subs
    ''' change it.
    ''' </summary>
    Private m_Ask4Update As Integer = RobotEventsAsk.ASK_ON_SAVE
    Private m_HandlerAdded As Boolean = False

    Public Sub RobotEvents_AskOnSave()
        m_Ask4Update = RobotEventsAsk.ASK_ON_SAVE
    End Sub

    Public Sub RobotEvents_AskOnClose()
        m_Ask4Update = RobotEventsAsk.ASK_ON_CLOSE
    End Sub

    Public Sub RobotEvents_AskNever()
        m_Ask4Update = RobotEventsAsk.ASK_NEVER
    End Sub

End Module
