' Holds a set of analysis unique ids in insertion order and saves or restores it as
' comma-separated text. Each id sits in a Collection under its decimal text as key, so Add ignores
' repeats and Remove works by value. RUIDsCollection hands out the same collection, so changes
' through it affect this set.
Option Compare Text
Imports Autodesk.Revit.DB
Imports syspathsLib

Public Class clRobotRUIDs
    Private RUIDs As Collection

    '-------------------------------------------------------------------------------------------------------
    Public Sub Add(ByVal RobotUniqueId As Integer)
        ' The key is the trimmed decimal text, so 42 becomes "42", and adding 42 twice keeps one
        ' entry.
        If Not RUIDs.Contains(Trim(Str(RobotUniqueId))) Then
            RUIDs.Add(RobotUniqueId, Trim(Str(RobotUniqueId)))
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Sub Remove(ByVal RobotUniqueId As Integer)
        If RUIDs.Contains(Trim(Str(RobotUniqueId))) Then
            RUIDs.Remove(Trim(Str(RobotUniqueId)))
        End If

    End Sub

    '-------------------------------------------------------------------------------------------------------
    Public Sub Clear()
        RUIDs.Clear()
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Sub Store(ByRef archive As String)
        Dim i, n As Integer
        Dim v As Integer
        On Error Resume Next

        n = RUIDs.Count()
        For i = 1 To n
            ' Collection positions start at 1, so a comma goes before every value except the
            ' first.
            If i > 1 Then
                archive = archive & ","
            End If
            v = RUIDs.Item(i)
            archive = archive & Trim(Str(v))
        Next i

    End Sub
    '--------------------------------------------------------------------------------------------------
    Public Function Retrieve(ByRef archive As String) As Boolean
        Dim i, pos As Integer

        Dim sRUID As String
        Dim RUID As Integer
        Dim LastLabel As Boolean

        Call RUIDs.Clear()
        On Error Resume Next

        i = 1
        LastLabel = False
        If Trim(archive) <> "" Then
            While Not LastLabel
                'RUID
                pos = InStr(i, archive, ",")
                If pos <= 0 Then
                    pos = Len(archive) + 1
                    LastLabel = True
                End If

                ' Each token runs up to the next comma or the end of the text. For example,
                ' "5,7,5" adds 5 and 7, and the second 5 is a repeat that Add ignores.
                sRUID = Mid(archive, i, pos - i)
                RUID = Val(sRUID)

                'Register Label
                If RUID > 0 Then
                    ' Zero, negative and non-numeric tokens never reach this call.
                    Call Add(RUID)
                End If
                'Update indexes
                i = pos + 1
            End While
        End If
        Retrieve = True

    End Function

    '------------------------------------------------------------------------
    ReadOnly Property RUIDsCollection As Collection
        Get
            Return RUIDs
        End Get
    End Property

    '---------------------------------------
    Public Sub New()
        RUIDs = New Collection
    End Sub
End Class
