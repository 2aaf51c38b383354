' Manages the section database lists used by the exporter. It fills a list control either from a
' filtered array that applies to one call only or from the databases found in the project
' preferences. It edits the preferences' active database list by adding names and reordering
' entries, and that list uses positions starting at 1. The top and bottom helpers repeat
' single-step moves until one refuses. Label helpers read a database alias or a stored Revit name
' from Robot section data and return an empty string when there is none or when an error occurs.
Option Compare Text
Option Strict Off
Option Explicit On

Imports REX.RVT.Utilities
Imports REX.RVB.Utilities
Imports RevitAPI = Autodesk.Revit.DB
Imports RevitAPIUI = Autodesk.Revit.UI


Module RobotSectionsDB
    ''' <summary>
    ''' Read as a 0-based array of which only the first nFilteredDB entries are used, and only while
    ''' isFilteredDB is True.
    ''' </summary>
    Public vFilteredDB As String()
    Public isFilteredDB As Boolean = False
    Public nFilteredDB As Integer = 0

    Public Function GetProgramVersion() As String
        Dim myVersion As String = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion
        GetProgramVersion = myVersion
    End Function

    ''' <summary>
    ''' ctrl is late bound, so any object exposing Items.Clear and Items.Add works. Because the
    ''' filter flag is cleared at the end, the next call shows the full found list unless the flag
    ''' is set again.
    ''' </summary>
    Public Sub SectionsDB_FillAvailableDBList(ByRef ctrl As Object)
        ctrl.Items.Clear()

        Dim i As Integer, DBItem As String
        If isFilteredDB Then
            For i = 0 To nFilteredDB - 1
                DBItem = vFilteredDB(i)
                ctrl.Items.Add(DBItem)
            Next i
        Else
            Dim nDBs As Integer = Revit2Robot.TheRobotProjectPreferences.SectionsFound.Count
            ' SectionsFound is read with positions 1 through Count, unlike the 0-based filtered
            ' array.
            For i = 1 To nDBs
                DBItem = Revit2Robot.TheRobotProjectPreferences.SectionsFound.Get(i)
                ctrl.Items.Add(DBItem)
            Next i
        End If
        ' Reset filtered property
        isFilteredDB = False
    End Sub

    Public Function SectionsDB_GetActiveDBList() As List(Of String)
        Return Revit2RobotRSAOnly.SectionsDBGetActiveDBList(Revit2Robot.TheRobotProjectPreferences)
    End Function

    Public Sub SectionsDB_SetActiveDBList(ByVal ActiveDBList As List(Of String))

        Dim nCount As Integer = ActiveDBList.Count

        Dim s As String = ""

        For Each s In ActiveDBList
            ' Names are upper-cased so the suffix test ignores case, and a trailing "PRO" or "JST"
            ' is stripped. For example, "abcPro" becomes "ABCPRO" and then "ABC". An entry that
            ' ends up empty stops the loop, so no later entries are added.
            s = s.ToUpper
            If s.EndsWith("PRO") Or s.EndsWith("JST") Then
                s = Left(s, Len(s) - 3)
            End If
            If s = "" Then
                Exit For
            End If
            SectionsDB_AddDB(s)
        Next

    End Sub

    ''' <summary>
    ''' Returns True only when the name is not already active (Find gives 0 or less) and Add reports
    ''' a positive position. A duplicate name therefore returns False and leaves the list unchanged.
    ''' </summary>
    Public Function SectionsDB_AddDB(ByVal name As String) As Boolean
        SectionsDB_AddDB = False
        With Revit2Robot.TheRobotProjectPreferences.SectionsActive
            If .Find(name) <= 0 Then
                If .Add(name) > 0 Then
                    SectionsDB_AddDB = True
                End If
            End If
        End With
    End Function


    Public Function SectionsDB_MoveUp(ByVal index As Integer) As Boolean

        SectionsDB_MoveUp = False
        With Revit2Robot.TheRobotProjectPreferences.SectionsActive
            ' Position 1 is already the top, so it and any lower value are refused without
            ' touching the list.
            If index <= 1 Then
                Exit Function
            End If
            .ChangeIndex(index, index - 1)
            SectionsDB_MoveUp = True
        End With

    End Function

    Public Function SectionsDB_MoveDown(ByVal index As Integer) As Boolean

        SectionsDB_MoveDown = False
        With Revit2Robot.TheRobotProjectPreferences.SectionsActive
            ' The last position, or anything past it, cannot move down.
            If index >= .Count Then
                Exit Function
            End If
            .ChangeIndex(index, index + 1)
            SectionsDB_MoveDown = True
        End With

    End Function

    ''' <summary>
    ''' Bubbles the entry upward one step at a time. For example, index 3 swaps 3↔2 and then 2↔1,
    ''' and MoveUp(1) then fails. The result is True if at least one move happened and False for an
    ''' entry already at the top.
    ''' </summary>
    Public Function SectionsDB_MoveTop(ByVal index As Integer) As Boolean

        Dim index1 As Integer = index
        SectionsDB_MoveTop = False
        While SectionsDB_MoveUp(index1)
            index1 = index1 - 1
            SectionsDB_MoveTop = True
        End While

    End Function

    ''' <summary>
    ''' Mirrors SectionsDB_MoveTop in the other direction. It stops when the entry reaches Count and
    ''' returns False if no move was possible.
    ''' </summary>
    Public Function SectionsDB_MoveBottom(ByVal index As Integer) As Boolean

        Dim index1 As Integer = index
        SectionsDB_MoveBottom = False
        While SectionsDB_MoveDown(index1)
            index1 = index1 + 1
            SectionsDB_MoveBottom = True
        End While

    End Function

    Public Function SectionsDB_GetDBName(ByVal LabelData As RobotOM.RobotBarSectionData) As String
        Dim sdb As String
        SectionsDB_GetDBName = ""
        ' Any COM error, such as a missing alias, is ignored, and the function then returns its
        ' preset empty string.
        On Error Resume Next
        sdb = LabelData.GetAlias(0)
        If sdb <> "" Then
            ' The alias at position 0 gets "Pro" appended, which matches the suffix that
            ' SectionsDB_SetActiveDBList strips.
            SectionsDB_GetDBName = sdb & "Pro"
        End If
    End Function

    Public Function SectionsDB_GetNameRevit(ByVal LabelData As RobotOM.RobotBarSectionData) As String
        SectionsDB_GetNameRevit = ""
        On Error Resume Next
        Dim value As String = ""

        ' FindAlias writes the alias text into value ByRef. An empty value is treated the same as
        ' a missing alias.
        If LabelData.FindAlias("NAME_REVIT", value) Then
            If value <> "" Then
                SectionsDB_GetNameRevit = value
            End If
        End If
    End Function

End Module
