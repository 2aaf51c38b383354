''' <summary>
''' Writes one superbar record into a text archive and reads it back. Store appends Number, a space,
''' UniqueId, then "&gt;", Labels, "&lt;", the comma-separated ids and "|". Retrieve parses one such
''' record starting at pos and moves pos past the closing "|" only on success, so repeated calls
''' walk through consecutive records in the archive.
''' </summary>
Public Class clSuperBarItem

'one instance contains one superbar of one bar element family (BEF)
'Number is the same than a BEF Number.
'Labels are the labels of the BEF.
'ElementIds are ElementIds of Robot components defining this superbar.

    Public Number As Integer
    Public UniqueId As Integer        'unique Id ("Tag") of superbar in RSA script
    Public Labels As String
    ''' <summary>
    ''' Collection is 1-based, which the Store loop relies on.
    ''' </summary>
    Public ElementIds As New Collection

	Public Sub Store(ByRef archive As String)
		Dim i As Integer
		archive = archive & Trim(Str(Number))
		archive = archive & " "
		archive = archive & Trim(Str(UniqueId))
		archive = archive & ">"
		archive=archive & Labels
		archive = archive & "<"
		For i = 1 To ElementIds.Count
			archive=archive & Trim(Str(ElementIds.Item(i)))
			' A comma goes only between ids, so ids 5 and 8 give "5,8", and an empty collection
			' leaves nothing between "<" and "|".
			If i < ElementIds.Count Then archive=archive  & ","
		Next i
		archive = archive & "|"
	End Sub

	Public Function Retrieve(ByRef archive As String, ByRef pos As Integer, ByVal version As Integer) As Boolean
		Dim nexti, ni As Integer
		Dim NumberStr As String
		Dim UniqueIdStr As String
		Dim LabelsStr As String
		ni = pos
		Retrieve = False
        nexti = pos
		' Each delimiter is searched from the end of the previous field. If any is missing, False
		' is returned with pos and all fields unchanged.
		nexti = InStr(ni, archive, " ", vbTextCompare)
		If nexti > 0 Then
			NumberStr = Mid(archive,ni,nexti-ni)
			ni = nexti+1
			nexti = InStr(ni, archive, ">", vbTextCompare)
			If nexti > 0 Then
				UniqueIdStr = Mid(archive, ni, nexti-ni)
				ni = nexti + 1
				nexti = InStr(ni, archive, "<", vbTextCompare)
				If nexti >0 Then
					LabelsStr = Mid(archive, ni, nexti - ni)
					ni = nexti + 1
                    nexti = InStr(ni, archive, "|", vbTextCompare)
                    If nexti > 0 Then
                        Dim ElementIdsStr As String = Mid(archive, ni, nexti - ni)
                        Dim ni0 As Integer = nexti + 1
                        Number = CInt(Val(NumberStr))
                        ' A zero or non-numeric number rejects the record: Number has already been
                        ' overwritten, but the other fields and pos stay unchanged, and False is
                        ' returned.
                        If Number > 0 Then
                            UniqueId = CInt(Val(UniqueIdStr))
                            Labels = LabelsStr
                            ni = 1
                            ' An empty id field gives an empty collection, not a single 0.
                            Dim fin As Boolean = (Len(ElementIdsStr) = 0)
                            ElementIds.Clear()
                            Do While Not fin
                                nexti = InStr(ni, ElementIdsStr, ",", vbTextCompare)
                                If nexti <= 0 Then
                                    ' The last id has no trailing comma, so the end of the string
                                    ' acts as its delimiter; "12,30" adds 12 and then 30.
                                    nexti = Len(ElementIdsStr) + 1
                                    fin = True
                                End If
                                Dim ElementId As Integer = CInt(Val(Mid(ElementIdsStr, ni, nexti - ni)))
                                ElementIds.Add(ElementId)
                                ni = nexti + 1
                            Loop
                            ' Moves pos to just after "|", the start of the next record.
                            pos = ni0
                            Retrieve = True
                        End If
                    End If
                End If
            End If
        End If
	End Function


End Class
