Option Compare Text
Imports System.Diagnostics
Imports System.IO


Namespace Global.REX.Common


''' <summary>
''' Logs to a file and the Windows event log, and keeps a ring buffer of recent trace steps. The
''' instance methods forward to the object that GetInstance returns, so Setup, Log and Trace all act
''' on the same state.
''' </summary>
Public Class REXLogger
    '-----------------------------------------------------------------------------------------------------------------------
    ' Event Log setup constants
    '-----------------------------------------------------------------------------------------------------------------------
    Public Const LOG_REX As String = "AREX"
    Public Const LOG_REVIT As String = "Revit"
    Public Const LOG_ENGINE As String = "Engine"
    Public Enum LogCategory As Integer
        NORMAL = 0
        CRITICAL = 1
    End Enum

    ''' <summary>
    ''' These values are compared as numbers. OFF through NOTICE (0 to 4) always go to the event
    ''' log. A file line is written only when the entry's level is less than or equal to LogLevel,
    ''' so reordering these changes both rules.
    ''' </summary>
    Public Enum Level
        lvOFF
        lvCRITICAL
        lvERROR
        lvWARNING
        lvNOTICE
        lvLOG
        lvDEBUG
    End Enum

    Private lev As Level
    Private fmt As String           ' Format string for log entries
    Private fileRef As String = ""  ' If empty, no file log will be saved

    Protected levMap As Dictionary(Of Level, String)
    '-----------------------------------------------------------------------------------------------------------------------
    ' dealing with Windows event log 
    '-----------------------------------------------------------------------------------------------------------------------
    Private logName As String = "Autodesk REX"
    Private srcName As String = ""
    '-----------------------------------------------------------------------------------------------------------------------
    ' Built in the trace function
    Private Const BuiltInTraceLimit As Integer = 100
    '-----------------------------------------------------------------------------------------------------------------------
    Private m_InitTrace As Boolean = True
    Private m_TraceLimit As Integer = BuiltInTraceLimit
    Private m_iTrace As Integer
    Private m_nTrace As Integer
    Private m_vTrace() As String

    Public Property LogLevel As Level
        Get
            Return GetInstance().lev
        End Get
        Set
            GetInstance().lev = Value
        End Set
    End Property

    Public Property Format As String
        Get
            Return GetInstance().fmt
        End Get
        Set
            GetInstance().fmt = Value
        End Set
    End Property

    ''' <summary>
    ''' The first call creates the object and runs Init on it. Later calls return that same object.
    ''' </summary>
    Public Function GetInstance() As REXLogger
        ' leva una logica di SINGLETON
        Static gpSelf As REXLogger = Nothing
        Static done As Boolean = False
        ' initialize self
        If Not done Then
            gpSelf = New REXLogger()
            gpSelf.Init()
            done = True
        End If
        Return gpSelf
    End Function

    Public Sub Setup(ByVal src As String)
        GetInstance().Init()
        GetInstance().setSource(src)
    End Sub

    '*** Setup Logging - method and variables

    Public Sub Setup(ByVal src As String, ByVal filename As String)
        GetInstance().Init()
        GetInstance().fileRef = filename
        GetInstance().setSource(src)
    End Sub

    Public Sub Setup(ByVal src As String, ByVal filename As String, ByVal format As String)
        GetInstance().Init()
        GetInstance().fileRef = filename
        GetInstance().fmt = format
        GetInstance().setSource(src)
    End Sub

    Public Sub Setup(ByVal src As String, ByVal filename As String, ByVal format As String, ByVal level As Level)
        ' Init must run first because it resets LogLevel and Format. Init does not touch fileRef
        ' or srcName, so Setup(src) keeps a file name set earlier.
        GetInstance().Init()
        GetInstance().fileRef = filename
        GetInstance().fmt = format
        GetInstance().lev = level
        GetInstance().setSource(src)
    End Sub

    Private Sub setSource(ByVal src As String)
        ' An empty source falls back to the executing assembly name. For example, "Export" becomes
        ' "AREX.Export".
        If (src = "") Then src = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        ' create the log event source if needed
        srcName = "AREX." + src
    End Sub

    Public Sub Init()
        lev = Level.lvERROR 'default level

        ' Only these six levels have a tag. For lvOFF, the lookup in logMe throws,
        ' and the empty Catch drops the file line.
        levMap = New Dictionary(Of Level, String)
        levMap.Item(Level.lvDEBUG) = "[D]"
        levMap.Item(Level.lvLOG) = "[L]"
        levMap.Item(Level.lvNOTICE) = "[N]"
        levMap.Item(Level.lvWARNING) = "[W]"
        levMap.Item(Level.lvERROR) = "[E]"
        levMap.Item(Level.lvCRITICAL) = "[C]"
        fmt = "{date} {time} - {level} - {message}"
    End Sub

    Private Sub logMe(ByVal msg As String)
        logMe(lev, msg, LogCategory.NORMAL)
    End Sub

    ''' <summary>
    ''' Errors from creating the event source are caught in logToEventLog, so they do not cost the
    ''' file line. Any other exception ends this method early and the entry is lost.
    ''' </summary>
    Private Sub logMe(ByVal l As Level, ByVal msg As String, ByVal cat As LogCategory)
        Try
            ' Check if we need to write something in the log
            If l <= 4 Then logToEventLog(l, msg, cat)

            If l > lev Then Exit Sub

            If (fileRef <> "") Then ' We don't save anything if we don't use log file

                'create the log entry as per the format
                Dim entry As String = fmt
                ' The short date and time formats follow the current culture.
                Dim curDate As String = DateTime.Now.ToShortDateString()
                Dim curTime As String = DateTime.Now.ToShortTimeString()
                entry = entry.Replace("{date}", curDate)
                entry = entry.Replace("{time}", curTime)
                entry = entry.Replace("{level}", levMap.Item(l))
                ' The message is substituted last, so any "{date}" or "{level}" text inside it is
                ' left unexpanded.
                entry = entry.Replace("{message}", msg)

                Dim objStreamWriter As StreamWriter
                If Not (File.Exists(fileRef)) Then
                    objStreamWriter = File.CreateText(fileRef)
                Else
                    objStreamWriter = File.AppendText(fileRef)
                End If
                'Write to the file:
                objStreamWriter.WriteLine(entry)
                'Close the stream:
                objStreamWriter.Close()
            End If
        Catch
        End Try

    End Sub

    Protected Sub logToEventLog(ByVal l As Level, ByVal message As String, ByVal cat As LogCategory)
        Using myLog As New EventLog
            ' LOG and DEBUG never reach here from logMe. OFF falls through as Information.
            Dim evType As EventLogEntryType = EventLogEntryType.Information
            Dim evCat As LogCategory = cat

            Select Case l
                Case Level.lvWARNING
                    evType = EventLogEntryType.Warning
                Case Level.lvNOTICE
                    evType = EventLogEntryType.Information
                Case Level.lvERROR
                    evType = EventLogEntryType.Error
                Case Level.lvCRITICAL
                    evType = EventLogEntryType.Error
                    evCat = LogCategory.CRITICAL
            End Select

            If srcName = "" Then setSource("") ' Set as default application name

            ' Creating an event source is attempted only when neither the log nor the source exists.
            ' Exceptions from these calls are caught and ignored here.
            Try
                If (Not EventLog.Exists(logName) And Not EventLog.Exists(srcName)) Then
                    EventLog.CreateEventSource(New EventSourceCreationData(srcName, logName))
                    myLog.Log = logName
                    myLog.ModifyOverflowPolicy(OverflowAction.OverwriteOlder, 1)
                End If
            Catch
            End Try
            ' Entries are written under the fixed source LOG_REX. srcName only appears as a prefix of
            ' the message text, for example "AREX.Export - text".
            myLog.Source = LOG_REX
            myLog.Log = logName

            Try
                ' The category becomes the event ID: 0 for NORMAL and 1 for CRITICAL.
                Dim eventId As Short = evCat
                myLog.WriteEntry(srcName + " - " + message, evType, 0, eventId)
            Catch
            End Try
        End Using
    End Sub

    '*** Utility to display exceptions
    Public Function FormatException(ByVal ex As Exception) As String
        Dim sep As String = ""
        Dim trc As String = Me.FormatTrace
        If Len(trc) > 0 Then sep = "; "
        ' The "; " separator is added only when a trace exists.
        Return ex.Message + "; StackTrace: " + ex.StackTrace + sep + trc
    End Function

    '-----------------------------------------------------------------------------------------------
    ' dealing with overloading in VB.NET
    '-----------------------------------------------------------------------------------------------
    Public Sub Log(ByVal msg As String)
        ' This uses the current LogLevel, so the file check always passes. At the default lvERROR,
        ' the entry also goes to the event log.
        GetInstance().logMe(msg)
    End Sub

    Public Sub Log(ByVal msg As String, ByVal ex As Exception)
        GetInstance().logMe(msg + ": " + FormatException(ex))
    End Sub

    Public Sub Log(ByVal l As Level, ByVal msg As String)
        GetInstance().logMe(l, msg, LogCategory.NORMAL)
    End Sub

    Public Sub Log(ByVal l As Level, ByVal msg As String, ByVal cat As LogCategory)
        GetInstance().logMe(l, msg, cat)
    End Sub

    Public Sub Log(ByVal l As Level, ByVal msg As String, ByVal ex As Exception)
        GetInstance().logMe(l, msg + ": " + FormatException(ex), LogCategory.NORMAL)
    End Sub

    Public Sub Log(ByVal l As Level, ByVal msg As String, ByVal ex As Exception, ByVal cat As LogCategory)
        GetInstance().logMe(l, msg + ": " + FormatException(ex), cat)
    End Sub

    '-----------------------------------------------------------------------------------------------
    ' dealing with Trace
    '-----------------------------------------------------------------------------------------------
    Private Sub TraceInit()
        ' The buffer is allocated lazily on the first AddTrace.
        If Not (m_InitTrace) Then Return
        m_nTrace = 0
        m_InitTrace = False
        TraceReinit()
    End Sub

    '******************************************************************************************************************
    ' reset the trace settings and reinitializes the array; if some values are there, they are copied
    ' in the new vector
    ' if the new vector is smaller, then only the first [size] values are copied; not for current
    ' Revit version where only report the error by setting the limit to 100
    '******************************************************************************************************************
    Private Sub TraceReinit()
        Dim vsize As Integer = m_nTrace
        ' The array has m_TraceLimit + 1 slots, and only 0 to m_TraceLimit - 1 are used. Resetting
        ' the index and count hides earlier entries even though the array still holds them.
        ReDim Preserve m_vTrace(0 To m_TraceLimit)
        m_iTrace = 0
        m_nTrace = 0
    End Sub

    Public Property TraceLimit()
        Get
            Return GetInstance().m_TraceLimit
        End Get
        Set(ByVal Value)
            ' Values of zero or less, and the current value, are ignored. Any real change clears
            ' the trace.
            Dim inst As REXLogger = GetInstance()
            If (Value > 0 And Value <> inst.m_TraceLimit) Then
                inst.m_TraceLimit = Value
                inst.TraceReinit()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ring buffer: once the limit is reached, the oldest entry is overwritten. With limit 100,
    ''' after 150 calls m_iTrace is 50 and m_nTrace is 100.
    ''' </summary>
    Private Sub AddTrace(ByVal msg As String)
        TraceInit()
        m_vTrace(m_iTrace) = msg
        m_iTrace += 1
        If (m_iTrace >= m_TraceLimit) Then m_iTrace = 0
        If (m_nTrace < m_TraceLimit) Then m_nTrace += 1
    End Sub

    Private Function FormatN(ByVal n As Integer, ByVal minChar As Integer) As String
        ' Str puts a leading space before non-negative numbers, so Trim removes it. FormatN(7, 5)
        ' gives "    7", and longer numbers are not cut.
        Dim s As String = Trim(Str(n))
        Dim nc As Integer = Len(s)
        Dim cnt As Integer = (minChar - nc)
        Dim Item As String
        For k As Integer = 1 To cnt
            Item += " "
        Next k
        Item += s
        Return Item
    End Function

    ''' <summary>
    ''' Walks backwards from the newest entry. The newest is numbered m_nTrace and the oldest 1.
    ''' Lines end in vbCr only.
    ''' </summary>
    Private Function FormatTrace1() As String
        If (m_nTrace < 1) Then Return ""
        Dim ss As String = vbCr + "Trace:" + vbCr
        Dim jj As Integer = m_iTrace
        Dim k As Integer = m_nTrace
        While (k > 0)
            k -= 1
            ' take one step back
            jj -= 1
            ' This wrap mirrors the one in AddTrace.
            If (jj < 0) Then jj = m_TraceLimit - 1
            ss = ss + FormatN(k + 1, 5) + ": " + m_vTrace(jj) + vbCr
        End While
        Return ss
    End Function

    Public Function FormatTrace() As String
        Dim ss As String
        ss = GetInstance().FormatTrace1()
        Return ss
    End Function

    Public Sub Trace(ByVal msg As String)
        GetInstance().AddTrace(msg)
    End Sub


End Class
End Namespace
