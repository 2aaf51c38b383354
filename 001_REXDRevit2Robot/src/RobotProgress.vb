' Wraps an IREXProgress so that each processing stage sets the progress text, is optionally
' logged, and advances the bar one step. SetProgressStage skips drawing stages that arrive within
' the same clock second as the last drawn one. It then replays their steps on the next drawn
' update, so the bar still counts every stage.
Imports REX.Foundation.Forms
Imports Autodesk.REX.Framework



Class RobotProgress

    Private REXProgress As IREXProgress

    Private m_TimeSet As Boolean = False
    Private m_Time As Date '0 (system's default date)
    Private m_TimeLast As Date '0 (system's default date)
    ''' <summary>
    ''' Stages not drawn since the last update; they are replayed as extra steps, then reset to
    ''' zero.
    ''' </summary>
    Private m_SkippedSteps As Integer

    Private Log As clLog

    Public Sub New(ByVal iREXProgress As IREXProgress, ByVal LogPar As clLog)
        REXProgress = iREXProgress
        Log = LogPar
    End Sub

    Public Property Steps() As Integer
        Get
            Return REXProgress.Steps
        End Get
        Set(ByVal value As Integer)
            REXProgress.Steps = value
        End Set
    End Property

    Public Sub Show(ByVal window As System.Windows.Forms.IWin32Window)
        REXProgress.Show(window)
    End Sub

    Public Sub Hide()
        REXProgress.Hide()
    End Sub

    Public Sub SetProgressStage(ByVal stage As String, Optional ByVal addToLog As Boolean = True)

        If addToLog = True Then Log.AddInfo(stage, 0)

        Dim ktSameSec As Boolean = True

        If m_TimeSet = True Then
            '(this should save up to 1-2s of loading time even for thousands of activities)
            If m_SkippedSteps < REXProgress.Steps / 100 Then
                If REXProgress.Steps > 0 Then
                    If REXProgress.Position < REXProgress.Steps Then

                        m_Time = TimeOfDay
                        ' Only minutes and seconds are compared, so the integer difference is zero
                        ' within the same second; a negative value, as across an hour boundary,
                        ' forces a draw.
                        Dim dSeconds As Integer = (m_Time.Minute - m_TimeLast.Minute) * 60 + (m_Time.Second - m_TimeLast.Second)
                        If dSeconds >= 0 And dSeconds < 1 Then ktSameSec = False
                    End If
                End If
            End If
        End If

        If ktSameSec = True Then

            Dim kstText As String = stage + "..."
            REXProgress.Text = kstText

            If REXProgress.Steps > 0 Then
                m_TimeLast = TimeOfDay
                m_TimeSet = True
                For i As Integer = 1 To m_SkippedSteps
                    REXProgress.Step()
                Next
                REXProgress.Step() 'progress bar
                m_SkippedSteps = 0
            End If
        Else
            If REXProgress.Steps > 0 Then m_SkippedSteps += 1
        End If
    End Sub

    Public Sub SetProgressStageEmpty()
        ' With zero steps the stage is drawn as "..." with no stepping or timing.
        Steps = 0
        SetProgressStage("", False)
    End Sub

    Public Sub SetProgressText(ByVal text As String)
        REXProgress.Text = text
    End Sub

    Public Sub ProgressStep()
        REXProgress.Step()
    End Sub
End Class
