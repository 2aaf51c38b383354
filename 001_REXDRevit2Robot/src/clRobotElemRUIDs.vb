' Records, for each Revit element id, the unique id the element received in the analysis model,
' and saves or restores that table as text. Add keeps the first id given for an element, and
' GetRUID returns 0 for unknown elements. Store and Retrieve use the form "key:value,key:value".
Option Compare Text
Imports Autodesk.Revit.DB
Imports RobotOM

Public Class clRobotElemRUIDs
    Private RUIDsDict As Scripting.Dictionary '(RevitUniqueId,RobotUniqueId)

    '-------------------------------------------------------------------------------------------------------
    Public Sub Add(ByVal Elem As Element, ByVal RobotUniqueId As Integer)
        ' Later calls for the same element are ignored, so the first recorded id stays.
        If Not RUIDsDict.Exists(Elem.Id.Value) Then
            Call RUIDsDict.Add(Elem.Id.Value, RobotUniqueId)
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The unique id recorded for the element, or 0.
    ''' </summary>
    Public Function GetRUID(ByVal Elem As Element) As Integer
        If RUIDsDict.Exists(Elem.Id.Value) Then Return RUIDsDict.Item(Elem.Id.Value)
        Return 0
    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Sub Clear()
        Call RUIDsDict.RemoveAll
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Sub Store(ByRef archive As String)
        Dim i, n As Integer
        Dim v As Integer
        On Error Resume Next

        n = RUIDsDict.Count - 1
        For i = 0 To n
            If i > 0 Then
                archive = archive & ","
            End If
            ' Keys() and Items() return arrays in the same order, so the i-th key pairs with the
            ' i-th item.
            v = RUIDsDict.Keys()(i)
            archive = archive & Trim(Str(v))
            archive = archive & ":"
            v = RUIDsDict.Items()(i)
            archive = archive & Trim(Str(v))
        Next i
    End Sub
    '--------------------------------------------------------------------------------------------------
    Public Function Retrieve(ByRef archive As String) As Boolean
        Dim i, pos As Integer

        Dim sruid As String
        Dim ruid As Integer
        Dim slabel As String
        Dim dLabel As Integer
        Dim LastLabel As Boolean

        Call RUIDsDict.RemoveAll()
        On Error Resume Next

        i = 1
        LastLabel = False
        If Trim(archive) <> "" Then
            While Not LastLabel
                'Label
                pos = InStr(i, archive, ":")
                ' With no colon left, the function exits returning False and keeps the pairs read
                ' so far.
                If pos <= 0 Then Exit Function
                sruid = Mid(archive, i, pos - i)
                ruid = Val(sruid)

                'dLabel
                i = pos + 1
                pos = InStr(i, archive, ",")
                If pos <= 0 Then
                    ' No further comma means this is the last pair, and its value runs to the end
                    ' of the text.
                    pos = Len(archive) + 1
                    LastLabel = True
                End If

                slabel = Mid(archive, i, pos - i)
                dLabel = Val(slabel)

                'Register Label
                If ruid > 0 And dLabel > 0 Then
                    ' Pairs with a zero, negative or non-numeric side are skipped. A repeated key
                    ' makes Add raise, which Resume Next passes over, so the first pair wins. For
                    ' example, "12:5,14:7" yields 12→5 and 14→7.
                    Call RUIDsDict.Add(ruid, dLabel)
                End If
                'Update indexes
                i = pos + 1
            End While
        End If

        Retrieve = True
    End Function

    '---------------------------------------
    Public Sub New()
        RUIDsDict = CreateObject("Scripting.Dictionary")
    End Sub
End Class
