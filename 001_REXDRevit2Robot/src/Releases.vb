' Moves bar end-release data between Revit family instances and Robot release labels. On the Revit
' side, each end condition is an integer parameter found by name. The first end uses "Bottom" or
' "Start" and the second uses "Top" or "End"; values are read through GetRelease*Cond and written
' through SetRelease*Cond. The Is*Release predicates classify either a type code (0 fixed, 1
' pinned, 2 bending moment, 3 or negative user-defined) or six per-axis condition values.
' GetReleaseLabelName builds a label name from those values and creates the Robot label through
' m_LabServ, and AddBarRelease assigns it to a bar. UpdateRevitRelease works the other way,
' writing type codes and conditions back to Revit from a bar's existing label.
Option Compare Text
Imports REX.DRevit2Robot.Revit2Robot
Imports REX.Foundation
Imports RevitPersistent = Autodesk.Revit.DB

Friend Module Releases

#Region "Get, Set releases from Revit to Robot"
    ''' <summary>
    ''' Tries the "Bottom" name before "Start"; the first parameter found wins, and Nothing comes
    ''' back when the element has neither.
    ''' </summary>
    Public Function GetRelease1Param(ByVal element As RevitPersistent.Element, ByVal sCondition As String) As RevitPersistent.Parameter
        Dim ReleaseParam As RevitPersistent.Parameter = Nothing

        If ReleaseParam Is Nothing Then ReleaseParam = TheRevitParameters.GetParameterByDefinitionName(element, "Bottom " & sCondition)
        If ReleaseParam Is Nothing Then ReleaseParam = TheRevitParameters.GetParameterByDefinitionName(element, "Start " & sCondition)

        Return ReleaseParam
    End Function

    ''' <summary>
    ''' Second-end counterpart of GetRelease1Param, trying "Top" before "End".
    ''' </summary>
    Public Function GetRelease2Param(ByVal element As RevitPersistent.Element, ByVal sCondition As String) As RevitPersistent.Parameter
        Dim ReleaseParam As RevitPersistent.Parameter = Nothing

        If ReleaseParam Is Nothing Then ReleaseParam = TheRevitParameters.GetParameterByDefinitionName(element, "Top " & sCondition)
        If ReleaseParam Is Nothing Then ReleaseParam = TheRevitParameters.GetParameterByDefinitionName(element, "End " & sCondition)

        Return ReleaseParam
    End Function

    ''' <summary>
    ''' Returns 0 when the parameter is missing, so a missing condition reads the same as a zero
    ''' condition to every caller.
    ''' </summary>
    Public Function GetRelease1Cond(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal sCondition As String) As Integer
        Dim val As Integer = 0
        Dim ReleaseParam As RevitPersistent.Parameter

        ReleaseParam = GetRelease1Param(FamilyInstance, sCondition)

        If Not ReleaseParam Is Nothing Then val = ReleaseParam.AsInteger
        Return val
    End Function

    Public Function GetRelease2Cond(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal sCondition As String) As Integer
        Dim val As Integer = 0
        Dim ReleaseParam As RevitPersistent.Parameter

        ReleaseParam = GetRelease2Param(FamilyInstance, sCondition)

        If Not ReleaseParam Is Nothing Then val = ReleaseParam.AsInteger
        Return val
    End Function

    ''' <summary>
    ''' Writes only when the value differs and the parameter is writable; a missing or read-only
    ''' parameter is skipped silently, with no error reported to the caller.
    ''' </summary>
    Public Sub SetRelease1Cond(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal sCondition As String, ByVal val As Integer)
        Dim ReleaseParam As RevitPersistent.Parameter
        Dim ReleaseCurrentValue As Integer

        ReleaseParam = GetRelease1Param(FamilyInstance, sCondition)

        If Not ReleaseParam Is Nothing Then
            ReleaseCurrentValue = ReleaseParam.AsInteger
            If val <> ReleaseCurrentValue Then
                If Not ReleaseParam.IsReadOnly Then ReleaseParam.Set(val)
            End If
        End If

    End Sub

    Public Sub SetRelease2Cond(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal sCondition As String, ByVal val As Integer)
        Dim ReleaseParam As RevitPersistent.Parameter
        Dim ReleaseCurrentValue As Integer

        ReleaseParam = GetRelease2Param(FamilyInstance, sCondition)

        If Not ReleaseParam Is Nothing Then
            ReleaseCurrentValue = ReleaseParam.AsInteger
            If val <> ReleaseCurrentValue Then
                If Not ReleaseParam.IsReadOnly Then ReleaseParam.Set(val)
            End If
        End If

    End Sub


    Public Function GetRelease1Type(ByVal FamilyInstance As RevitPersistent.FamilyInstance) As Integer
        Dim val As Integer = -1
        Dim ReleaseParam As RevitPersistent.Parameter

        If Not ReleaseParam Is Nothing Then val = ReleaseParam.AsInteger
        Return val
    End Function

    Public Function GetRelease2Type(ByVal FamilyInstance As RevitPersistent.FamilyInstance) As Integer
        Dim val As Integer = -1
        Dim ReleaseParam As RevitPersistent.Parameter

        If Not ReleaseParam Is Nothing Then val = ReleaseParam.AsInteger
        Return val
    End Function

    Public Sub SetRelease1Type(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal val As Integer)
        Dim ReleaseParam As RevitPersistent.Parameter
        Dim ReleaseCurrentValue As Integer

        If Not ReleaseParam Is Nothing Then
            ReleaseCurrentValue = ReleaseParam.AsInteger
            If val <> ReleaseCurrentValue Then
                If Not ReleaseParam.IsReadOnly Then ReleaseParam.Set(val)
            End If
        End If

    End Sub

    Public Sub SetRelease2Type(ByVal FamilyInstance As RevitPersistent.FamilyInstance, ByVal val As Integer)
        Dim ReleaseParam As RevitPersistent.Parameter
        Dim ReleaseCurrentValue As Integer

        If Not ReleaseParam Is Nothing Then
            ReleaseCurrentValue = ReleaseParam.AsInteger
            If val <> ReleaseCurrentValue Then
                If Not ReleaseParam.IsReadOnly Then ReleaseParam.Set(val)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Start-end pinned test: all three forces and Mx must be 0 while My and Mz are nonzero. For
    ''' example, (0,0,0,0,1,1) is true here, but (0,0,0,1,1,1) is false here though true for
    ''' IsPinnedRelease.
    ''' </summary>
    Public Function IsPinnedRelease1(ByVal Fx As Integer, ByVal Fy As Integer, ByVal Fz As Integer, ByVal Mx As Integer, ByVal My As Integer, ByVal Mz As Integer) As Boolean
        Dim PinnedReleaseCondition As Boolean = False

        If Fx = 0 And Fy = 0 And Fz = 0 And Mx = 0 And My <> 0 And Mz <> 0 Then
            PinnedReleaseCondition = True
        End If

        Return PinnedReleaseCondition
    End Function

    ''' <summary>
    ''' Unlike IsPinnedRelease1, the second-end test delegates to IsPinnedRelease, which also
    ''' requires Mx to be nonzero.
    ''' </summary>
    Public Function IsPinnedRelease2(ByVal Fx As Integer, ByVal Fy As Integer, ByVal Fz As Integer, ByVal Mx As Integer, ByVal My As Integer, ByVal Mz As Integer) As Boolean
        Return IsPinnedRelease(Fx, Fy, Fz, Mx, My, Mz)
    End Function

    Public Function IsPinnedRelease(ByVal Fx As Integer, ByVal Fy As Integer, ByVal Fz As Integer, ByVal Mx As Integer, ByVal My As Integer, ByVal Mz As Integer) As Boolean
        Dim PinnedReleaseCondition As Boolean = False

        If Fx = 0 And Fy = 0 And Fz = 0 And Mx <> 0 And My <> 0 And Mz <> 0 Then
            PinnedReleaseCondition = True
        End If

        Return PinnedReleaseCondition
    End Function

    Public Function IsPinnedRelease1(ByVal Type As Integer) As Boolean
        Return IsPinnedRelease(Type)
    End Function

    Public Function IsPinnedRelease2(ByVal Type As Integer) As Boolean
        Return IsPinnedRelease(Type)
    End Function

    ''' <summary>
    ''' Type code 1 means pinned; GetRelNameFromType lists the other named codes.
    ''' </summary>
    Public Function IsPinnedRelease(ByVal Type As Integer) As Boolean
        Dim PinnedReleaseCondition As Boolean = False

        If Type = 1 Then
            PinnedReleaseCondition = True
        End If

        Return PinnedReleaseCondition
    End Function

    ''' <summary>
    ''' Fixed means every one of the six conditions is 0; a single nonzero value makes it false.
    ''' </summary>
    Public Function IsFixedRelease(ByVal Fx As Integer, ByVal Fy As Integer, ByVal Fz As Integer, ByVal Mx As Integer, ByVal My As Integer, ByVal Mz As Integer) As Boolean
        Dim FixedCondition As Boolean = False

        If Fx = 0 And Fy = 0 And Fz = 0 And Mx = 0 And My = 0 And Mz = 0 Then
            FixedCondition = True
        End If

        Return FixedCondition

    End Function

    Public Function IsBendingMomentRelease(ByVal Type As Integer) As Boolean
        Dim BMCondition As Boolean = False

        If Type = 2 Then
            BMCondition = True
        End If

        Return BMCondition

    End Function

    Public Function IsBendingMomentRelease(ByVal Fx As Integer, ByVal Fy As Integer, ByVal Fz As Integer, ByVal Mx As Integer, ByVal My As Integer, ByVal Mz As Integer) As Boolean
        Dim BMCondition As Boolean = False

        If (Not Fx) And (Not Fy) And (Not Fz) And (Not Mx) And My And Mz Then
            BMCondition = True
        End If

        Return BMCondition

    End Function

    Public Function IsFixedRelease(ByVal Type As Integer) As Boolean
        Dim FixedCondition As Boolean = False

        If Type = 0 Then
            FixedCondition = True
        End If

        Return FixedCondition

    End Function

    ''' <summary>
    ''' Code 3 and any negative code count as user-defined, so the -1 the type getters return when
    ''' no parameter is found falls here.
    ''' </summary>
    Public Function IsUserDefinedRelease(ByVal Type As Integer) As Boolean
        Dim UserDefinedCondition As Boolean = False

        If Type = 3 Or Type < 0 Then UserDefinedCondition = True

        Return UserDefinedCondition

    End Function

    Public Function IsPinnedPinnedRelease(ByVal FamilyInstance As RevitPersistent.FamilyInstance) As Boolean
        Dim PinnedPinnedCondition As Boolean = False

        If IsPinnedRelease1(GetRelease1Type(FamilyInstance)) AndAlso _
           IsPinnedRelease2(GetRelease2Type(FamilyInstance)) Then
            PinnedPinnedCondition = True
        End If

        Return PinnedPinnedCondition

    End Function

    ''' <summary>
    ''' Appends "f" for a nonzero condition and "x" for zero, one letter per call, so six calls in
    ''' Fx..Mz order spell out one end.
    ''' </summary>
    Private Sub AddRelToName(ByRef LabelName As String, ByVal val As Integer)
        On Error Resume Next

        If val Then
            LabelName &= "f"
        Else
            LabelName &= "x"
        End If
    End Sub

    ''' <summary>
    ''' A nonzero Revit condition maps to the standard Robot release and zero to none. Passing a
    ''' property such as StartNode.UX ByRef makes VB copy the new value back into that property
    ''' after the call.
    ''' </summary>
    Private Sub SetRelDataCond(ByRef RobotDataCond As RobotOM.IRobotBarEndReleaseValue, ByVal val As Integer)
        If val Then
            RobotDataCond = RobotOM.IRobotBarEndReleaseValue.I_BERV_STD
        Else
            RobotDataCond = RobotOM.IRobotBarEndReleaseValue.I_BERV_NONE
        End If
    End Sub
    ''' <summary>
    ''' Unknown codes, including 3 and negatives, give an empty string.
    ''' </summary>
    Private Function GetRelNameFromType(ByVal type As Integer) As String
        Dim TypeName As String = ""
        If type = 0 Then
            TypeName = "Fixed"
        ElseIf type = 1 Then
            TypeName = "Pinned"
        ElseIf type = 2 Then
            TypeName = "Bending moment"
        End If
        Return TypeName
    End Function
    ''' <summary>
    ''' The name is "Revit " + start part + "-" + end part. For example, start (0,0,0,1,1,1) gives
    ''' "Pinned" and end all 0 gives "Fixed", so the result is "Revit Pinned-Fixed"; start
    ''' (0,1,0,0,1,0) gives "xfxxfx". Returns "" when no label is made. On Error Resume Next lets a
    ''' failing step be skipped while the function carries on.
    ''' </summary>
    Public Function GetReleaseLabelName(ByVal FamilyInstance As RevitPersistent.FamilyInstance) As String
        On Error Resume Next
        'find type of release
        Dim Release1Type As Integer = GetRelease1Type(FamilyInstance)
        Dim Release2Type As Integer = GetRelease2Type(FamilyInstance)

        Dim Fx As Integer
        Dim Fy As Integer
        Dim Fz As Integer
        Dim Mx As Integer
        Dim My As Integer
        Dim Mz As Integer

        Dim Fx2 As Integer
        Dim Fy2 As Integer
        Dim Fz2 As Integer
        Dim Mx2 As Integer
        Dim My2 As Integer
        Dim Mz2 As Integer

        Dim LabelName As String = ""
        ' Nothing is built when either end has type code 0, which leaves the name empty.
        If Not IsFixedRelease(Release1Type) And Not IsFixedRelease(Release2Type) Then
            If LabelName = "" Then
                LabelName = "Revit "
                Dim condition1 As Boolean = True
                Dim condition2 As Boolean = True

                If condition1 = True Then
                    ' The type is reset to -1 so this end counts as user-defined further down, and
                    ' the condition values read here are reused for the Robot label data.
                    Release1Type = -1
                    Fx = GetRelease1Cond(FamilyInstance, "Fx")
                    Fy = GetRelease1Cond(FamilyInstance, "Fy")
                    Fz = GetRelease1Cond(FamilyInstance, "Fz")
                    Mx = GetRelease1Cond(FamilyInstance, "Mx")
                    My = GetRelease1Cond(FamilyInstance, "My")
                    Mz = GetRelease1Cond(FamilyInstance, "Mz")
                End If
                If condition2 = True Then
                    Release2Type = -1
                    Fx2 = GetRelease2Cond(FamilyInstance, "Fx")
                    Fy2 = GetRelease2Cond(FamilyInstance, "Fy")
                    Fz2 = GetRelease2Cond(FamilyInstance, "Fz")
                    Mx2 = GetRelease2Cond(FamilyInstance, "Mx")
                    My2 = GetRelease2Cond(FamilyInstance, "My")
                    Mz2 = GetRelease2Cond(FamilyInstance, "Mz")
                End If

                ' Pinned is checked before fixed; any other combination is spelled out axis by
                ' axis.
                If condition1 = False Then
                    LabelName &= GetRelNameFromType(Release1Type)
                ElseIf IsPinnedRelease(Fx, Fy, Fz, Mx, My, Mz) Then
                    LabelName &= "Pinned"
                ElseIf IsFixedRelease(Fx, Fy, Fz, Mx, My, Mz) Then
                    LabelName &= "Fixed"
                Else
                    AddRelToName(LabelName, Fx)
                    AddRelToName(LabelName, Fy)
                    AddRelToName(LabelName, Fz)

                    AddRelToName(LabelName, Mx)
                    AddRelToName(LabelName, My)
                    AddRelToName(LabelName, Mz)

                End If
                ' Separator between the start-end part and the end part of the name.
                LabelName &= "-"

                If condition2 = False Then
                    LabelName &= GetRelNameFromType(Release2Type)
                ElseIf IsPinnedRelease(Fx2, Fy2, Fz2, Mx2, My2, Mz2) Then
                    LabelName &= "Pinned"
                ElseIf IsFixedRelease(Fx2, Fy2, Fz2, Mx2, My2, Mz2) Then
                    LabelName &= "Fixed"
                Else
                    AddRelToName(LabelName, Fx2)
                    AddRelToName(LabelName, Fy2)
                    AddRelToName(LabelName, Fz2)

                    AddRelToName(LabelName, Mx2)
                    AddRelToName(LabelName, My2)
                    AddRelToName(LabelName, Mz2)

                End If

            End If
        End If

        ' With an empty name nothing is created. When the label service reports the name as
        ' available, no new label is created, but the name is still returned for the caller to
        ' assign.
        Dim bProperLabelName As Boolean = True
        If LabelName = "" Then
            bProperLabelName = False
        ElseIf m_LabServ.IsAvailable(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE, LabelName) Then
            bProperLabelName = False
        End If

        If bProperLabelName = False Then
        Else

            Dim RobotLab As RobotOM.RobotLabel = m_LabServ.Create(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE, LabelName)

            If (Not RobotLab Is Nothing) Then
                Dim RobotLabDataRelease As RobotOM.RobotBarReleaseData = RobotLab.Data

                If Not RobotLabDataRelease Is Nothing Then
                    ' Conditions are re-read only for an end whose type is not user-defined;
                    ' otherwise the values already read for the name are used.
                    If Not IsUserDefinedRelease(Release1Type) Then
                        Fx = GetRelease1Cond(FamilyInstance, "Fx")
                        Fy = GetRelease1Cond(FamilyInstance, "Fy")
                        Fz = GetRelease1Cond(FamilyInstance, "Fz")
                        Mx = GetRelease1Cond(FamilyInstance, "Mx")
                        My = GetRelease1Cond(FamilyInstance, "My")
                        Mz = GetRelease1Cond(FamilyInstance, "Mz")
                    End If
                    If Not IsUserDefinedRelease(Release2Type) Then
                        Fx2 = GetRelease2Cond(FamilyInstance, "Fx")
                        Fy2 = GetRelease2Cond(FamilyInstance, "Fy")
                        Fz2 = GetRelease2Cond(FamilyInstance, "Fz")
                        Mx2 = GetRelease2Cond(FamilyInstance, "Mx")
                        My2 = GetRelease2Cond(FamilyInstance, "My")
                        Mz2 = GetRelease2Cond(FamilyInstance, "Mz")
                    End If
                    ' Start-end forces map to UX..UZ and moments to RX..RZ of the start node; the
                    ' second end fills the end node the same way.
                    SetRelDataCond(RobotLabDataRelease.StartNode.UX, Fx)
                    SetRelDataCond(RobotLabDataRelease.StartNode.UY, Fy)
                    SetRelDataCond(RobotLabDataRelease.StartNode.UZ, Fz)

                    SetRelDataCond(RobotLabDataRelease.StartNode.RX, Mx)
                    SetRelDataCond(RobotLabDataRelease.StartNode.RY, My)
                    SetRelDataCond(RobotLabDataRelease.StartNode.RZ, Mz)

                    SetRelDataCond(RobotLabDataRelease.EndNode.UX, Fx2)
                    SetRelDataCond(RobotLabDataRelease.EndNode.UY, Fy2)
                    SetRelDataCond(RobotLabDataRelease.EndNode.UZ, Fz2)

                    SetRelDataCond(RobotLabDataRelease.EndNode.RX, Mx2)
                    SetRelDataCond(RobotLabDataRelease.EndNode.RY, My2)
                    SetRelDataCond(RobotLabDataRelease.EndNode.RZ, Mz2)

                    ' Saves the label together with the release data set above.
                    m_LabServ.Store(RobotLab)
                Else
                    ' Failures here blank the name, so AddBarRelease assigns nothing.
                    LabelName = ""
                End If  'label data ok
            Else
                LabelName = ""
            End If  'label created ok

        End If   'proper label to create

        Return LabelName

    End Function

    Public Sub AddBarRelease(ByVal RobotBar As RobotOM.RobotBar, ByVal FamilyInstance As RevitPersistent.FamilyInstance)
        ' Acts only when the send options choose Revit releases, and never replaces a release
        ' label the bar already has.
        If TheSendOptions.Releases = clSendOptions.ReleasesEnum.ReleasesUseRevit Then
            If Not RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE) Then
                Dim sReleaseLabelName As String = GetReleaseLabelName(FamilyInstance)
                If sReleaseLabelName <> "" Then RobotBar.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE, sReleaseLabelName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a bar's Robot release label back into Revit type codes: 2 for bending moment, 1 for
    ''' pinned, 3 for user-defined with every condition copied, and 0 for fixed. A bar without a
    ''' label, or whose data cannot be read, ends up with 0 on both ends.
    ''' </summary>
    Public Sub UpdateRevitRelease(ByVal RobotBar As RobotOM.RobotBar, ByVal FamilyInstance As RevitPersistent.FamilyInstance)
        Dim PinnedRelease1 As Boolean = False
        Dim PinnedRelease2 As Boolean = False

        If RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE) Then
            Dim RobotLab As RobotOM.RobotLabel = RobotBar.GetLabel(RobotOM.IRobotLabelType.I_LT_BAR_RELEASE)

            If Not RobotLab Is Nothing Then
                Dim RobotLabDataRelease As RobotOM.RobotBarReleaseData = RobotLab.Data

                If Not RobotLabDataRelease Is Nothing Then
                    Dim nFxStart As Integer = RobotLabDataRelease.StartNode.UX
                    Dim nFyStart As Integer = RobotLabDataRelease.StartNode.UY
                    Dim nFzStart As Integer = RobotLabDataRelease.StartNode.UZ

                    Dim nMxStart As Integer = RobotLabDataRelease.StartNode.RX
                    Dim nMyStart As Integer = RobotLabDataRelease.StartNode.RY
                    Dim nMzStart As Integer = RobotLabDataRelease.StartNode.RZ

                    Dim nFxEnd As Integer = RobotLabDataRelease.EndNode.UX
                    Dim nFyEnd As Integer = RobotLabDataRelease.EndNode.UY
                    Dim nFzEnd As Integer = RobotLabDataRelease.EndNode.UZ

                    Dim nMxEnd As Integer = RobotLabDataRelease.EndNode.RX
                    Dim nMyEnd As Integer = RobotLabDataRelease.EndNode.RY
                    Dim nMzEnd As Integer = RobotLabDataRelease.EndNode.RZ

                    ' When both ends are bending-moment releases, both types are set to 2 and the
                    ' sub exits early, skipping the final reset to fixed.
                    If IsBendingMomentRelease(nFxEnd, nFyEnd, nFzEnd, nMxEnd, nMyEnd, nMzEnd) Then
                        SetRelease2Type(FamilyInstance, 2)
                        If IsBendingMomentRelease(nFxStart, nFyStart, nFzStart, nMxStart, nMyStart, nMzStart) Then
                            SetRelease1Type(FamilyInstance, 2)
                            Exit Sub
                        End If
                    End If

                    ' The start end uses IsPinnedRelease1, which needs Mx to be 0; the end below
                    ' uses IsPinnedRelease2, which needs Mx to be nonzero.
                    If IsPinnedRelease1(nFxStart, nFyStart, nFzStart, nMxStart, nMyStart, nMzStart) Then
                        SetRelease1Type(FamilyInstance, 1)
                        PinnedRelease1 = True
                    ElseIf IsFixedRelease(nFxStart, nFyStart, nFzStart, nMxStart, nMyStart, nMzStart) Then
                    Else
                        SetRelease1Type(FamilyInstance, 3)
                        SetRelease1Cond(FamilyInstance, "Fx", nFxStart)
                        SetRelease1Cond(FamilyInstance, "Fy", nFyStart)
                        SetRelease1Cond(FamilyInstance, "Fz", nFzStart)

                        SetRelease1Cond(FamilyInstance, "Mx", nMxStart)
                        SetRelease1Cond(FamilyInstance, "My", nMyStart)
                        SetRelease1Cond(FamilyInstance, "Mz", nMzStart)
                        ' The flag marks that a non-fixed type was written, so the reset at the
                        ' bottom leaves this end alone.
                        PinnedRelease1 = True
                    End If

                    If IsPinnedRelease2(nFxEnd, nFyEnd, nFzEnd, nMxEnd, nMyEnd, nMzEnd) Then
                        SetRelease2Type(FamilyInstance, 1)
                        PinnedRelease2 = True
                    ElseIf IsBendingMomentRelease(nFxEnd, nFyEnd, nFzEnd, nMxEnd, nMyEnd, nMzEnd) Then
                        SetRelease2Type(FamilyInstance, 2)
                        PinnedRelease2 = True
                    ElseIf IsFixedRelease(nFxEnd, nFyEnd, nFzEnd, nMxEnd, nMyEnd, nMzEnd) Then
                    Else
                        SetRelease2Type(FamilyInstance, 3)
                        SetRelease2Cond(FamilyInstance, "Fx", nFxEnd)
                        SetRelease2Cond(FamilyInstance, "Fy", nFyEnd)
                        SetRelease2Cond(FamilyInstance, "Fz", nFzEnd)

                        SetRelease2Cond(FamilyInstance, "Mx", nMxEnd)
                        SetRelease2Cond(FamilyInstance, "My", nMyEnd)
                        SetRelease2Cond(FamilyInstance, "Mz", nMzEnd)
                        PinnedRelease2 = True
                    End If
                End If  'end data empty
            End If  'label empty
        End If  'Has label 

        ' Any end not flagged above, including a fixed one, gets type code 0.
        If Not PinnedRelease1 Then
            SetRelease1Type(FamilyInstance, 0)
        End If

        If Not PinnedRelease2 Then SetRelease2Type(FamilyInstance, 0)


    End Sub
#End Region

End Module
