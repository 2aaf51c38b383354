' Holds the super bars to be created in the analysis model, each a clSuperBarItem listing Revit
' element ids, and saves or restores them as text with a leading version token. CreateInRM builds
' each super bar from the user numbers of its member elements, then copies the new bar's unique id
' back to the item and applies the item's labels. Items whose number is already taken by a bar or
' an object are created last, under a free number.
Option Compare Text
Imports Autodesk.Revit.DB
Imports syspathsLib
Imports System

Public Class clRobotSuperBars
    Private SuperBars As Collection

    Const version As Integer = 1
    '---------------------------------------
    Public Function Add(Optional ByVal Number As Integer = 0, Optional ByVal UniqueId As Integer = 0) As clSuperBarItem
        Dim SuperBar As New clSuperBarItem
        SuperBars.Add(SuperBar)
        SuperBar.Number = Number
        SuperBar.UniqueId = UniqueId
        Return SuperBar
    End Function
    '---------------------------------------
    Public Sub Store(ByRef archive As String)
        Dim i, n As Integer
        Dim TheSuperBar As clSuperBarItem
        On Error Resume Next
        n = SuperBars.Count
        If n > 0 Then
            archive = archive & Trim(Str(version))
            archive = archive & " "

            For i = 1 To n
                TheSuperBar = Nothing
                TheSuperBar = SuperBars.Item(i)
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
        SuperBars.Clear()
        On Error Resume Next

        n = 1
        ' Same version-prefix format as clRevitOneToManyElements: the text before the first space
        ' is the version, which defaults to 1.
        pos = InStr(archive, " ")
        If pos > 0 Then
            s = Left(archive, pos - 1)
            pos = pos + 1
            n = Val(s)
        End If
        If pos <= 0 Then
            pos = 1
        End If

        Do
            ' Each pass adds a blank item that parses itself from pos, and the first failed parse
            ' ends the loop.
            TheSuperBar = Add()
            If TheSuperBar Is Nothing Then Exit Function
        Loop While (TheSuperBar.Retrieve(archive, pos, n))
        ' Removes the blank item left by the failed parse.
        Call SuperBars.Remove(SuperBars.Count)
        Retrieve = True

    End Function
    '---------------------------------------
    Private Sub CreateOneInRM(ByVal item As clSuperBarItem)
        Dim BarsIds As String = ""
        Dim i As Integer
        Dim i2 As Integer
        Dim Elem As Autodesk.Revit.DB.Element
        Dim EleId As Autodesk.Revit.DB.ElementId
        Dim elemUId As Long
        Dim p As Parameter
        On Error Resume Next
        For i = 1 To item.ElementIds.Count
            ' ElementIds hold Revit element id values here, turned back into elements so their
            ' user numbers can be read.
            elemUId = item.ElementIds.Item(i)
            EleId = New Autodesk.Revit.DB.ElementId(elemUId)
            Elem = Nothing
            Elem = RevitUtl.TheRevitDocument.GetElement(EleId)


            p = TheRevitParameters.GetUserNumberParameterByGUID(Elem)
            If p IsNot Nothing Then
                i2 = p.AsInteger()
                If i2 > 0 Then
                    ' Builds a list that starts with a space, such as " 12 13". Elements with no
                    ' user number, or a zero one, are left out.
                    BarsIds = BarsIds & " " & Trim(Str(i2))
                End If
            End If
        Next i
        ' No super bar is made when no member had a user number, and the item's UniqueId then
        ' stays as it was.
        If Len(BarsIds) > 0 Then
            m_BarServ.CreateSuperBar(item.Number, BarsIds)
            Dim Bar As RobotOM.RobotBar
            ' The new bar is fetched by its number so its unique id can be copied onto the item
            ' before the labels are applied.
            Bar = m_BarServ.Get(item.Number)
            item.UniqueId = Bar.UniqueId
            RobotLabels_BarSet(Bar, item.Labels, Nothing, Nothing)
        End If
    End Sub
    '---------------------------------------
    Public Sub CreateInRM()
        Dim i As Integer
        Dim RenumList As New Collection
        Dim TheSuperBar As clSuperBarItem

        For i = 1 To SuperBars.Count
            TheSuperBar = SuperBars.Item(i)
            ' A number already used by a bar or an object is deferred instead of created now.
            If (m_BarServ.Exist(TheSuperBar.Number) Or m_ObjServ.Exist(TheSuperBar.Number)) Then
                RenumList.Add(i)
            Else
                CreateOneInRM(TheSuperBar)
            End If
        Next i
        For i = 1 To RenumList.Count
            TheSuperBar = SuperBars.Item(RenumList.Item(i))
            If Not TheSuperBar Is Nothing Then
                ' Free numbers are requested only after every non-clashing item exists, so a
                ' renumbered bar cannot take a number that a later item kept.
                TheSuperBar.Number = m_BarServ.FreeNumber
                CreateOneInRM(TheSuperBar)
            End If

        Next i
    End Sub

    '---------------------------------------
    Public Sub New()
        SuperBars = New Collection
    End Sub
End Class
