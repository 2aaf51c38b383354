''' <summary>
''' Turns a key number and a text into a numeric string. Each decimal digit of the key picks a
''' four-digit entry from a fixed table, the digits of those entries steer a walk that picks
''' characters of the text, and the picked characters are summed as cubic terms against the text's
''' first character.
''' </summary>
Public Class clsRKernelHash

    Private nums(10) As Long

    Private Sub Initialize()
        nums(0) = CLng(1243)
        nums(1) = CLng(3417)
        nums(2) = CLng(5661)
        nums(3) = CLng(7839)
        nums(4) = CLng(9952)
        nums(5) = CLng(9825)
        nums(6) = CLng(7681)
        nums(7) = CLng(5434)
        nums(8) = CLng(3272)
        nums(9) = CLng(1168)
    End Sub

    Function Hash(ByVal key_idx As Long, ByVal txt As String) As String
        Initialize()
        Dim key_txt As String, strHash As String, strTemp As String
        Dim arr_key() As Long
        Dim spc1 As Long, spc2 As Long, sp_hash As Long, hash_val As Long
        Dim i As Integer, j As Integer
        Dim key_str As String

        key_txt = Format(key_idx, "")
        strTemp = ""

        For i = 1 To Len(key_txt)
            sp_hash = CLng(Val(Mid(key_txt, i, 1)))
            ' For key_idx 7 this gives strTemp "5434", so arr_key holds 5,4,3,4 and four
            ' characters are picked.
            strTemp = strTemp & Format(nums(CInt(sp_hash)), "")
        Next i

        ReDim arr_key(Len(strTemp))

        For i = 1 To Len(strTemp)
            arr_key(i - 1) = CLng(Val(Mid(strTemp, i, 1)))
        Next i
        strHash = ""
        sp_hash = 0

        For i = 0 To Len(strTemp) - 1
            spc1 = 1
            For j = 0 To i
                ' An empty txt makes Len(txt) zero, and this Long Mod throws
                ' DivideByZeroException.
                spc1 = spc1 + ((spc1 * arr_key(j)) Mod Len(txt))
            Next j
            spc1 = spc1 + sp_hash
            ' Keeps sp_hash within 0 to Len(txt)-1, so the 1-based Mid below stays in range; the
            ' value also carries into the next round.
            sp_hash = Math.Abs(spc1) Mod Len(txt)
            strHash = strHash & Mid(txt, CInt(sp_hash + 1), 1)
        Next i

        key_str = Mid(txt, 1, 1)
        hash_val = 11
        Dim str_len As Integer = Len(strHash)

        For i = 1 To str_len
            spc2 = Math.Abs(Asc(Mid(strHash, i, 1)) - Asc(key_str))
            hash_val = hash_val + (spc2 * spc2 * spc2) + (Len(txt) * (spc2 * spc2)) + (Len(strHash) * spc2)
        Next i
        Return Format(hash_val, "")

    End Function

End Class
