' Collects the messages of a transfer run into the REX engine's error list and tracks whether any
' errors, warnings or events occurred. Every Add first makes sure an errors instance exists,
' created lazily from the shared REX context. A message with item id 0 opens a new stage: it
' reports the elapsed time of the previous stage, and the first one also records the start date;
' other messages are indented under the current stage, preceded by any pending pre-info text.
' Finish marks the run as ending so its stage line carries the total run time, and Show displays
' the collected list.
Option Compare Text
Imports Autodesk.REX.Framework

''' <summary>
''' Trieda pre riadenu spravu zaznamu
''' </summary>
Friend Class clLog
    ''' <summary>
    ''' mTime holds the moment of each stage line, mStartTime the start of the whole log and
    ''' mStageStartTime the start of the current stage; elapsed times are differences of these.
    ''' </summary>
    Private mTime As New clTime()
    Private mStartTime As New clTime()
    Private mStageStartTime As New clTime()
    Private mFirstStage As Boolean = True

    Public REXErrors As IREXSystemErrors3 = Nothing
    '''<summary>
    ''' Urcuje ze vyskyta sa chyba pri generovani
    ''' </summary>
    Private mAnyErrors As Boolean
    ''' <summary>
    ''' Urcuje ze vyskyta sa upozornenie pri generovani
    ''' </summary>
    Private mAnyWarnings As Boolean
    ''' <summary>
    ''' Urcuje ze vyskytla sa udalost pri generovani
    ''' </summary>
    Private mAnyEvents As Boolean

    ''' <summary>
    ''' Informacia pre nasledujuci zaznam logu
    ''' </summary>
    Private mPreInfo As String = ""
    ''' <summary>
    ''' Item ID pre nasledujuci zaznam
    ''' </summary>
    Private mPreInfoId As Integer = 0
    ''' <summary>
    ''' Copy kept by BackupPreInfo, so a caller can set temporary pre-info and bring back the
    ''' earlier text with RestorePreInfo.
    ''' </summary>
    Private mPreInfoBackup As String = ""
    Private mPreInfoIdBackup As Integer = 0
    ''' <summary>
    ''' Set by the first stage message so the start-date line is written once.
    ''' </summary>
    Private mDateLogged As Boolean = False
    ''' <summary>
    ''' Set by Finish; turns the next stage message's second line into the closing line with the
    ''' total run time.
    ''' </summary>
    Private mFinishing As Boolean = False

    Public Sub New()
        mTime = New clTime()
        mStartTime = New clTime()
        mStageStartTime = New clTime()
        mAnyErrors = False
        mAnyWarnings = False
        mAnyEvents = False
        REXErrors = Nothing
    End Sub

    ''' <summary>
    ''' A failure on either line is skipped, leaving REXErrors Nothing or, if only the second line
    ''' fails, the engine's own errors object; Init retries on later calls only while it is still
    ''' Nothing.
    ''' </summary>
    Private Sub Init()
        If REXErrors Is Nothing Then
            On Error Resume Next
            REXErrors = CObj(m_REXAppContext.Engine.System.Errors)
            REXErrors = REXErrors.CreateNewInstance()
        End If
    End Sub
    ''' <summary>
    ''' Urcuje ze vyskyta sa chyba pri generovani
    ''' </summary>
    Public ReadOnly Property AnyErrors()
        Get
            Return mAnyErrors
        End Get
    End Property

    ''' <summary>
    ''' Urcuje ze vyskyta sa upozornenie pri generovani
    ''' </summary>
    Public ReadOnly Property AnyWarnings()
        Get
            Return mAnyWarnings
        End Get
    End Property

    ''' <summary>
    ''' Urcuje ze vyskytla sa udalost pri generovani
    ''' </summary>
    Public ReadOnly Property AnyEvents()
        Get
            Return mAnyEvents
        End Get
    End Property

    ''' <summary>
    ''' nItemId 0 marks a stage line, a negative id takes the pending pre-info id, and a positive id
    ''' is passed through as the element id; severity comes from isError, then isWarning, else info.
    ''' </summary>
    Public Sub Add(sMsg As String, Optional nItemId As Integer = 0, Optional isError As Boolean = False, Optional isWarning As Boolean = False, Optional isEvent As Boolean = True)
        Init()

            ' The counts are kept also without an errors object, so the summary still tells errors
            ' and warnings apart.
            Dim nSeverity As REXErrorLevel = REXErrorLevel.REXLevelInfo
            If isError Then
                nSeverity = REXErrorLevel.REXLevelError
                mAnyErrors = True
            ElseIf isWarning Then
                nSeverity = REXErrorLevel.REXLevelWarning
                mAnyWarnings = True
            Else
                mAnyEvents = True
            End If

        If Not REXErrors Is Nothing Then
            Dim sSynthMsg As String
            Dim sSecondMsg As String = ""
            Dim oElementId As Object = Nothing

            If nItemId = 0 Then
                mTime.Now()

                ' ----- Previous stage elapsed time
                If Not mFirstStage Then
                    ' CInt rounds the elapsed seconds, e.g. a stage started at 10:00:00 and the
                    ' next at 10:00:07.6 logs 8 seconds before the new stage's text.
                    Dim nLastStageSeconds As Integer = CInt(mTime.time.Subtract(mStageStartTime.time).TotalSeconds)
                    If 1 Or nLastStageSeconds > 1 Then
                        sSynthMsg = "--> " & String.Format(My.Resources.R2R_LogStageExeTime, Trim(Format(nLastStageSeconds, "")))
                        REXErrors.AddError(sSynthMsg, sSynthMsg, 0, REXErrorLevel.REXLevelInfo)
                    End If
                End If

                ' ----- Log start
                If Not mDateLogged Then
                    ' The start-date line is added after the stage text, as the second message.
                    sSecondMsg = mTime.FormattedDateTime() & " - " & My.Resources.R2R_LogStart & "."
                    mDateLogged = True
                    mStartTime.Now()
                End If

                ' ----- Last log line (while finishing)
                If mFinishing Then
                    ' Total run time is measured from mStartTime, set by the first stage message;
                    ' if that message is also the finishing one, this line replaces the start-date
                    ' line.
                    Dim dur As TimeSpan = mTime.time.Subtract(mStartTime.time)
                    Dim nLastStageSeconds As Integer = CInt(mTime.time.Subtract(mStartTime.time).TotalSeconds)
                    sSecondMsg = mTime.FormattedTime() & " - " & My.Resources.R2R_LogFinish & ". " & My.Resources.R2R_LogExeTime & ": " & mTime.FormattedTimeSpan(dur)
                End If

                ' A new stage discards pending pre-info and restarts the stage clock.
                ClearPreInfo()
                mStageStartTime.Now()
                mFirstStage = False
                ' Stage lines are attached to the "rex_group" element id instead of a number.
                oElementId = "rex_group"
            Else
                ' Pending pre-info is written before the item message with the same severity and
                ' its own id; it is not cleared here, so it repeats before each later item message
                ' until a stage line or ClearPreInfo clears it.
                If mPreInfo <> "" Then
                    sSynthMsg = "--> " & mPreInfo
                    REXErrors.AddError(sSynthMsg, sSynthMsg, mPreInfoId, nSeverity)
                    ' e.g. AddError("x") after AddPreInfo("Beam", 42) logs both lines under id 42;
                    ' with no pre-info the id stays -1.
                    If nItemId < 0 Then
                        nItemId = mPreInfoId
                    End If
                End If

                sSynthMsg = "--> " & sMsg
                sMsg = sSynthMsg
            End If

            If oElementId Is Nothing Then
                oElementId = nItemId
            End If

            REXErrors.AddError(sMsg, sMsg, oElementId, nSeverity)

            If sSecondMsg <> "" Then
                REXErrors.AddError(sSecondMsg, sSecondMsg, 0, REXErrorLevel.REXLevelInfo)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turning 0 into -1 keeps errors, and likewise warnings and events below, out of the stage
    ''' path, so they never open a new stage.
    ''' </summary>
    Public Sub AddError(sMsg As String, Optional nItemId As Integer = 0)
        If nItemId = 0 Then
            nItemId = -1
        End If
        Add(sMsg, nItemId, True, False, False)
    End Sub

    Public Sub AddWarning(sMsg As String, Optional nItemId As Integer = 0)
        If nItemId = 0 Then
            nItemId = -1
        End If
        Add(sMsg, nItemId, False, True, False)
    End Sub

    Public Sub AddEvent(sMsg As String, Optional nItemId As Integer = 0)
        If nItemId = 0 Then
            nItemId = -1
        End If
        Add(sMsg, nItemId, False, False, True)
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, AddInfo keeps id 0, so a call without an id opens a new stage;
    ''' Finish relies on this for the closing line.
    ''' </summary>
    Public Sub AddInfo(sMsg As String, Optional nItemId As Integer = 0)
        Add(sMsg, nItemId, False, False, False)
    End Sub

    Public Sub AddPreInfo(sMsg As String, Optional nItemId As Integer = 0)
        mPreInfo = sMsg
        mPreInfoId = nItemId
    End Sub

    Public Sub ClearPreInfo()
        mPreInfo = ""
        mPreInfoId = 0
    End Sub

    Public Sub BackupPreInfo()
        mPreInfoBackup = mPreInfo
        mPreInfoIdBackup = mPreInfoId
    End Sub

    Public Sub RestorePreInfo()
        mPreInfo = mPreInfoBackup
        mPreInfoId = mPreInfoIdBackup
    End Sub

    ''' <summary>
    ''' Empties the engine list but leaves the Any flags, stage clock and start-date state
    ''' unchanged.
    ''' </summary>
    Public Sub Clear()
        Init()
        If Not REXErrors Is Nothing Then
            REXErrors.Clear()
        End If
    End Sub

    Public Sub Finish()
        mFinishing = True
        AddInfo(My.Resources.R2R_LogFinished)
    End Sub

    ''' <summary>
    ''' 0 when no errors object could be obtained.
    ''' </summary>
    Public ReadOnly Property Count() As Long
        Get
            Init()
            If Not REXErrors Is Nothing Then
                Return REXErrors.Count
            End If
            Return 0
        End Get
    End Property

    Public Sub Show()
        Show(CType(TheRevitI32Window, System.Windows.Forms.IWin32Window))
    End Sub

    Public Sub Show(window As System.Windows.Forms.IWin32Window)
        Init()
        If Not REXErrors Is Nothing Then
            ' Without a host window (TheRevitI32Window Nothing) the list is shown without an owner.
            REXErrors.Show(True, window)
        End If
    End Sub
End Class

''' <summary>
''' Plain message record; IsJustInfo is True only when none of the three flags is set, and since
''' IsEvent starts True a new item is not just info until IsEvent is cleared.
''' </summary>
Public Class clLogItem
    Public [Id] As Boolean
    Public IsError As Boolean = False
    Public IsWarning As Boolean = False
    Public IsEvent As Boolean = True
    Public Message As String

    Public ReadOnly Property IsJustInfo() As Boolean
        Get
            Dim justInfo As Boolean = True
            If IsError Or IsWarning Or IsEvent Then
                justInfo = False
            End If
            Return justInfo
        End Get
    End Property

    ''' <summary>
    ''' e.g. an error item with Message "No section" and Id False yields "Error:No section", with no
    ''' space before the text.
    ''' </summary>
    Public Function FormattedMessage() As String
        Dim message As String = ""
        If IsError Then
            message &= format("Error", ":")
        ElseIf IsWarning Then
            message &= format("Warning", ":")
        ElseIf [Id] Then
            message &= format("(#", "):")
        End If
        message &= Me.Message
        Return message
    End Function

    Private Function format(ByVal prefix As String, ByVal sufix As String) As String
        Dim message As String = prefix
        If [Id] Then
            message &= " #" & Trim(Str([Id]))
        End If
        message &= sufix
        Return message
    End Function
End Class
