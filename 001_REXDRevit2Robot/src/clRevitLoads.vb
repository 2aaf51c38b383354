' Keeps a list of integer ids and converts it to and from a comma-separated string. Store appends
' to whatever the caller's string already holds. Retrieve clears the list first, then keeps only
' positive values.
Option Compare Text

Public Class clRevitLoads
	Private Loads As Collection

	Public Sub Add(ByVal RobotUniqueId As Integer)
		Loads.Add(RobotUniqueId)
	End Sub

	Public Sub Store(ByRef archive As String)
		Dim i As Integer

		On Error Resume Next

		' Each value is written without spaces, and commas are placed only between values, so the
		' ids 3 and 7 become "3,7".
		For i = 1 To Loads.Count
			If i > 1 Then archive = archive & ","
			archive = archive & Trim(Str(Loads.Item(i)))
		Next i
	End Sub

	Public Function Retrieve(ByRef archive As String) As Boolean
		Dim s As String
		Dim s1 As Integer, r As Integer, r1 As Integer, BatchEndOfReading As Boolean

		Loads.Clear()

		On Error Resume Next

		r = 1
		BatchEndOfReading = False

		If Trim(archive) = "" = False Then
			Do While BatchEndOfReading = False
				' Each comma ends one field, and the last field runs to the end of the string. For
				' "3,,abc,7", the empty field and "abc" give 0 and are dropped, leaving 3 and 7.
				r1 = InStr(r, archive, ",", vbTextCompare)
				If r1 <= 0 Then
					r1 = Len(archive) + 1
					BatchEndOfReading = True
				End If
				s = Mid(archive, r, r1 - r)
				s1 = Val(s)
				If s1 > 0 Then
					Loads.Add(s1)
				End If
				r = r1 + 1
			Loop
		End If
		' Always returns True, even when the input was empty or held nothing usable.
		Retrieve = True

	End Function

	' Конструктор
	Public Sub New()
		MyBase.New()
		Loads = New Microsoft.VisualBasic.Collection()
	End Sub
End Class
