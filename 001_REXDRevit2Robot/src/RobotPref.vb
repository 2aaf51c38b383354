' Supplies element-type names in the language set in the Robot application preferences, and
' compares two names while letting "?" match any single character. Each name function reads the
' language code through PREF_Language and picks a fixed string. It falls back to English for any
' code it does not list. Option Compare Text makes every string equality test here ignore case.
Option Compare Text

Imports Autodesk.REX.Framework.Common


Module RobotPref
    ''' <summary>
    ''' Asks the global Robot application's preferences for the current language as an integer; the
    ''' name functions call it on every use, so the value is read again each time.
    ''' </summary>
    Public Function PREF_Language() As Integer
        Return TheRobotApplication.Preferences.GetLanguage(CType(2, RobotOM.IRobotLanguage))
    End Function
    Public Function PREF_RDimColumnName() As String
        ' Any code not listed, such as 0, falls through to Case Else and gets the English name.
        Select Case PREF_Language()
            Case 33 : Return "Poteau"
            Case 39 : Return "Colonna"
            Case 48 : Return "S³up"
            Case 49 : Return "Stütze"
            Case 31 : Return "Kolom"
            Case 34 : Return "Columna"
            Case 35 : Return "Pilar"
            Case 37 : Return "Stup"
            Case 38 : Return "Steber"
            Case 40 : Return "Stâlp"
            Case 55 : Return "Pilar"
            Case 72 : Return "Post"
            Case 90 : Return "Kolon"

            Case Else : Return "Column"
        End Select
    End Function
    Public Function PREF_RDimBeamName() As String
        Select Case PREF_Language()
            Case 33 : Return "Poutre"
            Case 39 : Return "Trave"
            Case 48 : Return "Belka"
            Case 49 : Return "Balken"
            Case 31 : Return "Ligger"
            Case 34 : Return "Viga"
            Case 35 : Return "Viga"
            Case 37 : Return "Greda"
            Case 38 : Return "Nosilec"
            Case 40 : Return "Grindã"
            Case 55 : Return "Viga"
            Case 72 : Return "Tala"
            Case 90 : Return "Kiriþ"

            Case Else : Return "Beam"
        End Select
    End Function
    Public Function PREF_RDimBraceName() As String
        Dim lnguge As Integer = PREF_Language()
        Return "Brace"
    End Function
    Public Function PREF_RDimSimpleBarName() As String
        Select Case PREF_Language()
            Case 33 : Return "Barre"
            Case 39 : Return "Barra"
            Case 48 : Return "Pr?t"
            Case 49 : Return "Stab"
            Case 31 : Return "Enkele staaf"
            Case 34 : Return "Barra"
            Case 35 : Return "Barra"
            Case 37 : Return "Jednostavni štap"
            Case 38 : Return "Palica"
            Case 40 : Return "Bar? simpl?"
            Case 55 : Return "Barra"
            Case 72 : Return "Lihtne varras"
            Case 90 : Return "Basit çubuk"

            Case Else : Return "Simple Bar"
        End Select
    End Function
    Public Function PREF_RDimConcreteBeamName() As String
        ' Fewer codes are listed here than for plain beams, so a code such as 37 returns the
        ' English "RC beam" rather than a localized name.
        Select Case PREF_Language()
            Case 33 : Return "Poutre BA"
            Case 39 : Return "Trave in CA"
            Case 48 : Return "Belka ?elbetowa"
            Case 49 : Return "Stahlbetonträger"
            Case 31 : Return "Betonnen ligger"
            Case 34 : Return "Viga de hormigón armado"
            Case 35 : Return "Viga (h.arm.)"
            Case 40 : Return "Grinda BA"
            Case Else : Return "RC beam"
        End Select
    End Function
    Public Function PREF_RDimConcreteColumnName() As String
        Select Case PREF_Language()
            Case 33 : Return "Poteau BA"
            Case 39 : Return "Colonna in CA"
            Case 48 : Return "S?up ?elbetowy"
            Case 49 : Return "Stahlbetonstütze"
            Case 31 : Return "Betonnen kolom"
            Case 34 : Return "Columna de hormigón armado"
            Case 35 : Return "Columna (h.arm.)"
            Case 40 : Return "Stâlp BA"
            Case Else : Return "RC column"
        End Select
    End Function
    ''' <summary>
    ''' Returns a boxed Boolean that is True only when both strings have the same length and each
    ''' position either matches or holds "?" in either string. For example, "Beam" and "B?am" give
    ''' True, while "Beam" and "Beams" give False on length alone.
    ''' </summary>
    Public Function PREF_NameEqual(s1 As String, s2 As String) As Object
        Dim res As Object = False
        If s1.Length = s2.Length Then
            Dim ss1 As String
            Dim ss2 As String
            For i As Integer = 0 To s1.Length() - 1
                ss1 = s1.Substring(i, 1)
                ss2 = s2.Substring(i, 1)
                ' A "?" on either side skips the check for that position, so it acts as a
                ' one-character wildcard; under Option Compare Text, "beam" also equals "BEAM".
                If Not ss1 = "?" And Not ss2 = "?" Then
                    If Not ss1 = ss2 Then
                        ' Jumping past the assignment leaves res False on the first mismatch.
                        GoTo NoEq
                    End If
                End If
            Next
            ' Reached only when every position passes, so two empty strings give True because the
            ' loop never runs.
            res = True
NoEq:
        End If
        Return res
    End Function

End Module
