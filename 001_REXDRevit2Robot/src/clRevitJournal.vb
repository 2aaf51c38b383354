' Stores and reads typed values in the Revit command's journal data, so that a replayed command
' can run without asking the user. SetCommandData must be called before anything else. Journal
' data that is already filled marks a replay and turns UserInteraction off. Empty journal data
' gets a marker entry instead. Integers and booleans are written as strings ("1"/"0" for booleans)
' and read back through RetrieveJournalItem with Val. Every store and read silently does nothing
' while no command data is set.
Option Compare Text

Imports REX.Common.Revit

Public Class clRevitJournal

    Private m_commandData As Autodesk.Revit.UI.ExternalCommandData
    Private m_userInteraction As Boolean

    ' УПРАВЛЕНИЕ ПОТОКОМ ОСТАНОВ !!!
    Public Function UserInteraction() As Boolean
        UserInteraction = m_userInteraction
    End Function

    Public Sub StoreJournalItem(ByVal sId As String, ByVal sValue As String)

        ' РАБОТА НЕ ВСЕГДА
        If m_commandData IsNot Nothing AndAlso m_commandData.JournalData IsNot Nothing Then
            ' Removing the key first lets a repeated id overwrite its value, because Add would
            ' fail on a duplicate key.
            If m_commandData.JournalData.ContainsKey(sId) = True Then
                m_commandData.JournalData.Remove(sId)
            End If
            m_commandData.JournalData.Add(sId, sValue)
        End If
    End Sub

    Public Sub StoreJournalItem(ByVal sId As String, ByVal Value As Integer)

        ' РАБОТА НЕ ВСЕГДА
        If m_commandData IsNot Nothing AndAlso m_commandData.JournalData IsNot Nothing Then
            If m_commandData.JournalData.ContainsKey(sId) = True Then
                m_commandData.JournalData.Remove(sId)
            End If
            ' Str puts a leading space before non-negative numbers, which Trim removes: 5 becomes
            ' " 5" and then "5".
            m_commandData.JournalData.Add(sId, Trim(Str(Value)))
        End If
    End Sub

    Public Sub StoreJournalItem(ByVal sId As String, ByVal Value As Boolean)

        ' РАБОТА НЕ ВСЕГДА
        If m_commandData IsNot Nothing AndAlso m_commandData.JournalData IsNot Nothing Then
            If m_commandData.JournalData.ContainsKey(sId) = True Then
                m_commandData.JournalData.Remove(sId)
            End If
            If Value = True Then
                m_commandData.JournalData.Add(sId, "1")
            Else
                m_commandData.JournalData.Add(sId, "0")
            End If
        End If
    End Sub

    Public Sub RetrieveJournalItem(ByVal sId As String, ByRef sValue As String)
        ' A missing key, or no command data at all, returns "".
        sValue = ""
        If m_commandData IsNot Nothing AndAlso m_commandData.JournalData IsNot Nothing Then
            If m_commandData.JournalData.ContainsKey(sId) = True Then
                sValue = m_commandData.JournalData.Item(sId)
            End If
        End If
    End Sub

    Public Sub RetrieveJournalIntegerItem(ByVal sId As String, ByRef Value As Integer)
        Dim sValue As String
        Me.RetrieveJournalItem(sId, sValue)
        Value = 0
        ' Val reads the leading number, so "12abc" gives 12 and text with no number gives 0.
        ' Assigning "7.9" to the Integer rounds it to 8.
        If sValue = "" = False AndAlso Val(sValue) <> 0 Then
            Value = Val(sValue)
        End If
    End Sub

    Public Sub RetrieveJournalBooleanItem(sId As String, ByRef Value As Boolean)
        Dim sValue As String
        Me.RetrieveJournalItem(sId, sValue)
        Value = False
        ' Any string with a non-zero leading number, such as "1" or "-2", gives True.
        If sValue = "" = False AndAlso Val(sValue) <> 0 Then
            Value = True
        End If
    End Sub

    ''' <summary>
    ''' commandData must not be Nothing, because its JournalData is read at once. A non-zero Count
    ''' converts to True.
    ''' </summary>
    Public Sub SetCommandData(ByVal commandData As Autodesk.Revit.UI.ExternalCommandData)
        m_commandData = commandData
        ' IF BATCH MODE - OR ONLY COMMAND
        If m_commandData.JournalData.Count Then
            m_userInteraction = False
        Else
            m_commandData.JournalData.Add("RevitToRobot", "RevitToRobot")
        End If
    End Sub

    Public Sub New()
        m_commandData = Nothing
        ' Interaction stays on until SetCommandData finds journal entries that are already filled.
        m_userInteraction = True '  ONLY FOR INITIALIZATION
    End Sub
End Class
