' Answers which features the connected Robot COM interface supports by parsing the version string
' from Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion. Most checks keep their answer in a
' module-level tri-state integer: -1 means not yet evaluated, 0 means false and 1 means true. The
' first call reads and parses the version, and later calls return the stored value. RM_COMInit
' puts every cache back to -1 so the next query reads the version again. Two checks,
' RM_IsCOMWithProjectOnCloseEvent and RM_IsCOMWithStoreys, store nothing and read the version on
' every call.
Imports RobotOM
Module RobotCOMVersion
    ''' <summary>
    ''' Tri-state cache fields: -1 means unknown, 0 means false and 1 means true. Every cached check
    ''' first tests &gt;= 0 and then &gt; 0.
    ''' </summary>
    Dim m_IsCOMWithSectionAlias As Integer = -1
    Dim m_IsCOMWithMultipleSectionAlias As Integer = -1
    Dim m_IsCOMWithCorrectRUIDs As Integer = -1
    Dim m_IsCOMWithDatabaseDescription As Integer = -1
    Dim m_IsCOMWithBS59 As Integer = -1
    Dim m_IsCOMV20 As Integer = -1
    ''' <summary>
    ''' Stores the parsed numeric version. -1 means not yet read, so a parsed result of 0 is also
    ''' kept.
    ''' </summary>
    Dim m_COMVersion As Double = -1

    ''' <summary>
    ''' Resets every cache so that the next query reads ProgramVersion again.
    ''' </summary>
    Public Sub RM_COMInit()
        m_IsCOMWithSectionAlias = -1
        m_IsCOMWithMultipleSectionAlias = -1
        m_IsCOMWithCorrectRUIDs = -1
        m_IsCOMWithDatabaseDescription = -1
        m_IsCOMWithBS59 = -1
        m_IsCOMV20 = -1
        m_COMVersion = -1
    End Sub

    Public Function RM_IsCOMWithSectionAlias() As Boolean
        RM_IsCOMWithSectionAlias = False
        If m_IsCOMWithSectionAlias >= 0 Then
            If m_IsCOMWithSectionAlias > 0 Then
                RM_IsCOMWithSectionAlias = True
            End If
        Else
            Dim SCad As String = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion
            If Val(SCad) > 18 Then
                RM_IsCOMWithSectionAlias = True
            ElseIf Val(SCad) = 18 Then
                Dim IDot As Integer
                IDot = 1
                IDot = InStr(IDot, SCad, ".", vbTextCompare)
                If IDot > 0 Then
                    IDot = InStr(IDot + 1, SCad, ".", vbTextCompare)
                End If
                If IDot > 0 Then
                    Dim SCadVer As String
                    ' Takes everything after the second dot, which is "1.5" in the example. Val
                    ' then gives 1.5, and since that is at least 1 the result is True.
                    SCadVer = Right(SCad, Len(SCad) - IDot)
                    If Len(SCadVer) > 0 Then
                        If Val(SCadVer) >= 1 Then
                            RM_IsCOMWithSectionAlias = True
                        End If
                    End If
                End If
            End If
            ' Stores the answer so that later calls skip the parsing.
            If (RM_IsCOMWithSectionAlias = True) Then
                m_IsCOMWithSectionAlias = 1
            Else
                m_IsCOMWithSectionAlias = 0
            End If
        End If
    End Function

    Public Function RM_IsCOMWithMultipleSectionAlias() As Boolean
        RM_IsCOMWithMultipleSectionAlias = False
        If m_IsCOMWithMultipleSectionAlias >= 0 Then
            If m_IsCOMWithMultipleSectionAlias > 0 Then
                RM_IsCOMWithMultipleSectionAlias = True
            End If
        Else
            ' Only a version above 19 qualifies, so 19.5 counts but exactly 19 does not.
            If Val(Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion) > 19 Then
                RM_IsCOMWithMultipleSectionAlias = True
            End If
            If RM_IsCOMWithMultipleSectionAlias = True Then
                m_IsCOMWithMultipleSectionAlias = 1
            Else
                m_IsCOMWithMultipleSectionAlias = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the version on every call and caches nothing, unlike the flagged checks.
    ''' </summary>
    Public Function RM_IsCOMWithProjectOnCloseEvent() As Boolean
        Dim SCad As String

        SCad = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion
        RM_IsCOMWithProjectOnCloseEvent = False
        ' Compares as a Double, so "19.3.x" gives 19.3, which passes, and "19.2.x" fails.
        If (Val(SCad) >= 19.3) Then
            RM_IsCOMWithProjectOnCloseEvent = True
        End If

    End Function

    Public Function RM_IsCOMWithDatabaseDescription() As Boolean
        RM_IsCOMWithDatabaseDescription = False
        If m_IsCOMWithDatabaseDescription >= 0 Then
            If m_IsCOMWithDatabaseDescription > 0 Then
                RM_IsCOMWithDatabaseDescription = True
            End If
        Else
            If Val(Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion) >= 19.3 Then
                RM_IsCOMWithDatabaseDescription = True
            End If
            If RM_IsCOMWithDatabaseDescription = True Then
                m_IsCOMWithDatabaseDescription = 1
            Else
                m_IsCOMWithDatabaseDescription = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores nothing, so each call reads ProgramVersion again. The threshold is the same as the
    ''' first test in RM_IsCOMWithSectionAlias.
    ''' </summary>
    Public Function RM_IsCOMWithStoreys() As Boolean

        Dim SCad As String

        SCad = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion
        RM_IsCOMWithStoreys = False
        If (Val(SCad) > 18) Then
            RM_IsCOMWithStoreys = True
        End If

    End Function

    Public Function RM_IsCOMWithCorrectRUIDs() As Boolean
        RM_IsCOMWithCorrectRUIDs = False
        If m_IsCOMWithCorrectRUIDs >= 0 Then
            If m_IsCOMWithCorrectRUIDs > 0 Then
                RM_IsCOMWithCorrectRUIDs = True
            End If
        Else
            Dim SCad As String = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion
            If Val(SCad) > 19 Then
                RM_IsCOMWithCorrectRUIDs = True
            ElseIf Val(SCad) = 19 Then
                Dim IDot As Integer
                IDot = 1
                IDot = InStr(IDot, SCad, ".", vbTextCompare)
                If IDot > 0 Then
                    IDot = InStr(IDot + 1, SCad, ".", vbTextCompare)
                End If
                If IDot > 0 Then
                    Dim SCadVer As String
                    Dim IdotTris As Integer
                    ' Looks for a third dot so that only the component between the second and
                    ' third dots is used. Without this, Val would read the whole tail.
                    IdotTris = InStr(IDot + 1, SCad, ".", vbTextCompare)
                    If IdotTris > 0 Then
                        ' For "19.0.5.1234" the dots are at 3, 5 and 7, so Mid(SCad, 6, 1) gives
                        ' "5". That is at least 5, so the result is True.
                        SCadVer = Mid(SCad, IDot + 1, IdotTris - IDot - 1)
                    Else
                        ' With no third dot, everything after the second dot is used. For "19.0.4"
                        ' this gives "4", which is below 5, so the result is False.
                        SCadVer = Right(SCad, Len(SCad) - IDot)
                    End If
                    If Len(SCadVer) > 0 Then
                        If Val(SCadVer) >= 5 Then
                            RM_IsCOMWithCorrectRUIDs = True
                        End If
                    End If
                End If
            End If
            If (RM_IsCOMWithCorrectRUIDs = True) Then
                m_IsCOMWithCorrectRUIDs = 1
            Else
                m_IsCOMWithCorrectRUIDs = 0
            End If
        End If

    End Function

    Public Function RM_IsCOMWithBS59() As Boolean
        RM_IsCOMWithBS59 = False
        If m_IsCOMWithBS59 >= 0 Then
            If m_IsCOMWithBS59 > 0 Then
                RM_IsCOMWithBS59 = True
            End If
        Else
            ' Uses the same version rule as RM_IsCOMWithCorrectRUIDs: above 19, or exactly 19 with
            ' a third component of at least 5. It keeps its own cache.
            Dim SCad As String = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion

            If Val(SCad) > 19 Then
                RM_IsCOMWithBS59 = True
            ElseIf Val(SCad) = 19 Then
                Dim IDot As Integer
                IDot = 1
                IDot = InStr(IDot, SCad, ".", vbTextCompare)
                If IDot > 0 Then
                    IDot = InStr(IDot + 1, SCad, ".", vbTextCompare)
                End If
                If IDot > 0 Then
                    Dim SCadVer As String
                    Dim IdotTris As Integer
                    IdotTris = InStr(IDot + 1, SCad, ".", vbTextCompare)
                    If IdotTris > 0 Then
                        SCadVer = Mid(SCad, IDot + 1, IdotTris - IDot - 1)
                    Else
                        SCadVer = Right(SCad, Len(SCad) - IDot)
                    End If
                    If Len(SCadVer) > 0 Then
                        If Val(SCadVer) >= 5 Then
                            RM_IsCOMWithBS59 = True
                        End If
                    End If
                End If
            End If
            If (RM_IsCOMWithBS59 = True) Then
                m_IsCOMWithBS59 = 1
            Else
                m_IsCOMWithBS59 = 0
            End If
        End If
    End Function

    Public Function RM_IsCOMV20() As Boolean
        RM_IsCOMV20 = False
        If m_IsCOMV20 >= 0 Then
            If m_IsCOMV20 > 0 Then
                RM_IsCOMV20 = True
            End If
        Else
            ' Unlike the multiple-alias check, an exact 20 qualifies here because the test is >=
            ' 20.
            If Val(Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion) >= 20 Then
                RM_IsCOMV20 = True
            End If
            If RM_IsCOMV20 = True Then
                m_IsCOMV20 = 1
            Else
                m_IsCOMV20 = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Relies on the cached RM_COMVersion rather than reading ProgramVersion directly, so it also
    ''' resets through RM_COMInit.
    ''' </summary>
    Public Function RM_IsCOMWithAttributes() As Boolean
        RM_IsCOMWithAttributes = False
        ' Given "20.6.x", Val yields 20.6 and the result is True, while "20.5.x" gives False.
        If RM_COMVersion() >= 20.6 Then
            RM_IsCOMWithAttributes = True
        End If
    End Function

    ''' <summary>
    ''' Returns the leading numeric part of the version as parsed by Val. A version string that does
    ''' not start with digits yields 0. That 0 is still cached because only -1 counts as unread.
    ''' </summary>
    Public Function RM_COMVersion() As Double
        RM_COMVersion = 0
        If m_COMVersion >= 0 Then
            RM_COMVersion = m_COMVersion
        Else
            RM_COMVersion = Val(Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion)
            m_COMVersion = RM_COMVersion
        End If
    End Function


End Module
