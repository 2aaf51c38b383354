' Reads panel thickness labels from Robot, builds thickness type names, runs Robot's geometry
' correction, turns status flags into a result, and tests contours and slab profiles. Thickness
' lookups go through the module's label server `m_LabServ`, by label name. Name building starts
' from `m_RevitElement` and falls back to `m_Thickness` and the active Robot length unit.
' `ClearError` resets the shared status flags before a run. `ErrorReport` reads them afterwards to
' set `m_resultMessage` and `m_result`. The profile routines take a `CurveArray` by reference and
' may replace it with a rebuilt one.
Option Compare Text

Imports REX.DRevit2Robot.My.Resources
Imports Autodesk.Revit.DB

Partial Module Revit2Robot


    ' Revit Element

    Public Function RM_GetPanelThicknessName(Attribs As RobotOM.RobotObjAttributes) As String
        Dim ThicknessName As String
        ThicknessName = ""

        ' The label name is an empty string when the object has no panel thickness label, and the
        ' lookups below treat that as "no thickness".
        If Attribs.HasLabel(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS) Then
            ThicknessName = Attribs.GetLabelName(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS)
        End If

        Return ThicknessName

    End Function

    Public Function RM_GetPanelThickness(Attribs As RobotOM.RobotObjAttributes) As Double

        Dim ThicknessName As String
        ThicknessName = RM_GetPanelThicknessName(Attribs)

        ' Delegates to the string overload, so the value comes from the label server by name
        ' rather than from the object itself.
        RM_GetPanelThickness = RM_GetPanelThickness(ThicknessName)

    End Function

    ''' <summary>
    ''' The constant thickness (metres) of the panel thickness label of that name; 0 for an empty
    ''' name, a missing label or one that is not homogeneous.
    ''' </summary>
    Public Function RM_GetPanelThickness(ThicknessName As String) As Double

        Dim HlpLabel As RobotOM.RobotLabel
        Dim LabData As RobotOM.RobotThicknessData
        Dim HomoData As RobotOM.RobotThicknessHomoData
        RM_GetPanelThickness = 0

        ' Errors raised by the Robot COM calls below do not propagate to the caller; the preset
        ' result of 0 is the fallback.
        On Error Resume Next

        If ThicknessName <> "" Then
            HlpLabel = m_LabServ.Get(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS, ThicknessName)
            If Not HlpLabel Is Nothing Then
                LabData = HlpLabel.Data
                ' Only a homogeneous label has a single constant thickness, so every other
                ' thickness type leaves the result at 0.
                If LabData.ThicknessType = RobotOM.IRobotThicknessType.I_TT_HOMOGENEOUS Then
                    HomoData = LabData.Data
                    RM_GetPanelThickness = HomoData.ThickConst
                End If
            End If
        End If

    End Function

    Public Function RM_GetThicknessMater(ThicknessName As String) As String

        Dim HlpLabel As RobotOM.RobotLabel
        Dim LabData As RobotOM.RobotThicknessData
        ' Gives the material named on the thickness label whatever its thickness type, and an
        ' empty string for an empty name or a label the label server does not return.
        RM_GetThicknessMater = ""

        On Error Resume Next

        If ThicknessName <> "" Then

            HlpLabel = m_LabServ.Get(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS, ThicknessName)

            If Not HlpLabel Is Nothing Then


                LabData = HlpLabel.Data
                RM_GetThicknessMater = LabData.MaterialName

            End If

        End If

    End Function


    Public Function GetThicknessName() As String

        ' A Floor or Wall uses its type name directly; only a blank name, another element kind or
        ' no element leads to a name built from `m_Thickness`.
        GetThicknessName = ""

        If Not m_RevitElement Is Nothing Then

            If TypeOf m_RevitElement Is Autodesk.Revit.DB.Floor Then
                GetThicknessName = CType(m_RevitElement, Autodesk.Revit.DB.Floor).FloorType.Name
            End If

        End If

        ' `TypeOf ... Is` yields False for Nothing, so this test needs no separate null guard.
        If TypeOf m_RevitElement Is Autodesk.Revit.DB.Wall Then
            GetThicknessName = CType(m_RevitElement, Autodesk.Revit.DB.Wall).WallType.Name
        End If

        ' Because of `Trim`, a type name made only of spaces also falls back to a generated name.
        If Trim(GetThicknessName) = "" Then
            ' Projekt in Metricke jednotkach  s RSA
            ' Hodnota zadaná v meteroch
            Dim Metric As Boolean
            Dim secDimUnitCoeff As Double

            ' With no running Robot application these defaults stay, and the name is built by
            ' `GetThicknessNameImperial`.
            Metric = True
            secDimUnitCoeff = 1

            If Not Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then

                Dim ACTIVE_LNG_CODE = TheRobotProjectPreferences.Units.Get(RobotOM.IRobotUnitType.I_UT_DIM_LENGTH).Name
                ' The coefficient of the length dimension unit is compared with `FEET2METERS` and
                ' `INCH2METERS`, so it is read as metres per unit.
                secDimUnitCoeff = CType(TheRobotProjectPreferences.Units, RobotOM.IRobotUnitMngr).GetCoeff(RobotOM.IRobotUnitType.I_UT_DIM_LENGTH)

                Metric = False

                ' A coefficient within 0.001 of feet or inches sets the flag. Any other unit, for
                ' example one with coefficient 0.01, leaves it False, and that coefficient is
                ' passed on to `GetThicknessNameMetric`.
                If Math.Abs(secDimUnitCoeff - FEET2METERS) < 0.001 Then
                    ' Imperialne jednotky
                    Metric = True
                    ' Hodnota zadaná v stopách

                ElseIf Math.Abs(secDimUnitCoeff - INCH2METERS) < 0.001 Then
                    ' Imperialne jednotky
                    Metric = True
                    ' Hodnota zadaná v palcoch
                End If

            End If

            ' Despite its name, `Metric` is True in the feet, inches and no-Robot cases, and True
            ' selects the imperial builder.
            If Metric Then
                GetThicknessName = GetThicknessNameImperial()
            Else
                GetThicknessName = GetThicknessNameMetric(secDimUnitCoeff)
            End If

        End If

    End Function

    Public Function GetThicknessNameImperial() As String

        Dim Name As String
        Dim NameInFeet As String
        Dim NameInInches As String
        Dim Number As String

        Dim Thick As Double
        ' `m_Thickness` is handled as feet here: times 12 gives the inch text.
        Thick = m_Thickness

        ' `Number` is zero formatted in the current culture, such as "0.0" or "0,0". Its last
        ' `Len(Number)-1` characters (separator plus "0") are used to detect and strip a trailing
        ' ".0".
        Number = Format(0.0, "#0.0#")
        NameInFeet = Format(Thick, "#0.0#")
        NameInInches = Format(Thick * 12, "#0.0#")

        ' Under Option Compare Text this is a text comparison. For example, 1 foot formats as
        ' "1.0", which ends in ".0" and is cut to `Left("1.0", 3-3+1)` = "1". A value of 0.25
        ' keeps "0.25".
        If Right(NameInFeet, Len(Number) - 1) = Right(Number, Len(Number) - 1) Then
            NameInFeet = Left(NameInFeet, Len(NameInFeet) - Len(Number) + 1)
        End If

        If Right(NameInInches, Len(Number) - 1) = Right(Number, Len(Number) - 1) Then
            NameInInches = Left(NameInInches, Len(NameInInches) - Len(Number) + 1)
        End If

        ' The shorter text wins, and a tie goes to inches. For 0.5 ft, "0.5" (3 chars) against "6"
        ' (1) gives `REVIT_THICKNESS` & "6" & Chr(34) as the inch mark. For 1 ft, "1" against "12"
        ' gives `REVIT_THICKNESS` & "1".
        If Len(NameInFeet) >= Len(NameInInches) Then
            Name = REVIT_THICKNESS & NameInInches & Chr(34)
        Else
            Name = REVIT_THICKNESS & NameInFeet
        End If

        GetThicknessNameImperial = Name

    End Function

    Public Function GetThicknessNameMetric(secDimUnitCoeff As Double) As String

        Dim Number As String
        Dim NameInFeet As String

        Dim Thick As Double
        ' Feet become metres, and dividing by the unit coefficient gives the value in the Robot
        ' length unit. For example, 0.2 m with coefficient 0.01 formats as "20.0", which is
        ' trimmed to "20".
        Thick = m_Thickness * FEET2METERS

        Number = Format(0.0, "#0.0#")
        NameInFeet = Format(Thick / secDimUnitCoeff, "#0.0#")

        If Right(NameInFeet, Len(Number) - 1) = Right(Number, Len(Number) - 1) Then
            NameInFeet = Left(NameInFeet, Len(NameInFeet) - Len(Number) + 1)
        End If

        GetThicknessNameMetric = REVIT_THICKNESS & NameInFeet

    End Function

    Private Sub SetCanEliminateIsolatedNodes(StrAna As RobotOM.RobotStructureGeoAnalyser, Optional val As Boolean = True)
        ' Any failure while checking the version or setting the property is swallowed, so the
        ' correction run goes on without it.
        On Error Resume Next
        ' Since version 20.6
        If RobotCOMVersion.RM_COMVersion >= 20.6 Then
            StrAna.CanEliminateIsolatedNodes = val
        End If
    End Sub

    ''' <summary>
    ''' Runs Robot's structure geometry analyser on the model, using support nodes with radii as
    ''' node sizes. Both arrays are read at indices 0 to `nRobotNodeSupport`-1, so they must hold at
    ''' least that many entries.
    ''' </summary>
    Public Sub RM_StructureCorrection(nRobotNodeSupport As Long,
                                      ByRef vRobotNodeSupport() As Long,
                                      ByRef vRobotNodeSupportRadius() As Double)

        Dim StrAna As RobotOM.RobotStructureGeoAnalyser
        Dim Version As String
        Dim Options As String
        Dim i As Int32

        Version = Revit2RobotRSAOnly.TheRobotApplication.ProgramVersion

        ' `Val` reads the leading number of the version string, for example 19.1 from "19.1 ...".
        ' Versions of 15 or below skip the correction entirely.
        If Val(Version) > 15 Then


            StrAna = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(RobotOM.IRobotComponentType.I_CT_STRUCTURE_GEOMETRY_ANALYSER)

            StrAna.CanExtendBars = True
            StrAna.CanUseRigidLinks = True

            ' Node sizes are sent only above version 18, and `SetNodeSize` calls must sit between
            ' `StartCollectInfo` and `StopCollectInfo`.
            If Val(Version) > 18 Then
                StrAna.StartCollectInfo()
                For i = 0 To nRobotNodeSupport - 1
                    ' Entries with a non-positive node number or radius are skipped, so
                    ' placeholder zeros in the arrays are harmless.
                    If vRobotNodeSupport(i) > 0 And vRobotNodeSupportRadius(i) > 0 Then
                        StrAna.SetNodeSize(vRobotNodeSupport(i), vRobotNodeSupportRadius(i))
                    End If
                Next i
                StrAna.StopCollectInfo()

            End If
            Options = "all"
            ' Must be set before `Correct`, which applies every option the analyser has been
            ' given.
            SetCanEliminateIsolatedNodes(StrAna)
            StrAna.Correct(Options)

        End If

    End Sub

    Public Sub ClearError()

        ' Resets every status flag so that `ErrorReport` sees only what the next run sets. -1
        ' marks "no outcome yet", and paths in `ErrorReport` that set only a message leave it
        ' unchanged.
        m_resultMessage = ""
        m_result = -1
        m_resultMessage = ""
        m_CommandAborted = False
        m_protectionFailed = False
        m_RMTriedToOpen = False
        m_ProjectNeverExported = False
        m_SectionNotReplaced = False
        m_RMParamNotFound = False
        m_RMParamZero = False
        Progress.m_REXAppContext.Engine.System.Errors.Clear()

    End Sub

    ''' <summary>
    ''' Checks conditions in a fixed priority order, and the first match sets the message and/or
    ''' result and exits. A message can therefore accompany a Succeeded result as a warning.
    ''' </summary>
    Public Sub ErrorReport(nTransferedElements As Double,
                           Optional OtherUpdate As Boolean = False)

        ' A protection failure outranks every other condition in both directions.
        If m_protectionFailed Then
            m_resultMessage = R2R_ERROR_PROT
            Exit Sub
        End If

        ' This block handles the Revit-to-Robot direction and always exits; everything after it
        ' handles the other direction.
        If m_Revit2Robot Then

            ' If opening Robot was attempted and no application exists, sign-in, then entitlement,
            ' then the generic "no Robot" message are checked in that order.
            If m_RMTriedToOpen And Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then
                If RSA360NotSignedIn Then
                    m_resultMessage = R2R_ERROR_360_LOGIN_REQUIRED
                ElseIf RSA360EntitlementsFailed Then
                    m_resultMessage = R2R_ERROR_360_NOT_ENTITLED
                Else
                    m_resultMessage = R2R_ERROR_NO_ROBOT
                End If
                Exit Sub

            End If

            If Not m_CommandAborted Then

                If nTransferedElements = 0 Then

                    ' With no elements sent, a whole-project send counts as success and shows an
                    ' information box only when interactive and not silent. A filtered selection
                    ' gets a message and leaves `m_result` as it was.
                    If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                        If TheRevitJournal.UserInteraction And Not TheCommonOptions.SilentMode Then
                            MsgBox(R2R_ERROR_NO_ELEMENTS, vbInformation, R2R_TITLE)
                        End If
                        m_result = Autodesk.Revit.UI.Result.Succeeded
                    Else
                        m_resultMessage = R2R_ERROR_NO_SEL_ELEMENTS
                    End If

                Else
                    m_result = Autodesk.Revit.UI.Result.Succeeded
                End If

            Else
                m_result = Autodesk.Revit.UI.Result.Cancelled
            End If

            Exit Sub

        End If

        ' The reverse direction needs a prior export; this is checked before Robot's presence.
        If m_ProjectNeverExported Then
            m_resultMessage = R2R_ERROR_EXPORT_FIRST
            Exit Sub
        End If

        If Revit2RobotRSAOnly.TheRobotApplication Is Nothing Then
            If RSA360NotSignedIn Then
                m_resultMessage = R2R_ERROR_360_LOGIN_REQUIRED
            ElseIf RSA360EntitlementsFailed Then
                m_resultMessage = R2R_ERROR_360_NOT_ENTITLED
            Else
                m_resultMessage = R2R_ERROR_STRUCTURE_NOT_ACTIVE
            End If
            Exit Sub

        End If

        ' Without a shared parameters file the run is reported as cancelled with a warning, not as
        ' a failure.
        If RevitUtl.TheRevitApplication.SharedParametersFilename = "" Then
            m_resultMessage = R2R_WARNING_NO_PAR_FILE
            m_result = Autodesk.Revit.UI.Result.Cancelled
            Exit Sub
        End If

        If Not m_CommandAborted Then
            ' A Robot project created from a selection that has not been validated fails, and no
            ' warnings are checked.
            If Not m_RMProjectValidated And m_RMProjectCreatedFromSelection Then
                m_resultMessage = R2R_ErrorRMProjectCreatedFromSelection
                m_result = Autodesk.Revit.UI.Result.Failed
                Exit Sub
            Else
                ' Success is set first, so the warnings below are attached to a successful run,
                ' and only the first matching one is reported.
                m_result = Autodesk.Revit.UI.Result.Succeeded
                If m_SectionNotReplaced Then
                    m_resultMessage = R2R_WARNING_SECTION
                    Exit Sub
                End If
                If m_RMParamNotFound Then
                    m_resultMessage = R2R_ERROR_PARAM_NOT_FOUND
                    Exit Sub
                End If
                If m_RMParamZero Then
                    m_resultMessage = R2R_ERROR_PARAM_ZERO
                    Exit Sub
                End If

                ' "Nothing updated" is reported only when no elements were transferred,
                ' `RevitUtlCommon` lists no updated elements, and no other update was signalled,
                ' either by the argument or by `RevitUtlCommon`.
                If nTransferedElements = 0 And RevitUtlCommon.UpdatedElements.Size = 0 And Not OtherUpdate And Not RevitUtlCommon.IsOtherUpdateSignaled Then
                    m_resultMessage = R2R_WARNING_NO_UPDATE
                    Exit Sub
                End If
            End If
        Else
            m_result = Autodesk.Revit.UI.Result.Cancelled
        End If

    End Sub
    Public Function RM_ContourHasArcs(contour As RobotOM.RobotGeoContour) As Boolean

        Dim segment As RobotOM.RobotGeoSegment
        Dim circleAsSegment As RobotOM.RobotGeoSegmentArc
        Dim i As Integer
        Dim nSegments As Integer
        ' Segments are indexed from 1, and the loop stops at the first arc found.
        RM_ContourHasArcs = False

        nSegments = contour.Segments.Count
        On Error Resume Next
        For i = 1 To nSegments
            segment = contour.Segments.Get(i)
            ' Cleared for every segment so that an arc seen earlier cannot mark a later segment.
            circleAsSegment = Nothing
            If (segment.Type = RobotOM.IRobotGeoSegmentType.I_GST_ARC) Then
                circleAsSegment = segment
            End If

            If Not circleAsSegment Is Nothing Then
                RM_ContourHasArcs = True
                Exit For
            End If

        Next i

    End Function

    ''' <summary>
    ''' Decides whether a profile made only of lines lies on a tilted plane. When it does, it sets
    ''' `arrow` (a horizontal line from the lowest point toward rising height), `slope` and
    ''' `origin`. Whenever a lowest point and a second distinct point exist, `profile` is replaced
    ''' by its projection onto the lowest height, even when the result is False.
    ''' </summary>
    Private Function IsSlopedSlab(ByRef profile As Autodesk.Revit.DB.CurveArray,
                                    ByRef arrow As Autodesk.Revit.DB.Line,
                                    ByRef slope As Double,
                                    ByRef origin As Autodesk.Revit.DB.XYZ) As Boolean

        Dim endPtL As Autodesk.Revit.DB.XYZ
        Dim endPtMid As Autodesk.Revit.DB.XYZ
        Dim endPt1 As Autodesk.Revit.DB.XYZ
        Dim endPtCand As Autodesk.Revit.DB.XYZ

        Dim vecQ1 As Autodesk.Revit.DB.XYZ
        Dim vecQ2 As Autodesk.Revit.DB.XYZ
        Dim vecQ As Autodesk.Revit.DB.XYZ

        IsSlopedSlab = False
        Dim Len1 = profile.Size
        ' Fewer than three curves cannot define a plane.
        If Len1 < 3 Then Exit Function

        ' Find the lowest-lying point of the profile
        For jj As Int32 = 0 To Len1 - 1

            Dim LineCurve As Autodesk.Revit.DB.Line
            LineCurve = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)

            If Not LineCurve Is Nothing Then
                If LineCurve.IsBound Then

                    ' The strict comparisons keep the first lowest endpoint found when several
                    ' share the minimum Z.
                    If endPtL Is Nothing Then endPtL = LineCurve.GetEndPoint(0)

                    If Not (endPtL Is Nothing) Then
                        If endPtL.Z > LineCurve.GetEndPoint(0).Z Then endPtL = LineCurve.GetEndPoint(0)
                    End If
                    If Not (endPtL Is Nothing) Then
                        If endPtL.Z > LineCurve.GetEndPoint(1).Z Then endPtL = LineCurve.GetEndPoint(1)
                    End If

                End If
            Else
                IsSlopedSlab = False
                Exit Function
            End If

        Next

        ' The second point is the first endpoint of a bound line that lies farther than `ABS_EPS`
        ' from the lowest point. Each line tests its start, then its end.
        For jj As Int32 = 0 To Len1 - 1

            Dim LineCurve As Autodesk.Revit.DB.Line
            LineCurve = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)
            If Not LineCurve Is Nothing Then
                If (Not LineCurve.IsBound) OrElse Not (endPtMid Is Nothing) Then
                GoTo MidContinue
                End If

                If LineCurve.GetEndPoint(0).DistanceTo(endPtL) > ABS_EPS Then
                    endPtMid = LineCurve.GetEndPoint(0)
                    Exit For

                ElseIf LineCurve.GetEndPoint(1).DistanceTo(endPtL) > ABS_EPS Then
                    endPtMid = LineCurve.GetEndPoint(1)
                    Exit For
                End If

            Else
                IsSlopedSlab = False
                Exit Function
            End If
MidContinue:
        Next

        If Not (endPtL Is Nothing) AndAlso Not (endPtMid Is Nothing) Then
            ' The third point is the first endpoint whose cross product with the first two points
            ' has length above `ABS_EPS`, so the three points are not collinear. `vecQ` is then
            ' the plane's unnormalised normal.
            For jj As Int32 = 0 To Len1 - 1

                Dim LineCurve As Autodesk.Revit.DB.Line
                LineCurve = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)

                If Not LineCurve Is Nothing Then
                    If (Not LineCurve.IsBound) Then
                        GoTo InnerContinue
                    End If

                    If endPt1 Is Nothing Then


                        vecQ1 = New Autodesk.Revit.DB.XYZ(endPtMid.X - endPtL.X,
                                                          endPtMid.Y - endPtL.Y,
                                                          endPtMid.Z - endPtL.Z)

                        endPtCand = LineCurve.GetEndPoint(0)

                        vecQ2 = New Autodesk.Revit.DB.XYZ(endPtCand.X - endPtMid.X,
                                                          endPtCand.Y - endPtMid.Y,
                                                          endPtCand.Z - endPtMid.Z)


                        vecQ = vecQ1.CrossProduct(vecQ2)

                        If (vecQ.GetLength() > ABS_EPS) Then
                            endPt1 = endPtCand
                            Exit For
                        End If
                    End If

                    If Not endPt1 Is Nothing Then
                GoTo InnerContinue
                    End If

                    vecQ1 = New Autodesk.Revit.DB.XYZ(endPtMid.X - endPtL.X,
                                                      endPtMid.Y - endPtL.Y,
                                                      endPtMid.Z - endPtL.Z)

                    endPtCand = LineCurve.GetEndPoint(1)

                    vecQ2 = New Autodesk.Revit.DB.XYZ(endPtCand.X - endPtMid.X,
                                                      endPtCand.Y - endPtMid.Y,
                                                      endPtCand.Z - endPtMid.Z)


                    vecQ = vecQ1.CrossProduct(vecQ2)

                    If (vecQ.GetLength() > ABS_EPS) Then
                        endPt1 = endPtCand
                        Exit For
                    End If

                Else
                    IsSlopedSlab = False
                    Exit Function
                End If
InnerContinue:
            Next

            Dim point_wrong_hight As Boolean = False

            If Not (endPtL Is Nothing) AndAlso Not (endPtMid Is Nothing) AndAlso Not (endPt1 Is Nothing) Then

                ' If both other points share the lowest Z within `ABS_EPS`, the plane is
                ' horizontal, so `arrow`, `slope` and `origin` are untouched and the result stays
                ' False.
                If Math.Abs(endPtMid.Z - endPtL.Z) > ABS_EPS Or Math.Abs(endPt1.Z - endPtL.Z) > ABS_EPS Then
                    ' The normal is flipped upward so that its horizontal part always points the
                    ' same way relative to the slope.
                    If vecQ.Z < 0.0 Then vecQ = New Autodesk.Revit.DB.XYZ(-vecQ.X, -vecQ.Y, -vecQ.Z)

                    ' Create a line with nonzero length

                    Dim p0 = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtL.Z)

                    ' For a plane z = 0.5y the upward normal is proportional to (0, -0.5, 1). Then
                    ' p1 = L + (0, 0.5, 0), so the arrow runs from the lowest point in the
                    ' direction in which Z rises, at constant height.
                    Dim p1 = New Autodesk.Revit.DB.XYZ(endPtL.X - vecQ.X, endPtL.Y - vecQ.Y, endPtL.Z)

                    point_wrong_hight = True
                    Try
                        ' If the normal's horizontal part is too short for Revit to build a bound
                        ' line, the slab is reported as not sloped.
                        arrow = Autodesk.Revit.DB.Line.CreateBound(p0, p1)
                    Catch ex As Exception
                        point_wrong_hight = False
                    End Try

                    Dim len = endPtL.DistanceTo(p1)

                    If (point_wrong_hight) Then

                        Dim steep = vecQ.Z

                        ' A near-zero vertical component means the plane is almost vertical, which
                        ' is not treated as a sloped slab.
                        If (steep < ABS_EPS) Then
                            point_wrong_hight = False
                        End If

                        ' Horizontal over vertical length of the normal gives rise per unit run;
                        ' the z = 0.5y example gives 0.5/1 = 0.5.
                        slope = len / steep
                    End If

                    origin = endPtL
                End If

            End If


            ' Project the profile onto the plane z = z_min
            If Not (endPtL Is Nothing) Then
                ' Every line is flattened to z = z_min. Lines whose flattened form cannot be
                ' built, such as vertical edges, are dropped without error.
                Dim prjProfile As Autodesk.Revit.DB.CurveArray = RevitUtl.TheRevitApplication.Create.NewCurveArray()

                Dim p0 As Autodesk.Revit.DB.XYZ

                Dim p1 As Autodesk.Revit.DB.XYZ

                For jj As Int32 = 0 To Len1 - 1

                    Dim LineCurve As Autodesk.Revit.DB.Line
                    LineCurve = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)

                    If Not LineCurve Is Nothing Then


                        p0 = New Autodesk.Revit.DB.XYZ(LineCurve.GetEndPoint(0).X,
                                                       LineCurve.GetEndPoint(0).Y,
                                                       endPtL.Z)
                        p1 = New Autodesk.Revit.DB.XYZ(LineCurve.GetEndPoint(1).X,
                                                       LineCurve.GetEndPoint(1).Y,
                                                       endPtL.Z)

                        Try
                            Dim projLine = Autodesk.Revit.DB.Line.CreateBound(p0, p1)

                            prjProfile.Append(projLine)
                        Catch ex As Exception
                        End Try

                    Else
                        IsSlopedSlab = False
                        Exit Function
                    End If
                Next

                profile = prjProfile
                ' The returned flag reflects only the slope test above; the projection has already
                ' replaced `profile`.
                IsSlopedSlab = point_wrong_hight
                Exit Function
            End If
        End If

        IsSlopedSlab = False

    End Function

    ''' <summary>
    ''' Tries to move every vertex of a line profile whose plan footprint is a straight line exactly
    ''' onto the vertical plane through that line, keeping each Z. It returns True and replaces
    ''' `profile` only when every rebuilt segment succeeds; otherwise the profile is left as it was.
    ''' </summary>
    Public Function TryToCorrectVerticalProfile(ByRef profile As Autodesk.Revit.DB.CurveArray)

        'Correct the profile so that outline of the resulting cut slab is vertical, if possible

        Dim endPtL As Autodesk.Revit.DB.XYZ
        Dim endPtF As Autodesk.Revit.DB.XYZ
        Dim endPtN As Autodesk.Revit.DB.XYZ
        Dim endPtM As Autodesk.Revit.DB.XYZ
        Dim beg_point As Autodesk.Revit.DB.XYZ
        Dim end_point As Autodesk.Revit.DB.XYZ
        Dim vecShift As Autodesk.Revit.DB.XYZ

        Dim curvArray1 As Autodesk.Revit.DB.XYZArray
        Dim curvArray2 As Autodesk.Revit.DB.XYZArray

        Dim n_points As Int32
        Dim RBCT_GEOM As clRBCT_Geom

        TryToCorrectVerticalProfile = False

        Dim Len1 = profile.Size
        ' Fewer than three curves cannot form a closed outline to correct.
        If Len1 < 3 Then   Exit Function

        ' Find the lowest-lying point of the profile
        For jj As Int32 = 0 To Len1 - 1

            Dim LineCurve As Autodesk.Revit.DB.Line
            LineCurve = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)
            If Not LineCurve Is Nothing Then
                If LineCurve.IsBound Then

                    If endPtL Is Nothing Then endPtL = LineCurve.GetEndPoint(0)

                    If Not endPtL Is Nothing Then
                        If endPtL.Z > LineCurve.GetEndPoint(0).Z Then endPtL = LineCurve.GetEndPoint(0)
                    End If
                    If Not endPtL Is Nothing Then
                        If endPtL.Z > LineCurve.GetEndPoint(1).Z Then endPtL = LineCurve.GetEndPoint(1)
                    End If

                End If
            Else

                TryToCorrectVerticalProfile = False
                Exit Function
            End If

        Next

        curvArray1 = New Autodesk.Revit.DB.XYZArray()
        curvArray2 = New Autodesk.Revit.DB.XYZArray()

        Dim flagFirst As Boolean = True

        ' Builds two parallel point lists from the chained lines: `curvArray1` holds vertices
        ' dropped to the lowest Z, and `curvArray2` holds the original vertices. The first line
        ' adds its start and every line adds its end, so n closed lines give n+1 points.
        For jj As Int32 = 0 To Len1 - 1

            Dim curve1 As Autodesk.Revit.DB.Line
            curve1 = TryCast(CType(profile(jj), Autodesk.Revit.DB.Curve), Autodesk.Revit.DB.Line)

            If Not curve1 Is Nothing Then

                If curve1.IsBound Then

                    If flagFirst Then
                        endPtN = New Autodesk.Revit.DB.XYZ(curve1.GetEndPoint(0).X,
                                                           curve1.GetEndPoint(0).Y,
                                                           endPtL.Z)

                        curvArray1.Add(endPtN)

                        endPtN = New Autodesk.Revit.DB.XYZ(curve1.GetEndPoint(0).X,
                                                           curve1.GetEndPoint(0).Y,
                                                           curve1.GetEndPoint(0).Z)

                        curvArray2.Add(endPtN)

                        flagFirst = False
                    End If
                    endPtM = New Autodesk.Revit.DB.XYZ(curve1.GetEndPoint(1).X,
                                                       curve1.GetEndPoint(1).Y,
                                                       endPtL.Z)

                    curvArray1.Add(endPtM)

                    endPtM = New Autodesk.Revit.DB.XYZ(curve1.GetEndPoint(1).X,
                                                       curve1.GetEndPoint(1).Y,
                                                       curve1.GetEndPoint(1).Z)

                    curvArray2.Add(endPtM)
                Else

                    ' An unbound or non-line curve stops the correction with False before anything
                    ' is changed.
                    TryToCorrectVerticalProfile = False
                    Exit Function
                End If
            Else

                TryToCorrectVerticalProfile = False
                Exit Function
            End If
        Next

        n_points = curvArray1.Size

        ' Calculate the maximal distance from the minimal point 
        ' Create a plane with maximal distance points
        Dim maxDist As Double = 0.0
        Dim endPtMax As Autodesk.Revit.DB.XYZ

        ' The strict comparison keeps the first projected point at the greatest distance from the
        ' lowest point.
        For Each endPtN In curvArray1

            Dim dist_val As Double = (endPtN - endPtL).GetLength()

            If (dist_val > maxDist) Then
                maxDist = dist_val
                endPtMax = endPtN


            End If
        Next

        ' A point one unit above the lowest point makes the plane through it and `endPtMax`
        ' vertical, so `vecNorm` is a horizontal unit normal.
        Dim endPtT = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtL.Z + 1) ' Auxiliary point

        Dim vecNorm As Autodesk.Revit.DB.XYZ

        vecNorm = ((endPtMax - endPtL).CrossProduct(endPtT - endPtL)).Normalize()
        Dim pnt_ar(0 To 3) As Double

        Dim p0_ar(3) As Double

        p0_ar(0) = endPtL.X
        p0_ar(1) = endPtL.Y
        p0_ar(2) = endPtL.Z

        Dim nr_ar(3) As Double

        nr_ar(0) = vecNorm.X
        nr_ar(1) = vecNorm.Y
        nr_ar(2) = vecNorm.Z
        RBCT_GEOM = New clRBCT_Geom()
        Dim plan = RBCT_GEOM.def_plan_by_vector(p0_ar, nr_ar)

        ' A tolerance coarser than `ABS_EPS` by `VERY_FAT_EPS_COEFF` lets slightly bent outlines
        ' still count as straight in plan.
        Dim eps As Double = VERY_FAT_EPS_COEFF * ABS_EPS

        Dim flagOneLevel As Boolean = True

        ' Every flattened vertex must lie within `eps` of the plane. Any outlier means the
        ' footprint is not a line, and the function returns False with the profile unchanged.
        For Each endPtN In curvArray1
            pnt_ar(0) = endPtN.X
            pnt_ar(1) = endPtN.Y
            pnt_ar(2) = endPtN.Z

            Dim dist As Double

            dist = RBCT_GEOM.dist_to_plan(plan, pnt_ar)
            dist = Math.Abs(dist)

            If dist > eps Then
                flagOneLevel = False
                Exit For
            End If
        Next

        ' If not, exit
        If flagOneLevel = False Then
            ' Exit here
            Exit Function
        End If

        ' Project the profile and create the new one

        Dim prjProfile As Autodesk.Revit.DB.CurveArray = RevitUtl.TheRevitApplication.Create.NewCurveArray()
        Dim newProfile As Autodesk.Revit.DB.XYZArray = New Autodesk.Revit.DB.XYZArray()

        ' Calculate the arrow and create line

        Dim N2 As Int32

        ' The loop covers consecutive point pairs, so n_points points give n_points-1 segments;
        ' for example, 4 closed lines give 5 points and 4 segments.
        N2 = (n_points - 1) - 1
        For ii As Int32 = 0 To N2

            endPtM = curvArray2(ii)
            endPtN = curvArray1(ii)

            Dim dist = (endPtN - endPtL).GetLength()

            ' Vertices within `eps` of the lowest or farthest point snap exactly to that point's X
            ' and Y, keeping their own Z, so the plane's defining ends stay exact.
            If dist < eps Then
                endPtN = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtL.Z)

                endPtM = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtM.Z)
            End If

            dist = (endPtN - endPtMax).GetLength()

            If dist < eps Then
                endPtN = New Autodesk.Revit.DB.XYZ(endPtMax.X, endPtMax.Y, endPtL.Z)

                endPtM = New Autodesk.Revit.DB.XYZ(endPtMax.X, endPtMax.Y, endPtM.Z)
            End If

            pnt_ar(0) = endPtN.X
            pnt_ar(1) = endPtN.Y
            pnt_ar(2) = endPtN.Z

            dist = RBCT_GEOM.dist_to_plan(plan, pnt_ar)
            ' `vecNorm` is horizontal, so shifting by the signed plane distance moves the original
            ' 3D vertex onto the plane without changing its Z.
            vecShift = dist * vecNorm

            beg_point = endPtM - vecShift

            endPtF = curvArray2(ii + 1)
            endPtN = curvArray1(ii + 1)

            dist = (endPtN - endPtL).GetLength()

            If dist < eps Then
                endPtN = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtL.Z)

                endPtF = New Autodesk.Revit.DB.XYZ(endPtL.X, endPtL.Y, endPtF.Z)
            End If

            dist = (endPtN - endPtMax).GetLength()

            If dist < eps Then
                endPtN = New Autodesk.Revit.DB.XYZ(endPtMax.X, endPtMax.Y, endPtL.Z)

                endPtF = New Autodesk.Revit.DB.XYZ(endPtMax.X, endPtMax.Y, endPtF.Z)
            End If

            pnt_ar(0) = endPtN.X
            pnt_ar(1) = endPtN.Y
            pnt_ar(2) = endPtN.Z

            dist = RBCT_GEOM.dist_to_plan(plan, pnt_ar)
            vecShift = dist * vecNorm

            end_point = endPtF - vecShift

            ' Any segment Revit cannot build aborts with False. `profile` is only assigned after
            ' the loop, so it stays untouched.
            Try
                Dim projLine = Autodesk.Revit.DB.Line.CreateBound(beg_point, end_point)
                prjProfile.Append(projLine)

                If (ii = 0) Then
                    newProfile.Add(beg_point)
                End If

                newProfile.Add(end_point)

            Catch ex As Exception

                TryToCorrectVerticalProfile = False
                Exit Function
            End Try

        Next

        profile = prjProfile
        TryToCorrectVerticalProfile = True

    End Function
    ''' <summary>
    ''' Reports whether every segment's start point P1 lies within `ABS_EPS` of the first segment's
    ''' Z, and returns that Z in `zRef`. An empty contour gives True with `zRef` = 0.
    ''' </summary>
    Public Function RM_ContourIsHorizontal(contour As RobotOM.RobotGeoContour, ByRef zRef As Double) As Boolean

        Dim segment As RobotOM.RobotGeoSegment
        Dim epsZ As Double
        Dim i As Integer
        Dim nSegments As Integer

        RM_ContourIsHorizontal = True
        nSegments = contour.Segments.Count

        On Error Resume Next
        zRef = 0.0
        epsZ = ABS_EPS
        For i = 1 To nSegments

            segment = contour.Segments.Get(i)

            If Not segment Is Nothing Then

                ' The first segment fixes the reference height, and every later start point is
                ' compared with it, stopping at the first mismatch.
                If i = 1 Then
                    zRef = segment.P1.Z
                ElseIf Math.Abs(zRef - segment.P1.Z) > epsZ Then
                    RM_ContourIsHorizontal = False
                    Exit For
                End If

            End If

        Next i

    End Function

End Module
