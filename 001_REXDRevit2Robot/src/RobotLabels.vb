' Converts between Robot labels on objects, bars and nodes and a flat text form such as
' "CABLE=C1;RELEASE=R2". RobotLabels_Eat splits off one TYPE=NAME pair at a time. The Set routines
' loop over it and pass each pair to SetObjectLabel, SetBarLabel or SetNodeLabel, which map the
' type word to a Robot label type or bar flag. The Get routines clear the string, then
' GetObjectLabels, GetBarLabels or GetNodeLabels append each present label through
' RobotLabels_Vomit. Option Compare Text makes the string comparisons here ignore case, and some
' labels go to accumulators instead of being set at once.
Option Compare Text

Friend Module RobotLabels

    ''' <summary>
    ''' Returns the name of the first pair whose type matches sLabelType2Find, or "" when none does;
    ''' sLabels is ByVal, so the caller's string is untouched. Example: "CABLE=C1;OFFSET=O2"
    ''' searched for "offset" first eats CABLE, which fails to match, then OFFSET, giving "O2".
    ''' </summary>
    Public Function RobotLabels_GetLabelName(ByVal sLabels As String, ByVal sLabelType2Find As String) As String


        Dim sLabelType As String, sLabelName As String
        RobotLabels_GetLabelName = ""
        Do
            Call RobotLabels_Eat(sLabels, sLabelType, sLabelName)
            If Trim(UCase(sLabelType)) = UCase(sLabelType2Find) Then
                RobotLabels_GetLabelName = sLabelName
                Exit Do
            End If
        Loop While sLabels <> ""

    End Function
    Public Sub RobotLabels_ObjSet(ByVal RobotObj As RobotOM.RobotObjObject,
                                  ByVal Labels As String)

        Dim sLabels As String = Labels
        Dim sLabelType As String, sLabelName As String
        Dim bRobotWasUpdated As Boolean = False

        Do
            Call RobotLabels_Eat(sLabels, sLabelType, sLabelName)
            ' Pairs with an empty type or name are skipped. Update is called once after the loop,
            ' and only if at least one pair was passed on.
            If sLabelName <> "" And sLabelType <> "" Then SetObjectLabel(sLabelType, sLabelName, RobotObj) : bRobotWasUpdated = True
        Loop While sLabels <> ""
        If bRobotWasUpdated Then RobotObj.Update()
    End Sub

    Public Sub RobotLabels_ObjGet(ByVal RobotObj As RobotOM.RobotObjObject,
                                       ByRef Labels As String)

        Labels = ""
        GetObjectLabels(Labels, RobotObj)
    End Sub

    ''' <summary>
    ''' Parses the same way as RobotLabels_ObjSet but calls no Update afterwards; the optional
    ''' accumulators are handed on for MEMBER_TYPE pairs.
    ''' </summary>
    Public Sub RobotLabels_BarSet(ByVal RobotObj As RobotOM.RobotBar,
                                  ByVal Labels As String,
                        Optional ByVal RMSetTypeLabelAcc As clRMSetLabelAcc = Nothing,
                        Optional ByVal RMSetBestLabelAcc As clRMSetLabelAcc = Nothing)

        Dim sLabels As String = Labels
        Dim sLabelType As String, sLabelName As String

        Do
            Call RobotLabels_Eat(sLabels, sLabelType, sLabelName)
            If sLabelName <> "" And sLabelType <> "" Then SetBarLabel(sLabelType, sLabelName,
                                                                      RobotObj, RMSetTypeLabelAcc,
                                                                      RMSetBestLabelAcc)
        Loop While sLabels <> ""
    End Sub

    Public Sub RobotLabels_BarGet(ByVal RobotObj As RobotOM.RobotBar,
                                       ByRef Labels As String)

        Labels = ""
        GetBarLabels(Labels, RobotObj)
    End Sub
    ''' <summary>
    ''' Parses like the other Set routines; only SUPPORT pairs have an effect, through SetNodeLabel.
    ''' </summary>
    Public Sub RobotLabels_NodeSet(ByVal RobotObj As RobotOM.RobotNode,
                                  ByVal Labels As String)

        Dim sLabels As String = Labels
        Dim sLabelType As String, sLabelName As String
        Do
            Call RobotLabels_Eat(sLabels, sLabelType, sLabelName)
            If sLabelName <> "" And sLabelType <> "" Then SetNodeLabel(sLabelType, sLabelName, RobotObj)
        Loop While sLabels <> ""
    End Sub

    Public Sub RobotLabels_NodeGet(ByVal RobotObj As RobotOM.RobotNode,
                                       ByRef Labels As String)

        Labels = ""
        GetNodeLabels(Labels, RobotObj)
    End Sub
    ''' <summary>
    ''' Handles only CLADDING, REINFORCEMENT and CALC_MODEL, and ignores any other type. Labels go
    ''' on part 1 of the object. Reinforcement and calculation-model labels are instead collected in
    ''' the global accumulators, keyed by object number, whenever those accumulators exist.
    ''' </summary>
    Public Sub SetObjectLabel(ByVal sLabelType As String, ByVal sLabelName As String, ByVal RobotObj As RobotOM.RobotObjObject)

        Select Case UCase(sLabelType)
            Case "CLADDING"
                RobotObj.GetPart(1).Attribs.SetLabel(RobotOM.IRobotLabelType.I_LT_CLADDING, sLabelName)
            Case "REINFORCEMENT"
                If GlobalRMSetPanelReinfLabelAcc Is Nothing Then
                    RobotObj.GetPart(1).Attribs.SetLabel(RobotOM.IRobotLabelType.I_LT_PANEL_REINFORCEMENT, sLabelName)
                Else
                    GlobalRMSetPanelReinfLabelAcc.AddObj(RobotObj.Number, sLabelName)
                End If

            Case "CALC_MODEL"
                If GlobalRMSetPanelCalcLabelAcc Is Nothing Then
                    RobotObj.GetPart(1).Attribs.SetLabel(RobotOM.IRobotLabelType.I_LT_PANEL_CALC_MODEL, sLabelName)
                Else
                    GlobalRMSetPanelCalcLabelAcc.AddObj(RobotObj.Number, sLabelName)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends the labels present on part 1 in the order cladding, reinforcement, calculation
    ''' model. It adds to sLabels rather than clearing it, so RobotLabels_ObjGet empties the string
    ''' first.
    ''' </summary>
    Public Sub GetObjectLabels(ByRef sLabels As String, ByVal RobotObj As RobotOM.RobotObjObject)

        Dim sLabelName As String
        If RobotObj.GetPart(1).Attribs.HasLabel(RobotOM.IRobotLabelType.I_LT_CLADDING) Then
            sLabelName = RobotObj.GetPart(1).Attribs.GetLabelName(RobotOM.IRobotLabelType.I_LT_CLADDING)
            Call RobotLabels_Vomit(sLabels, "CLADDING", sLabelName)
        End If
        If RobotObj.GetPart(1).Attribs.HasLabel(RobotOM.IRobotLabelType.I_LT_PANEL_REINFORCEMENT) Then
            sLabelName = RobotObj.GetPart(1).Attribs.GetLabelName(RobotOM.IRobotLabelType.I_LT_PANEL_REINFORCEMENT)
            Call RobotLabels_Vomit(sLabels, "REINFORCEMENT", sLabelName)
        End If

        If RobotObj.GetPart(1).Attribs.HasLabel(RobotOM.IRobotLabelType.I_LT_PANEL_CALC_MODEL) Then
            sLabelName = RobotObj.GetPart(1).Attribs.GetLabelName(RobotOM.IRobotLabelType.I_LT_PANEL_CALC_MODEL)
            Call RobotLabels_Vomit(sLabels, "CALC_MODEL", sLabelName)
        End If

    End Sub

    Public Sub SetBarLabel(ByVal sLabelType As String,
                           ByVal sLabelName As String,
                           ByVal RobotObj As RobotOM.RobotBar,
                  Optional ByVal RMSetTypeLabelAcc As clRMSetLabelAcc = Nothing,
                  Optional ByVal RMSetBestLabelAcc As clRMSetLabelAcc = Nothing)

        Dim TypeLabel As RobotOM.IRobotLabel = Nothing, TheLabel As RobotOM.IRobotLabel = Nothing
        ' Type words are compared in upper case; an unknown type is ignored.
        Select Case UCase(sLabelType)
            Case "CABLE" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_CABLE, sLabelName)
            Case "ELASTIC_GROUND" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_ELASTIC_GROUND, sLabelName)
            Case "GEO_IMPERFECTIONS" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_GEO_IMPERFECTIONS, sLabelName)
            Case "NONLINEAR_HINGE" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_NONLINEAR_HINGE, sLabelName)
            Case "OFFSET" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET, sLabelName)
            Case "RELEASE"
                RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE, sLabelName)

            Case "MEMBER_TYPE"

                ' Errors in the rest of this sub are skipped. With an accumulator, the pair is
                ' recorded only if the label service reports the name as available. Without one,
                ' the current label is read first, so that if setting the new name leaves no
                ' member-type label, the old non-empty name is put back.
                On Error Resume Next
                If Not RMSetTypeLabelAcc Is Nothing Then
                    If m_LabServ.IsAvailable(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE, sLabelName) Then RMSetTypeLabelAcc.Add(RobotObj.Number, sLabelName)
                Else
                    TypeLabel = RobotObj.GetLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE)
                    RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE, sLabelName)
                    TheLabel = RobotObj.GetLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE)
                    If TheLabel Is Nothing Then

                        If Not TypeLabel Is Nothing Then
                            If TypeLabel.Name <> "" Then
                                RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE, TypeLabel.Name)
                            End If
                        End If
                    End If
                End If

            ' BRACKET1 labels the bar's start and BRACKET2 its end.
            Case "BRACKET1" : RobotObj.Start.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET, sLabelName)
            Case "BRACKET2" : RobotObj.End.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET, sLabelName)
            ' INACTIVE, SHEAR and TRUSS only switch their flag on, whatever the name. TENCOM reads
            ' the name: COMPRESSION or TENSION picks that mode, and any other name leaves the mode
            ' unchanged.
            Case "INACTIVE" : RobotObj.InactiveBar = True
            Case "SHEAR" : RobotObj.ShearForces = True
            Case "TENCOM"

                If sLabelName = "COMPRESSION" Then RobotObj.TensionCompression = RobotOM.IRobotBarTensionCompression.I_BTC_COMPRESSION_ONLY
                If sLabelName = "TENSION" Then RobotObj.TensionCompression = RobotOM.IRobotBarTensionCompression.I_BTC_TENSION_ONLY

            Case "TRUSS" : RobotObj.TrussBar = True

        End Select
    End Sub

    ''' <summary>
    ''' Appends present labels and set flags in a fixed order. Flags are written with the name
    ''' ".T.", which SetBarLabel accepts because it ignores the name for those types.
    ''' </summary>
    Public Sub GetBarLabels(ByRef sLabels As String, ByVal RobotObj As RobotOM.RobotBar)

        Dim sLabelName As String
        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_CABLE) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_CABLE)
            Call RobotLabels_Vomit(sLabels, "CABLE", sLabelName)
        End If

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_ELASTIC_GROUND) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_ELASTIC_GROUND)
            Call RobotLabels_Vomit(sLabels, "ELASTIC_GROUND", sLabelName)
        End If


        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_ELASTIC_GROUND) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_ELASTIC_GROUND)
            Call RobotLabels_Vomit(sLabels, "ELASTIC_GROUND", sLabelName)
        End If

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_GEO_IMPERFECTIONS) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_GEO_IMPERFECTIONS)
            Call RobotLabels_Vomit(sLabels, "GEO_IMPERFECTIONS", sLabelName)
        End If

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_NONLINEAR_HINGE) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_NONLINEAR_HINGE)
            Call RobotLabels_Vomit(sLabels, "NONLINEAR_HINGE", sLabelName)
        End If


        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_OFFSET)
            Call RobotLabels_Vomit(sLabels, "OFFSET", sLabelName)
        End If

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE)
            Call RobotLabels_Vomit(sLabels, "RELEASE", sLabelName)
        End If

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE) Then
            sLabelName = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE)
            Call RobotLabels_Vomit(sLabels, "MEMBER_TYPE", sLabelName)
        End If

        If RobotObj.Start.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET) Then
            sLabelName = RobotObj.Start.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET)
            Call RobotLabels_Vomit(sLabels, "BRACKET1", sLabelName)
        End If

        If RobotObj.End.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET) Then
            sLabelName = RobotObj.End.GetLabelName(RobotOM.IRobotLabelType.I_LT_BAR_BRACKET)
            Call RobotLabels_Vomit(sLabels, "BRACKET2", sLabelName)
        End If

        If RobotObj.InactiveBar Then
            sLabelName = ".T."
            Call RobotLabels_Vomit(sLabels, "INACTIVE", sLabelName)
        End If

        If RobotObj.ShearForces Then
            sLabelName = ".T."
            Call RobotLabels_Vomit(sLabels, "SHEAR", sLabelName)
        End If

        ' Written whenever the mode is non-zero. The name stays STANDARD unless the mode is
        ' compression-only or tension-only; SetBarLabel leaves the mode alone when it reads
        ' STANDARD.
        If RobotObj.TensionCompression Then
            sLabelName = "STANDARD"
            If RobotObj.TensionCompression = RobotOM.IRobotBarTensionCompression.I_BTC_COMPRESSION_ONLY Then sLabelName = "COMPRESSION"
            If RobotObj.TensionCompression = RobotOM.IRobotBarTensionCompression.I_BTC_TENSION_ONLY Then sLabelName = "TENSION"
            Call RobotLabels_Vomit(sLabels, "TENCOM", sLabelName)
        End If

        If RobotObj.TrussBar Then
            sLabelName = ".T."
            Call RobotLabels_Vomit(sLabels, "TRUSS", sLabelName)
        End If

    End Sub
    ''' <summary>
    ''' SUPPORT is the only node label type handled; other types are ignored.
    ''' </summary>
    Public Sub SetNodeLabel(ByVal sLabelType As String, ByVal sLabelName As String, ByVal RobotObj As RobotOM.RobotNode)

        Select Case UCase(sLabelType)
            Case "SUPPORT" : RobotObj.SetLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT, sLabelName)
        End Select
    End Sub

    Public Sub GetNodeLabels(ByRef sLabels As String, ByVal RobotObj As RobotOM.RobotNode)

        If RobotObj.HasLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT) Then
            Dim sLabelName As String = RobotObj.GetLabelName(RobotOM.IRobotLabelType.I_LT_SUPPORT)
            Call RobotLabels_Vomit(sLabels, "SUPPORT", sLabelName)
        End If

    End Sub
    ''' <summary>
    ''' Removes the first TYPE=NAME pair from sLabels and returns its trimmed parts. Example: " A =
    ''' x ; B=y" trims to "A = x ; B=y", where "=" is at 3 and ";" at 7. That gives type "A" and
    ''' name "x", and leaves " B=y".
    ''' </summary>
    Public Sub RobotLabels_Eat(ByRef sLabels As String, ByRef sLabelType As String, ByRef sLabelName As String)

        sLabels = Trim(sLabels)
        Dim nEq As Integer = InStr(sLabels, "=")
        sLabelType = "" : sLabelName = ""
        ' If "=" is missing or comes first, type and name stay empty and sLabels is emptied, which
        ' ends the callers' loops.
        If nEq > 1 Then
            sLabelType = Trim(Left(sLabels, nEq - 1))
            Dim nSemicolon As Integer = InStr(nEq + 1, sLabels, ";")
            ' A comma ends the name only when no semicolon follows "=". For example, "A=x,y;B=z"
            ' gives the name "x,y", while "A=x,B=z" gives "x".
            If nSemicolon = 0 Then nSemicolon = InStr(nEq + 1, sLabels, ",")
            ' A separator right after "=" gives an empty name. For example, "A=;B=y" yields
            ' name "" and leaves "B=y".
            If nSemicolon > nEq Then
                sLabelName = Trim(Mid(sLabels, nEq + 1, nSemicolon - nEq - 1))
                sLabels = Mid(sLabels, nSemicolon + 1)
            Else
                ' With no separator, the rest of the string is the name and this is the last pair.
                sLabelName = Trim(Mid(sLabels, nEq + 1))
                sLabels = ""
            End If
        Else
            sLabels = ""
        End If
    End Sub

    ' adds labeled (LabelType = LabelName) item at the end of
    ' labels string (Labels). Labels items are separated by semicolon (;) character.
    ' Both items are added only if LabelName is not an empty string ("").
    Public Sub RobotLabels_Vomit(ByRef sLabels As String, ByVal sLabelType As String, ByVal sLabelName As String)
        ' A name of only spaces counts as empty, so nothing is appended for it.
        If Trim(sLabelName) <> "" Then
            If sLabels <> "" Then sLabels = sLabels & ";"
            sLabels = sLabels & sLabelType & "=" & sLabelName
        End If
    End Sub

End Module
