' Small string helpers, run under text comparison: removing every space, collapsing runs of spaces
' to one, and left-padding an integer with zeros to a minimum width.
Option Compare Text

Imports System.Runtime.InteropServices


<ProgId("clStringUtl_NET.clStringUtl")> Public Class clStringUtl

    Public Function NoSpaces(ByVal s As String) As String
        Dim i As Integer
        Dim c As String
        NoSpaces = ""
        For i = 1 To Len(s)
            c = Mid(s, i, 1)
            If c <> " " Then
                NoSpaces = NoSpaces & c
            End If
        Next i
    End Function

    Public Function NoDoubleSpaces(ByVal s As String) As String
        Dim i As Integer

        NoDoubleSpaces = s
        Do
            i = InStr(1, NoDoubleSpaces, "  ", vbTextCompare)
            If i >= 1 Then
                ' Keeps the text up to and including the first space of the pair and drops the
                ' second, so "a   b" becomes "a  b" and then "a b" on the next pass.
                NoDoubleSpaces = Left(NoDoubleSpaces, i) & Right(NoDoubleSpaces, Len(NoDoubleSpaces) - i - 1)
            End If
        Loop While i >= 1
    End Function

    Public Function FormatIndex(ByVal index As Integer, ByVal MinDecimalPositions As Integer) As String
        ' Trim removes the leading space Str gives non-negative numbers, and the loop then pads,
        ' so FormatIndex(7,3) gives "007".
        FormatIndex = Trim(Str(index))
        Do While Len(FormatIndex) < MinDecimalPositions
            FormatIndex = "0" & FormatIndex
        Loop
    End Function

End Class
