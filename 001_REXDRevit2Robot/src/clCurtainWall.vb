' Tracks one curtain wall's host element and two maps from Robot user numbers to Revit element id
' values, one for mullions and one for panels. It writes them to, and reads them from, a plain
' string archive. Store appends "<host id> ", then each map as "(key,value key,value)", then a
' trailing space. Retrieve must read the same fields in the same order, advancing a shared 1-based
' position, and then looks the host up in the document.
Option Compare Text
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.DB
Imports RobotOM
Imports REX.Geometry.Structure
Imports REX.Geometry
Imports REX.RevitApp

Public Class clCurtainWall
    Public RSTHostWall As Autodesk.Revit.DB.Element
    Public RMMullions As Dictionary(Of Integer, Integer)
    Public RMPanels As Dictionary(Of Integer, Integer)
    Public Tolerance As Double
    Public GridPnts As List(Of Autodesk.Revit.DB.XYZ)
    ''' <summary>
    ''' The first element recorded for a Robot number is kept; later calls with the same number are
    ''' ignored.
    ''' </summary>
    Public Sub AddMullion(ByVal Element As Autodesk.Revit.DB.Element, ByVal RMUNum As Integer)
        If Not RMMullions.ContainsKey(RMUNum) Then
            RMMullions.Add(RMUNum, Element.Id.Value)
        End If
    End Sub
    Public Sub AddPanel(ByVal Element As Autodesk.Revit.DB.Element, ByVal RMUNum As Integer)
        If Not RMPanels.ContainsKey(RMUNum) Then
            RMPanels.Add(RMUNum, Element.Id.Value)
        End If
    End Sub
    Public Sub Store(ByRef archive As String)
        archive = archive & RSTHostWall.Id.Value.ToString
        archive = archive & " "
        StoreDict(archive, RMMullions)
        StoreDict(archive, RMPanels)
        archive = archive & " "
    End Sub 'Store
    ''' <summary>
    ''' Reads the host id up to the next space, then both maps, then one optional space, and leaves
    ''' pos after them. For example, "123 (5,800 6,801)() " read from pos 1 gives mullions {5:800,
    ''' 6:801}, empty panels and pos 21. It succeeds only when both maps parse and the host id is
    ''' nonzero, yet the maps are already replaced even when the id is 0.
    ''' </summary>
    Public Function Retrieve(ByRef archive As String, ByRef pos As Integer, _
                         ByVal version As Integer) As Boolean
        Dim Success As Boolean = False
        Dim startPos As Integer = pos
        Dim endPos As Integer = pos
        endPos = InStr(startPos, archive, " ")
        If endPos > 0 Then
            Dim wss As String = Mid(archive, startPos, endPos - startPos)
            pos = endPos + 1
            If RetrieveDict(archive, pos, version, RMMullions) Then
                If RetrieveDict(archive, pos, version, RMPanels) Then
                    If InStr(pos, archive, " ") = pos Then
                        pos = pos + 1
                    End If
                    Dim RevitId As Long = Val(wss)
                    If RevitId <> 0 Then
                        Dim ReId As New Autodesk.Revit.DB.ElementId(RevitId)
                        RSTHostWall = RevitUtl.TheRevitDocument.GetElement(ReId)
                        Success = True
                    End If
                End If
            End If
        End If
        Retrieve = Success
    End Function
    ''' <summary>
    ''' Pairs are written in the dictionary's enumeration order, separated by single spaces; an
    ''' empty dictionary gives "()".
    ''' </summary>
    Private Sub StoreDict(ByRef archive As String, ByVal dict As Dictionary(Of Integer, Integer))
        archive = archive & "("
        Dim bFirst As Boolean = True
        For Each kvp As KeyValuePair(Of Integer, Integer) In dict
            If Not bFirst Then
                archive = archive & " "
            End If
            archive = archive & kvp.Key.ToString
            archive = archive & ","
            archive = archive & kvp.Value.ToString
            bFirst = False
        Next kvp
        archive = archive & ")"
    End Sub
    ''' <summary>
    ''' Needs "(" exactly at pos, and on success leaves pos just past ")". The first number of each
    ''' pair becomes the key, matching Store. It returns False, with dict already cleared and
    ''' possibly partly filled, when a pair lacks its comma or either number parses to 0 through
    ''' Val; a repeated key makes Dictionary.Add throw.
    ''' </summary>
    Private Function RetrieveDict(ByRef archive As String, ByRef pos As Integer, _
        ByVal version As Integer, _
        ByVal dict As Dictionary(Of Integer, Integer)) As Boolean
        Dim Success As Boolean = False
        Dim startPos As Integer = pos
        Dim endPos As Integer = pos
        endPos = InStr(pos, archive, "(")
        If endPos = pos Then
            pos = pos + 1
            startPos = pos
            endPos = InStr(pos, archive, ")")
            If endPos > 0 Then
                pos = endPos
                Dim strKVPKey As String
                Dim strKVPValue As String
                Dim wss As String = Mid(archive, startPos, endPos - startPos)
                Dim strElemId As String
                Dim nElemId As Integer
                Dim nRobotId As Integer
                startPos = 1
                Dim Cont As Boolean = False
                dict.Clear()
                If Len(wss) > 0 Then
                    Do Until Cont
                        endPos = InStr(startPos, wss, ",")
                        If endPos <= 0 Then
                            Exit Function
                        End If
                        strKVPKey = Mid(wss, startPos, endPos - startPos)
                        startPos = endPos + 1
                        endPos = InStr(startPos, wss, " ")
                        If endPos <= 0 Then
                            ' The last pair has no trailing space, so the end of the text closes
                            ' it and ends the loop.
                            endPos = Len(wss) + 1
                            Cont = True
                        End If
                        strKVPValue = Mid(wss, startPos, endPos - startPos)
                        nElemId = Val(strKVPKey)
                        nRobotId = Val(strKVPValue)
                        If nElemId = 0 Or nRobotId = 0 Then
                            Exit Function
                        End If
                        dict.Add(nElemId, nRobotId)
                        startPos = endPos + 1
                    Loop 'Until Cont 
                End If 'Len(wss) > 0 
                pos = pos + 1 ' to set at the line after ")"
                Success = True
            End If
        End If 'endPos = pos
        Return Success
    End Function
    ''' <summary>
    ''' Tolerance stays at its default of 0, and both maps start empty.
    ''' </summary>
    Public Sub New(ByVal HostWall As Autodesk.Revit.DB.Wall)
        RSTHostWall = HostWall
        RMMullions = New Dictionary(Of Integer, Integer)
        RMPanels = New Dictionary(Of Integer, Integer)
        GridPnts = New List(Of Autodesk.Revit.DB.XYZ)
    End Sub
End Class
