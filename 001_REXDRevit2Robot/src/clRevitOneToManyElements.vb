' Keeps an ordered list of super-bar groups, each tying one unique id and number to a set of
' member ids, and finds a group from either side. Lookup by member id goes through a dictionary
' built on first use and dropped whenever Add or ChangeUserNumbersToRuids changes the groups, so
' it is rebuilt on the next query. Store writes a version token and then each group's own text.
' Retrieve reads that back by creating groups until one fails to parse. ChangeUserNumbersToRuids
' must run after the bars exist in the analysis model, because it looks each member number up
' there.
Option Compare Text
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports System
Imports System.Collections.Generic
Imports System.IO.Pipes


Public Class clRevitOneToManyElements
    ''' <summary>
    ''' Visual Basic Collection of clSuperBarItem in insertion order, indexed from 1. The position
    ''' in it is what Ruid2SuperElement stores, so removing or reordering items makes that map
    ''' wrong.
    ''' </summary>
    Private OneToManyElements As Collection
    ''' <summary>
    ''' Maps a member unique id to the 1-based index of the first group holding it. Nothing means
    ''' not yet built or stale.
    ''' </summary>
    Private Ruid2SuperElement As Scripting.Dictionary

    Const version As Integer = 1
    '---------------------------------------
    Public Function Add(Optional ByVal Number As Integer = 0, Optional ByVal UniqueId As Integer = 0) As clSuperBarItem
        Dim SuperBar As New clSuperBarItem
        OneToManyElements.Add(SuperBar)
        ' A new group can change which ids map where, so the cached map is dropped and
        ' Item4RobotObject rebuilds it on demand.
        Ruid2SuperElement = Nothing
        SuperBar.Number = Number
        SuperBar.UniqueId = UniqueId
        Return SuperBar
    End Function
    '---------------------------------------
    Public Function Item4RevitId(ByVal UniqueId As Integer) As clSuperBarItem
        Dim S As clSuperBarItem
        Dim Result As clSuperBarItem
        Result = Nothing
        ' Linear scan. When unique ids repeat, the earliest added group wins, and Nothing comes
        ' back when none matches.
        For Each S In OneToManyElements
            If S.UniqueId = UniqueId Then
                Result = S
                Exit For
            End If
        Next S
        Item4RevitId = Result

    End Function
    '---------------------------------------
    ''' <summary>
    ''' The first group holding the analysis unique id, or Nothing.
    ''' </summary>
    Public Function Item4RobotObject(ByVal Ruid As Integer) As clSuperBarItem
        ' The map is built on the first query after any change, so a run of queries costs one pass
        ' over all groups plus one dictionary lookup each.
        If Ruid2SuperElement Is Nothing Then InitRuid2SuperElement()
        If Ruid2SuperElement Is Nothing OrElse Not Ruid2SuperElement.Exists(Ruid) Then Return Nothing
        Return Item(Ruid2SuperElement.Item(Ruid))
    End Function
    '---------------------------------------
    ''' <summary>
    ''' After the bars are created in the analysis model, replaces the bar user numbers held by
    ''' every group with the bars' unique ids. A number with no bar is dropped.
    ''' </summary>
    Public Sub ChangeUserNumbersToRuids()
        For Each TheSuperBar As clSuperBarItem In OneToManyElements
            Dim Ruids As New Collection
            ' Member numbers with no bar in the analysis model are skipped, so a group can end up
            ' with fewer ids or an empty list.
            For Each Number In TheSuperBar.ElementIds
                If m_BarServ.Exist(Number) Then
                    Dim Bar As RobotOM.RobotBar = m_BarServ.Get(Number)
                    Ruids.Add(Bar.UniqueId)
                End If
            Next
            TheSuperBar.ElementIds = Ruids
        Next
        ' The member ids have changed, so the id-to-group map no longer holds and must be rebuilt.
        Ruid2SuperElement = Nothing
    End Sub
    '---------------------------------------
    Public Function Item(ByVal Index As Integer) As clSuperBarItem
        Dim Result As clSuperBarItem
        Result = Nothing
        Try
            ' Collection indexes start at 1. An index of 0 or past Count raises, and the catch
            ' turns that into Nothing for the caller.
            Result = OneToManyElements.Item(Index)
        Catch ex As Exception
        End Try
        Item = Result
    End Function
    '---------------------------------------
    Public Sub Store(ByRef archive As String)
        Dim i, n As Integer
        Dim TheSuperBar As clSuperBarItem
        On Error Resume Next
        n = OneToManyElements.Count
        If n > 0 Then
            ' Leading version token and a space. An empty list writes nothing at all, which
            ' Retrieve then reads as version 1.
            archive = archive & Trim(Str(version))
            archive = archive & " "

            For i = 1 To n
                TheSuperBar = Nothing
                TheSuperBar = OneToManyElements.Item(i)
                If Not TheSuperBar Is Nothing Then
                    TheSuperBar.Store(archive)
                End If
            Next i
        End If
    End Sub
    '---------------------------------------
    Public Function Retrieve(ByRef archive As String) As Boolean
        Dim i As Integer
        Dim TheSuperBar As clSuperBarItem
        Dim n As Integer
        Dim v As Integer
        Dim s As String
        Dim pos As Integer
        OneToManyElements.Clear()
        On Error Resume Next

        n = 1
        ' The text before the first space is the version: "1 ..." gives n = 1, and parsing resumes
        ' at position 3. Without a space, the whole archive is read as item data from position 1.
        pos = InStr(archive, " ")
        If pos > 0 Then
            s = Left(archive, pos - 1)
            pos = pos + 1
            n = Val(s)
        End If
        If pos <= 0 Then
            pos = 1
        End If

        While True
            ' Each pass adds a blank group and lets it parse itself from pos. The loop ends only
            ' when an item fails to parse.
            TheSuperBar = Add()
            If TheSuperBar Is Nothing Then Exit Function
            If Not TheSuperBar.Retrieve(archive, pos, n) Then
                ' The blank group added for the failed parse is the last one, so removing at Count
                ' discards it.
                Call OneToManyElements.Remove(OneToManyElements.Count)
                Exit While
            Else
                ' A group whose unique id fails the element id check is dropped, and reading
                ' carries on with the next item.
                If Not RevitUtl.SafeIsValidElementIdValue(TheSuperBar.UniqueId) Then
                    Call OneToManyElements.Remove(OneToManyElements.Count)
                End If
            End If
        End While
        Retrieve = True

    End Function

    '---------------------------------------
    Private Sub InitRuid2SuperElement()

        Dim TheSuperBar As clSuperBarItem
        Dim i, n As Integer
        Dim j, m As Integer
        Dim uid As Integer

        ' Late-bound dictionary. If creation fails, the map stays Nothing and Item4RobotObject
        ' reports no match.
        Ruid2SuperElement = CreateObject("Scripting.Dictionary")
        If Not Ruid2SuperElement Is Nothing Then
            n = OneToManyElements.Count
            For i = 1 To n
                TheSuperBar = OneToManyElements.Item(i)

                m = TheSuperBar.ElementIds.Count
                For j = 1 To m
                    uid = TheSuperBar.ElementIds.Item(j)
                    ' A member listed in several groups maps to the earliest one, which gives the
                    ' "first group" rule of Item4RobotObject.
                    If Not Ruid2SuperElement.Exists(uid) Then
                        Call Ruid2SuperElement.Add(uid, i)
                    End If
                Next j
            Next i
        End If
    End Sub
    '---------------------------------------
    Public Sub New()
        Ruid2SuperElement = Nothing
        OneToManyElements = New Collection


    End Sub
End Class
