''' <summary>
''' Drives the REX framework progress window through module-level calls and traces every stage to
''' TheLogger and, when present, TheLog. Until SetREXContext runs, SetProgressStage only logs. While
''' m_REXAppContext is Nothing, every read of Progress throws, and the wrappers that use On Error
''' Resume Next swallow that error. SetProgressStage throttles bar updates through m_TimeLast,
''' m_SkipedSteps and m_TimeSet. ProgressBackup saves the values that ProgressRestore reapplies.
''' </summary>
Module Progress
    Public m_REXAppContext As Autodesk.REX.Framework.REXContext
    Private isREXAppContext As Boolean = False
    Private progressSuspended As Boolean = False

    ''' <summary>
    ''' Positive item ids are traced first and logged through AddPreInfo, while others go through
    ''' AddInfo. addToLog False skips only TheLog, never the trace.
    ''' </summary>
    Public Sub SetProgressStage(ByVal stage As String, Optional ByVal nItemId As Integer = 0, Optional ByVal addToLog As Boolean = True)

        If nItemId > 0 Then
            TheLogger.Trace("ItemId " & Trim(Str(nItemId)))
        End If
        TheLogger.Trace(stage)
        If addToLog Then
            If Not TheLog Is Nothing Then
                If nItemId > 0 Then
                    TheLog.AddPreInfo(stage, nItemId)
                Else
                    TheLog.AddInfo(stage, nItemId)
                End If
            End If
        End If

        If isREXAppContext Then
            On Error Resume Next

            Dim DoStep = True

            ' A call in the same clock second as the last update is skipped, unless the skipped
            ' calls already reach one percent of Steps. With Steps = 500 the limit is 5, so the
            ' call after five skips always updates. The first call, a call with Steps = 0 and a
            ' call on a full bar are never skipped.
            If m_TimeSet Then
                If m_SkipedSteps >= Progress.Steps / 100 Then
                Else

                    If Progress.Steps > 0 Then
                        If Progress.Position < Progress.Steps Then
                            m_Time = TimeOfDay
                            Dim deltaSec = (m_Time.Minute - m_TimeLast.Minute) * 60 + (m_Time.Second - m_TimeLast.Second)
                            If deltaSec >= 0 And deltaSec < 1 Then
                                DoStep = False
                            End If
                        End If
                    End If

                End If
            End If

            If DoStep Then
                Dim txt As String = stage & "..."
                Progress.Text = txt
                If Progress.Steps > 0 Then
                    m_TimeLast = TimeOfDay
                    m_TimeSet = True

                    If Progress.Steps > 0 Then
                        ' Replays the steps owed by skipped calls before this call's own step, so
                        ' Position matches an unthrottled run: three skips make this update
                        ' advance four steps.
                        For i = 1 To m_SkipedSteps
                            Progress.Step()
                        Next
                        Progress.Step()
                    End If
                    m_SkipedSteps = 0
                End If
            Else
                ' This owed step is repaid at the next real update.
                If Progress.Steps > 0 Then
                    m_SkipedSteps = m_SkipedSteps + 1
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Zero steps makes SetProgressStage only replace the text, without stepping or writing to
    ''' TheLog.
    ''' </summary>
    Public Sub SetProgressStageEmpty()
        ProgressSteps = 0
        SetProgressStage(m_StageEmptyText, 0, False)
    End Sub

    Private m_StageEmptyText As String = ""
    Public Sub SetProgressStageEmptyText(ByVal StageEmptyText As String)
        m_StageEmptyText = StageEmptyText
    End Sub

    Public Sub SetProgressHeader(ByVal header As String)
        On Error Resume Next
        Progress.Header = header
    End Sub

    Public Sub SetProgressText(ByVal txt As String)
        On Error Resume Next
        Progress.Text = txt
    End Sub

    Public Function GetProgressText() As String
        On Error Resume Next
        Return Progress.Text
    End Function


    Public Sub SetProgressSuspended(ByVal suspended As Boolean)
        progressSuspended = suspended
    End Sub

    Public Sub ProgressShow()
        On Error Resume Next
        If progressSuspended = False Then
            Progress.Show(RevitUtl.TheRevitI32Window)
        End If
    End Sub

    Public Sub ProgressShow(ByVal window As System.Windows.Forms.IWin32Window)
        On Error Resume Next
        If progressSuspended = False Then
            Progress.Show(window)
        End If
    End Sub

    Public Sub ProgressHide()
        On Error Resume Next
        Progress.Hide()
    End Sub

    Public Sub ProgressStep()
        On Error Resume Next
        Progress.Step()
    End Sub

    Private m_SProgressHeader As String
    Private m_SProgressText As String
    Private m_SProgressPosition As Integer
    Private m_SProgressSteps As Integer

    Public Sub ProgressBackup()
        m_SProgressHeader = Progress.Header
        m_SProgressText = Progress.Text
        m_SProgressPosition = Progress.Position
        m_SProgressSteps = Progress.Steps
    End Sub

    ''' <summary>
    ''' Show does nothing while suspended. Steps is restored before Position so the saved position
    ''' is applied under the saved step count.
    ''' </summary>
    Public Sub ProgressRestore()
        ProgressShow()
        Progress.Header = m_SProgressHeader
        Progress.Text = m_SProgressText
        Progress.Steps = m_SProgressSteps
        Progress.Position = m_SProgressPosition
    End Sub


    Public ReadOnly Property Progress() As Autodesk.REX.Framework.IREXProgress
        Get
            Return m_REXAppContext.Engine.System.Tools.Progress
        End Get
    End Property

    Private m_Steps As Integer = 100
    ''' <summary>
    ''' The getter falls back to m_Steps, which holds the last value set here or 100, when the
    ''' framework progress cannot be reached. The setter updates that cache even if the framework
    ''' write fails.
    ''' </summary>
    Public Property ProgressSteps() As Integer
        Get
            On Error GoTo Err_1
            Return m_REXAppContext.Engine.System.Tools.Progress.Steps
Err_1:
            Return m_Steps
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            m_Steps = value
            m_REXAppContext.Engine.System.Tools.Progress.Steps = value
        End Set
    End Property

    Private m_Time As DateTime
    Private m_TimeLast As DateTime
    Private m_SkipedSteps As Integer
    Private m_TimeSet As Boolean = False

    ''' <summary>
    ''' This is the only place that enables bar updates in SetProgressStage, and it also clears any
    ''' suspension.
    ''' </summary>
    Public Sub SetREXContext(ByVal AppContext As Autodesk.REX.Framework.REXContext)
        m_REXAppContext = AppContext
        isREXAppContext = True
        progressSuspended = False
    End Sub


End Module
