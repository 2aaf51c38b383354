' Base for option classes that read and write named values, either as Revit parameters on the
' project-information element or as entries in the Revit journal. Parameter access goes through
' Param. The setters do nothing while the shared UseRevitParams switch is off, or when the
' parameter is missing or read-only. Journal values for one prefix live in a single string of
' alternating name|value fields, which SetJournal appends to and
' GetSingleParameterFromJournalString searches. Option Compare Text makes those name searches and
' the string comparisons case-insensitive.
Option Compare Text
Imports Autodesk.Revit.DB

Public Class clOptions
  ''' <summary>
  ''' This switch is shared by every options object. When it is False the setters skip Revit, and
  ''' subclasses keep their values elsewhere.
  ''' </summary>
  Public Shared UseRevitParams As Boolean = True

  Public Sub SetParam(ByVal ParamName As String, value As Boolean)
    If UseRevitParams Then
      Dim prm As Parameter
      Dim val As Integer
      prm = Param(ParamName)
      If prm IsNot Nothing Then
        ' Assigning a Boolean to an Integer gives -1 for True and 0 for False. The getters read
        ' any nonzero value as True.
        val = value
        If Not prm.IsReadOnly Then
          prm.Set(val)
        End If
      End If
    End If
  End Sub
  Public Sub SetParam(ByVal ParamName As String, val As Integer)
    If UseRevitParams Then
      Dim prm As Parameter
      prm = Param(ParamName)
      If prm IsNot Nothing Then
        If Not prm.IsReadOnly Then prm.Set(val)
      End If
    End If
  End Sub
  Public Sub SetParamIfHasNoValue(ByVal ParamName As String, val As Integer)
    If UseRevitParams Then
      Dim prm As Parameter
      prm = Param(ParamName)
      If prm IsNot Nothing Then
        If Not prm.IsReadOnly And Not prm.HasValue Then prm.Set(val)
      End If
    End If
  End Sub
  Public Sub SetParam(ByVal ParamName As String, val As String)
    If UseRevitParams Then
      Dim prm As Parameter
      prm = Param(ParamName)
      If prm IsNot Nothing Then
        If Not prm.IsReadOnly Then prm.Set(val)
      End If
    End If
  End Sub

  Public Function GetBoolParam(ByVal ParamName As String, DefaultVal As Boolean) As Boolean
    Dim prm As Parameter
    prm = Param(ParamName)
    GetBoolParam = DefaultVal
    If prm IsNot Nothing Then
      If prm.AsInteger() = 0 Then
        GetBoolParam = False
      Else
        GetBoolParam = True
      End If
    End If
  End Function
  Public Function GetIntegerParam(ByVal ParamName As String, DefaultVal As Integer) As Integer
    Dim prm As Parameter
    prm = Param(ParamName)
    GetIntegerParam = DefaultVal
    If prm IsNot Nothing Then
      GetIntegerParam = prm.AsInteger()
    End If
  End Function
  Public Function GetTextParam(ByVal ParamName As String, DefaultVal As String) As String
    Dim prm As Parameter
    prm = Param(ParamName)
    GetTextParam = DefaultVal
    If prm IsNot Nothing Then
      GetTextParam = prm.AsString()
    End If
  End Function

  ''' <summary>
  ''' Returns Nothing when there is no project-information element. Every getter then returns its
  ''' default, and every setter does nothing.
  ''' </summary>
  Public Function Param(ByVal ParamName As String) As Parameter
    Param = Nothing
    If TheRevitProjectInfoElement IsNot Nothing Then
      Param = TheRevitParameters.GetParameterByDefinitionName(TheRevitProjectInfoElement, ParamName)
    End If
  End Function

  Public Sub SetJournal(ByVal PrefixName As String, ByVal ParamName As String, value As Boolean)
    If value Then
      SetJournal(PrefixName, ParamName, "1")
    Else
      SetJournal(PrefixName, ParamName, "0")
    End If
  End Sub
  Public Sub SetJournal(ByVal PrefixName As String, ByVal ParamName As String, val As Integer)
    ' Str puts a leading space before non-negative numbers (Str(5) is " 5"), so Trim is needed for
    ' the stored text to match what the readers parse.
    SetJournal(PrefixName, ParamName, Trim(Str(val)))
  End Sub
  Public Sub SetJournal(ByVal PrefixName As String, ByVal ParamName As String, val As String)
    Dim Journalstr As String
    TheRevitJournal.RetrieveJournalItem(PrefixName, Journalstr)
    ' Each call appends to the entry. Starting from empty, writing UOptSilentMode True and then
    ' UOptIsFileMode False gives "UOptSilentMode|1|UOptIsFileMode|0".
    If Journalstr <> "" Then Journalstr += "|"
    Journalstr += ParamName
    Journalstr += "|"
    Journalstr += val
    TheRevitJournal.StoreJournalItem(PrefixName, Journalstr)
  End Sub
  Public Function GetBoolFromJournal(ByVal PrefixName As String, ByVal ParamName As String, DefaultVal As Boolean) As Boolean
    Dim sval As String
    Dim DefaultValStr As String
    If DefaultVal Then
      DefaultValStr = "1"
    Else
      DefaultValStr = "0"
    End If
    sval = GetTextFromJournal(PrefixName, ParamName, DefaultValStr)
    GetBoolFromJournal = DefaultVal
    If sval <> "" Then
      ' Val reads the leading number of the text, and CInt rounds it to an integer.
      If CInt(Val(sval)) = 0 Then
        GetBoolFromJournal = False
      Else
        GetBoolFromJournal = True
      End If
    End If
  End Function

  Public Function GetIntegerFromJournal(ByVal PrefixName As String, ByVal ParamName As String, DefaultVal As Integer) As Integer
    Dim sval As String
    Dim DefaultValStr As String
    DefaultValStr = Trim(Str(DefaultVal))
    sval = GetTextFromJournal(PrefixName, ParamName, DefaultValStr)
    GetIntegerFromJournal = DefaultVal
    If sval <> "" Then
      GetIntegerFromJournal = CInt(Val(sval))
    End If
  End Function

  Public Function GetTextFromJournal(ByVal PrefixName As String, ByVal ParamName As String, DefaultVal As String) As String
    Dim Journalstr As String
    Dim sval As String
    GetTextFromJournal = DefaultVal
    TheRevitJournal.RetrieveJournalItem(PrefixName, Journalstr)
    GetSingleParameterFromJournalString(Journalstr, ParamName, sval)
    ' An empty stored value is treated like a missing one and returns the default, so an empty
    ' string cannot be kept apart from an absent name.
    If sval <> "" Then
      GetTextFromJournal = sval
    End If
  End Function

  Private Sub GetSingleParameterFromJournalString(ByVal sJournalString As String, ByVal ParamName As String, ByRef sValue As String)
    ' Finds the first occurrence of name|. With "UOptSilentMode|1|UOptIsFileMode|0" and
    ' UOptIsFileMode, i is 18 and j1 is 33. No later bar exists, so j2 becomes 34 and Mid returns
    ' "0".
    Dim i As Integer = InStr(sJournalString, ParamName + "|")
    sValue = ""
    If i > 0 Then
      Dim j1 As Integer = i + Len(ParamName) + 1
      Dim j2 As Integer = InStr(j1, sJournalString, "|")
      If j2 <= 0 Then j2 = Len(sJournalString) + 1
      sValue = Mid(sJournalString, j1, j2 - j1)
    End If
  End Sub
End Class
