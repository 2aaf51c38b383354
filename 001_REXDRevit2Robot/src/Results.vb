' Copies results from a Robot Structural Analysis model into Revit results packages: analysis
' results (bar forces, displacements and stresses, support reactions and displacements, panel
' forces and stresses) and required reinforcement for members and panels. RES_RM2RS is the entry
' point; it resets the node-coordinate cache rsaNodes and the degree-of-freedom flags, warns once
' about packages left by earlier runs, then calls RES_RM2RSAnalysisResults and/or
' RES_RM2RSReqReinf according to the update options. Both transfers map Robot user numbers to
' ruids and then to Revit element ids, read Robot query row sets into nested dictionaries keyed by
' Revit id values, and write them through a ResultsPackageBuilder. Option Compare Text makes the
' module's string equality tests case-insensitive, including the provider-name match used when
' finding earlier packages.
Option Compare Text

Imports RobotOM
Imports Autodesk.Revit.DB

''' <summary>
''' All fields are module-level and shared by every routine here; RES_RM2RSAnalysisResults reads
''' DOFS through RSA_DOFExists, so it relies on InitDOFS having run first, which RES_RM2RS does
''' before calling it.
''' </summary>
Module Results

    '******************************************************************
    '**** local definitions
    Const T_NODE_COORD_CART_X As Integer = 0
    Const T_NODE_COORD_CART_Y As Integer = 1
    Const T_NODE_COORD_CART_Z As Integer = 2

    ''' <summary>
    ''' Bar internal force and moment ids; the bar query asks for all six, but each value is copied
    ''' into BarPointResults only when RSA_DOFExists reports the matching degree of freedom (forces
    ''' follow UX, UY and UZ, moments follow RX, RY and RZ).
    ''' </summary>
    Const T_FORC_FX As Integer = 165
    Const T_FORC_FY As Integer = 166
    Const T_FORC_FZ As Integer = 167
    Const T_FORC_MX As Integer = 168
    Const T_FORC_MY As Integer = 169
    Const T_FORC_MZ As Integer = 170

    ''' <summary>
    ''' Displacement ids along a bar, copied into BarPointResults.Ux, Uy and Uz under the same
    ''' translational DOF checks as the forces.
    ''' </summary>
    Const T_DISP_ELEM_UX As Integer = 147
    Const T_DISP_ELEM_UY As Integer = 148
    Const T_DISP_ELEM_UZ As Integer = 149

    ''' <summary>
    ''' Node displacement ids read in the first panel pass, one value per FE node because the panel
    ''' query uses nodal averaging.
    ''' </summary>
    Const T_DISP_NODE_UX As Integer = 141
    Const T_DISP_NODE_UY As Integer = 142
    Const T_DISP_NODE_UZ As Integer = 143

    ''' <summary>
    ''' Panel membrane force and moment ids, read in the first panel pass on the middle layer and
    ''' copied without any DOF check.
    ''' </summary>
    Const T_FE_N_XX As Integer = 492
    Const T_FE_N_YY As Integer = 493
    Const T_FE_N_XY As Integer = 494
    Const T_FE_M_XX As Integer = 501
    Const T_FE_M_YY As Integer = 502
    Const T_FE_M_XY As Integer = 503

    Const T_DISP_NODE_RX As Integer = 144
    Const T_DISP_NODE_RY As Integer = 145
    Const T_DISP_NODE_RZ As Integer = 146

    Const T_REAC_FX As Integer = 109
    Const T_REAC_FY As Integer = 110
    Const T_REAC_FZ As Integer = 111
    Const T_REAC_MX As Integer = 112
    Const T_REAC_MY As Integer = 113
    Const T_REAC_MZ As Integer = 114

    ''' <summary>
    ''' Panel shear force ids, read in the first panel pass together with the forces and moments.
    ''' </summary>
    Const T_FE_Q_XX As Integer = 519
    Const T_FE_Q_YY As Integer = 520

    ''' <summary>
    ''' Bar stress ids; Smin, Smax and SFx are copied for every point, while the My and Mz stress
    ''' pairs are copied only when RY or RZ respectively exists.
    ''' </summary>
    Const T_CONT_SMAX As Integer = 171
    Const T_CONT_SMIN As Integer = 172
    Const T_CONT_SFX As Integer = 173
    Const T_CONT_SMAXMY As Integer = 174
    Const T_CONT_SMAXMZ As Integer = 175
    Const T_CONT_SMINMY As Integer = 176
    Const T_CONT_SMINMZ As Integer = 177

    ''' <summary>
    ''' Panel stress ids, read in the second panel pass (layer parameter 6) and written into the
    ''' point objects created by the first pass for the same element, case and node.
    ''' </summary>
    Const T_FE_S_XX As Integer = 483
    Const T_FE_S_YY As Integer = 484
    Const T_FE_S_XY As Integer = 485
    Const T_FE_T_XX As Integer = 510
    Const T_FE_T_YY As Integer = 511

    '----- points number for middle of the bar results
    Const gnPoints As Integer = 11

    Const S_BAR_X As String = "X"

    Const S_NODE_X As String = "X"
    Const S_NODE_Y As String = "Y"
    Const S_NODE_Z As String = "Z"

    '******************************************************************
    ' results data
    '******************************************************************
    Public RES_DateTimeOffset As DateTime
    Public RES_UpdateWithResults As Boolean = False

    ''' <summary>
    ''' Header overrides for the analysis package; SetAnalysisPackageHeader uses the model and
    ''' analysis names only when they are not blank after Trim, otherwise it asks ResultsNoRevit for
    ''' proposed names, and it writes the description as stored.
    ''' </summary>
    Public RES_AnalysisResultsModel As String = ""
    Public RES_AnalysisResultsAnalysis As String = ""
    Public RES_AnalysisResultsDescription As String = ""

    ''' <summary>
    ''' Header overrides for the required-reinforcement package, handled by
    ''' SetRequiredReinforcementPackageHeader with the same blank-means-propose rule.
    ''' </summary>
    Public RES_RequiredReinforcementModel As String = ""
    Public RES_RequiredReinforcementAnalysis As String = ""
    Public RES_RequiredReinforcementDescription As String = ""

    ' FIXED PROBLEM WITH GARBAGE COLLECTION FOR THE ANALYTICAL MODEL RESULTS
    ' REDUCE BUFFER SIZE
    Public RES_REDUCED_BUFFER_SIZE_MB As Integer = 50

    ''' <summary>
    ''' Robot FE node coordinates keyed by node number, in Robot coordinates. RES_RM2RS sets it to
    ''' Nothing before the transfers and clears it after; each transfer creates it when missing and
    ''' BuildRSANodes fills it only while empty, so both transfers of one run share a single
    ''' coordinate query.
    ''' </summary>
    Private rsaNodes As Dictionary(Of Integer, XYZ)
    '******************************************************************
    Private DOFS(6) As Boolean

    '******************************************************************
    '**** code
    '******************************************************************

    '******************************************************************
    ' Transfer od Robot Analysis Results
    '******************************************************************
    Public Function RES_RM2RS() As Boolean
        ' The result is True when at least one transfer wrote a package; a failed analysis
        ' transfer does not stop the reinforcement transfer, because each function catches its own
        ' exceptions.
        RES_RM2RS = False

        ' One timestamp serves both package names and both creation times, so the analysis and
        ' reinforcement packages of one run carry the same time.
        RES_DateTimeOffset = System.DateTime.Now

        ' Dropping the cache makes BuildRSANodes query coordinates again, so node positions from
        ' an earlier run are never reused.
        rsaNodes = Nothing

        ' The existence check runs before whichever transfer comes first; this flag keeps its
        ' warnings from being issued twice when both transfers are enabled.
        Dim CheckExistence As Boolean = False

        ' DOFS must be set from the current structure type before the bar and panel loops consult
        ' RSA_DOFExists.
        InitDOFS()

        If (Revit2Robot.TheUpdateOptions.Reactions = True) Then
            TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResults, 0, True)
            ' Warnings about earlier packages are added before any new package is created, so the
            ' new package of this run is never reported as previous.
            If (CheckExistence = False) Then
                RES_CheckPreviousAnalysisExistence()
                CheckExistence = True
            End If
            If (RES_RM2RSAnalysisResults() = True) Then
                RES_RM2RS = True
            End If
            ' The progress stage is cleared whether the transfer succeeded or not;
            ' RES_RM2RSAnalysisResults turns its failures into warnings and a False result instead
            ' of exceptions.
            TransferEpilog.SetProgressStageEmpty()
        End If

        If (Revit2Robot.TheUpdateOptions.TheoreticalReinforcement = True) Then
            TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResults, 0, True)
            If (CheckExistence = False) Then
                RES_CheckPreviousAnalysisExistence()
                CheckExistence = True
            End If
            ' Reinforcement success alone is enough to make RES_RM2RS return True.
            If (RES_RM2RSReqReinf() = True) Then
                RES_RM2RS = True
            End If
            TransferEpilog.SetProgressStageEmpty()
        End If

        ' The cache may have been filled by either transfer; clearing it here releases the
        ' coordinates once both are done.
        If (rsaNodes IsNot Nothing) Then
            rsaNodes.Clear()
            rsaNodes = Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds a static results package. The whole read is tried up to three times: pass 1 uses the
    ''' default query buffer with local axes, pass 2 caps the buffer at RES_REDUCED_BUFFER_SIZE_MB,
    ''' pass 3 also turns local-axis results off. The first pass that completes leaves the loop; an
    ''' exception in pass 3 reaches the outer Catch, which adds warnings and returns False without
    ''' writing a package.
    ''' </summary>
    Public Function RES_RM2RSAnalysisResults() As Boolean

        RES_RM2RSAnalysisResults = False

        ' Resource prefix plus the run timestamp, so packages of separate runs get distinct names.
        Dim sPackageName As String = (My.Resources.R2R_ResultsPackageName & " " & RES_DateTimeOffset.ToString)
        Try
            ' Results are read only when Available equals -1; any other value adds a warning and
            ' the function returns False.
            If Revit2RobotRSAOnly.TheRobotStructure.Results.Available <> -1 Then
                TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsNotAvailable, -1)
            Else
                '
                Dim ResultsAccess As Autodesk.Revit.DB.ResultsBuilder.ResultsAccess = Nothing
                ' Creation failures are swallowed; a Nothing result skips to the trace in the Else
                ' branch and the function returns False.
                Try
                    ResultsAccess = Autodesk.Revit.DB.ResultsBuilder.ResultsAccess.CreateResultsAccess(RevitUtl.TheRevitDocument)
                Catch ex As Exception
                End Try
                If (ResultsAccess IsNot Nothing) Then

                    If (rsaNodes Is Nothing) Then
                        ' Created only when missing, so a cache filled earlier in the same run is
                        ' kept.
                        rsaNodes = New Dictionary(Of Integer, XYZ)
                    End If

                    ' All Revit load cases; their count also scales the progress estimates of the
                    ' bar, reaction and panel stages.
                    Dim coll As IList(Of Autodesk.Revit.DB.Element) = New Autodesk.Revit.DB.FilteredElementCollector(RevitUtl.TheRevitDocument).OfClass(GetType(Autodesk.Revit.DB.[Structure].LoadCase)).ToElements()
                    Dim sleCases As String = ""

                    ' Despite its name, BuildRSAObjectsMap fills this keyed by Robot user number
                    ' with the ruid as value, so the loops below look it up with the bar or panel
                    ' number taken from each row.
                    Dim mapRuid2UNum As New Dictionary(Of Integer, Integer)
                    ' Start and end node coordinates keyed by ruid, in Robot coordinates; only
                    ' bars get entries, so its count is the number of mapped bars.
                    Dim mapRsaBarBeg As New Dictionary(Of Integer, XYZ)
                    Dim mapRsaBarEnd As New Dictionary(Of Integer, XYZ)
                    ' Keyed by ruid for Robot objects that exist on the object server; every value
                    ' is 0 and only membership is tested, to accept panel rows.
                    Dim mapRsaBarPla As New Dictionary(Of Integer, Double)
                    ' Local coordinate systems keyed by ruid, present only for objects whose local
                    ' x direction is defined locally.
                    Dim mapRsaBarLcs As New Dictionary(Of Integer, Transform)
                    BuildRSAObjectsMap(mapRuid2UNum, mapRsaBarBeg, mapRsaBarEnd, mapRsaBarPla, mapRsaBarLcs)

                    Dim mapRsa2Cas As New Dictionary(Of Integer, ElementId)
                    ' Fills the Robot case number to Revit case id map and the space-separated
                    ' case list that the bar and panel queries use as their case selection.
                    BuildLoadCaseMap(coll, mapRsa2Cas, sleCases)

                    Dim iLoadCasesNumber As Integer = mapRsa2Cas.Count

                    ' resBars holds reactions as NodeResults per footing element and case, resSurf
                    ' holds panel points per element, case and FE node, resBarBars holds ordered
                    ' point lists per bar element and case; all outer keys are Revit element id
                    ' values and inner keys Revit case id values.
                    Dim resBars As Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.NodeResults)) = Nothing
                    Dim resSurf As Dictionary(Of Long, Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults))) = Nothing
                    Dim resBarBars As Dictionary(Of Long, Dictionary(Of Long, List(Of ResultsBuilder.Storage.BarPointResults))) = Nothing
                    Dim mapRSTId2BarLcs As Dictionary(Of Integer, Transform) = Nothing
                    ' Retry loop; each pass starts from empty containers, so rows collected by a
                    ' failed pass never reach the package.
                    For i As Integer = 1 To 3 Step 1
                        Dim bCalculatePlate As Boolean = True
                        ' Only the third pass turns off local-axis results, for both the bar query
                        ' and the panel queries.
                        If (i = 3) Then
                            bCalculatePlate = False
                        End If
                        '
                        If (resBars IsNot Nothing) Then
                            ' Clearing before replacing drops the partial data of a failed pass;
                            ' the new dictionaries below are what the writing stage reads.
                            resBars.Clear()
                        End If
                        resBars = New Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.NodeResults))
                        If (resSurf IsNot Nothing) Then
                            resSurf.Clear()
                        End If
                        resSurf = New Dictionary(Of Long, Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults)))
                        If (resBarBars IsNot Nothing) Then
                            resBarBars.Clear()
                        End If
                        resBarBars = New Dictionary(Of Long, Dictionary(Of Long, List(Of ResultsBuilder.Storage.BarPointResults)))
                        If (mapRSTId2BarLcs IsNot Nothing) Then
                            mapRSTId2BarLcs.Clear()
                        End If
                        ' The LCS map is rebuilt per pass because it is filled from the first
                        ' panel row of each element, which the panel loop of this pass reads
                        ' again.
                        mapRSTId2BarLcs = New Dictionary(Of Integer, Transform)
                        '
                        Dim ipt As Integer = 0

                        ' Everything from the bar query through the panel queries belongs to one
                        ' pass; any exception anywhere in it moves to the next pass.
                        Try
                            '-- bars
                            If (mapRsaBarBeg.Count > 0) Then
                                ' Bars are queried only when at least one mapped bar exists; the
                                ' progress total assumes one step per case and bar, an estimate
                                ' since each bar yields several rows.
                                TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResultsBars, 0, True)
                                Progress.ProgressSteps = coll.Count * mapRsaBarBeg.Count
                                ipt = 0
                                '
                                Dim params As RobotResultQueryParams = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_RESULT_QUERY_PARAMS)
                                ' Sixteen ids at 1-based positions; row values are later fetched
                                ' by id through SetResultValue, so their order here does not
                                ' matter.
                                params.ResultIds.SetSize(16)
                                params.ResultIds.Set(1, T_FORC_MX)
                                params.ResultIds.Set(2, T_FORC_MY)
                                params.ResultIds.Set(3, T_FORC_MZ)
                                params.ResultIds.Set(4, T_FORC_FX)
                                params.ResultIds.Set(5, T_FORC_FY)
                                params.ResultIds.Set(6, T_FORC_FZ)
                                params.ResultIds.Set(7, T_DISP_ELEM_UX)
                                params.ResultIds.Set(8, T_DISP_ELEM_UY)
                                params.ResultIds.Set(9, T_DISP_ELEM_UZ)
                                params.ResultIds.Set(10, T_CONT_SMAX)
                                params.ResultIds.Set(11, T_CONT_SMIN)
                                params.ResultIds.Set(12, T_CONT_SFX)
                                params.ResultIds.Set(13, T_CONT_SMAXMY)
                                params.ResultIds.Set(14, T_CONT_SMAXMZ)
                                params.ResultIds.Set(15, T_CONT_SMINMY)
                                params.ResultIds.Set(16, T_CONT_SMINMZ)
                                '
                                params.SetParam(IRobotResultParamType.I_RPT_RESULTS_LOCAL_AXES, bCalculatePlate)
                                ' Passes 2 and 3 cap the query buffer; with the default of 50 the
                                ' cap is 50 * 1000000 = 50,000,000.
                                If i > 1 Then
                                    params.SetParam(IRobotResultParamType.I_RPT_MAX_BUFFER_SIZE, RES_REDUCED_BUFFER_SIZE_MB * 1000000)
                                End If
                                ' Each bar is divided into gnPoints result points with point
                                ' coordinates returned; the inner loop below expects the points of
                                ' one bar and case as gnPoints consecutive rows.
                                params.SetParam(IRobotResultParamType.I_RPT_BAR_DIV_COUNT, gnPoints)
                                params.SetParam(IRobotResultParamType.I_RPT_RESULT_POINT_COORDINATES, 1)
                                params.SetParam(IRobotResultParamType.I_RPT_BAR_EXTREMUM_TYPE, 1)
                                '
                                Dim sels As RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(IRobotObjectType.I_OT_CASE)
                                ' Restricts the query to the Robot cases mapped to Revit cases;
                                ' for example the text " 1 4" selects cases 1 and 4.
                                sels.FromText(sleCases)
                                ' Without a case selection the query would return cases that have
                                ' no Revit counterpart; such rows are skipped anyway by the
                                ' mapRsa2Cas test below.
                                params.Selection.Set(IRobotObjectType.I_OT_CASE, sels)
                                '
                                Dim rowset As New RobotResultRowSet
                                ' Starting with MORE_AVAILABLE makes the loop call Query at least
                                ' once; Query fills the row set in chunks until it reports DONE.
                                Dim status As IRobotResultQueryReturnType = IRobotResultQueryReturnType.I_RQRT_MORE_AVAILABLE
                                Dim row As IRobotResultRow = Nothing
                                Do While (status <> IRobotResultQueryReturnType.I_RQRT_DONE)
                                    status = Revit2RobotRSAOnly.TheRobotStructure.Results.Query(params, rowset)
                                    ' Each chunk is walked from its first row; res also bounds the
                                    ' inner point loop, so running out of rows ends both.
                                    Dim res As Boolean = rowset.MoveFirst
                                    Do While (res = True)
                                        row = rowset.CurrentRow
                                        '
                                        '-- row data
                                        Dim rowAtomId As Integer = row.GetParam(IRobotResultParamType.I_RPT_BAR)
                                        ' A bar outside the Robot selection becomes 0, which is
                                        ' never a key of mapRuid2UNum because only positive user
                                        ' numbers are added, so such rows end in the not-found
                                        ' trace.
                                        FilterOutUnselectedRSAElement(rowAtomId)
                                        If (mapRuid2UNum.ContainsKey(rowAtomId) = True) Then
                                            Dim rowRuid As Integer = mapRuid2UNum.Item(rowAtomId)
                                            ' The invalid id value means the ruid maps to no Revit
                                            ' element, directly or through a super-element.
                                            Dim RSTIdValue As Integer = GetRSTIdValue4Ruid(rowRuid)
                                            ' Rows whose element cannot be resolved are traced and
                                            ' skipped, but the row still counts for progress.
                                            If (RSTIdValue <> ElementId.InvalidElementId.Value) Then

                                                If (Not resBarBars.ContainsKey(RSTIdValue)) Then
                                                    ' The element entry is created even if the case
                                                    ' check below then rejects the row.
                                                    resBarBars.Add(RSTIdValue, New Dictionary(Of Long, List(Of ResultsBuilder.Storage.BarPointResults)))
                                                End If
                                                '
                                                Dim id_lcase_rsa As Integer = row.GetParam(IRobotResultParamType.I_RPT_LOAD_CASE)
                                                ' Rows for Robot cases with no Revit counterpart are
                                                ' ignored.
                                                If (mapRsa2Cas.ContainsKey(id_lcase_rsa) = True) Then
                                                    ' Inner dictionaries are keyed by the case id value,
                                                    ' not the ElementId object.
                                                    If Not resBarBars.Item(RSTIdValue).ContainsKey(mapRsa2Cas.Item(id_lcase_rsa).Value) Then
                                                        resBarBars.Item(RSTIdValue).Add(mapRsa2Cas.Item(id_lcase_rsa).Value, New List(Of ResultsBuilder.Storage.BarPointResults))
                                                    End If
                                                    '-- see if there are <ia>'s point(s) results
                                                    Dim xyz1 As XYZ = mapRsaBarBeg.Item(rowRuid)
                                                    ' Straight distance between the Robot end nodes,
                                                    ' used to check point positions and to convert
                                                    ' distances; a bar with a missing end node measures
                                                    ' from XYZ.Zero.
                                                    Dim xyz2 As XYZ = mapRsaBarEnd.Item(rowRuid)
                                                    Dim xyzDist As Double = xyz2.DistanceTo(xyz1)

                                                    Dim startParam As Double = 0
                                                    Dim endParam As Double = 0
                                                    Dim isReversedColumn As Boolean = False
                                                    ' Sets isReversedColumn from the Revit element, and
                                                    ' may set the curve parameter range; the returned
                                                    ' flag selects the parametric branches below.
                                                    Dim bIsCurveParam As Boolean = CalcCurveParams(RSTIdValue, xyz1, xyz2, startParam, endParam, isReversedColumn)

                                                    Dim j As Integer = 0
                                                    ' Consumes up to gnPoints consecutive rows for this
                                                    ' bar and case, one BarPointResults per row.
                                                    Do While (j < gnPoints And res)
                                                        Dim xyzPoint() As Double = row.GetParam(IRobotResultParamType.I_RPT_RESULT_POINT_COORDINATES)
                                                        ' Point coordinates come back as an array; the first
                                                        ' three entries are X, Y and Z in Robot coordinates,
                                                        ' like the end nodes.
                                                        Dim xyzOff As XYZ = New XYZ(xyzPoint(0), xyzPoint(1), xyzPoint(2))
                                                        '
                                                        Dim dist As Double = xyzOff.DistanceTo(xyz1)
                                                        ' Position is the straight distance from the Robot
                                                        ' start node; a point beyond the bar length is
                                                        ' traced but still stored.
                                                        If (dist > xyzDist) Then
                                                            Trace.TraceError("Bar " & rowAtomId.ToString & " result position outside bar end!")
                                                        End If
                                                        Dim parOff As Double = 0
                                                        If (bIsCurveParam = True) Then
                                                            ' Maps a length to the curve's parameter range, e.g.
                                                            ' dist 1.5 on a bar 3 long with parameters 2 to 4
                                                            ' gives 1.5 * 2 / 3 = 1, plus offset 2, so 3.
                                                            dist = dist * (endParam - startParam) / xyzDist 'param dist, not geom
                                                            parOff = startParam
                                                        End If
                                                        ' A reversed column is measured from the other end,
                                                        ' e.g. on a bar 3 long a point 1 from the Robot
                                                        ' start is stored at 2.
                                                        If (isReversedColumn = True) Then
                                                            If (bIsCurveParam = True) Then
                                                                dist = endParam - dist
                                                            Else
                                                                dist = xyzDist - dist
                                                            End If
                                                        End If
                                                        ' The position passed in is parOff + dist; in the
                                                        ' straight case parOff is 0, so it is a plain length
                                                        ' from the Revit element's start.
                                                        Dim resRevit As ResultsBuilder.Storage.BarPointResults = New ResultsBuilder.Storage.BarPointResults(parOff + dist)

                                                        ' Values are copied only for degrees of freedom that
                                                        ' exist; e.g. a 2D frame (UX, UZ, RY) gets Fx, Fz,
                                                        ' My, Ux and Uz, plus Smin, Smax, SFx and the My
                                                        ' stress pair.
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_RX) = True Then
                                                            SetResultValue(resRevit.Mx, row, T_FORC_MX)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_RY) = True Then
                                                            SetResultValue(resRevit.My, row, T_FORC_MY)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_RZ) = True Then
                                                            SetResultValue(resRevit.Mz, row, T_FORC_MZ)
                                                        End If

                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UX) = True Then
                                                            SetResultValue(resRevit.Fx, row, T_FORC_FX)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UY) = True Then
                                                            SetResultValue(resRevit.Fy, row, T_FORC_FY)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UZ) = True Then
                                                            SetResultValue(resRevit.Fz, row, T_FORC_FZ)
                                                        End If

                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UX) = True Then
                                                            SetResultValue(resRevit.Ux, row, T_DISP_ELEM_UX)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UY) = True Then
                                                            SetResultValue(resRevit.Uy, row, T_DISP_ELEM_UY)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UZ) = True Then
                                                            SetResultValue(resRevit.Uz, row, T_DISP_ELEM_UZ)
                                                        End If

                                                        ' These three stresses are copied without any DOF
                                                        ' check.
                                                        SetResultValue(resRevit.Smin, row, T_CONT_SMIN)
                                                        SetResultValue(resRevit.Smax, row, T_CONT_SMAX)
                                                        SetResultValue(resRevit.SFx, row, T_CONT_SFX)
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_RY) = True Then
                                                            SetResultValue(resRevit.SminMy, row, T_CONT_SMINMY)
                                                            SetResultValue(resRevit.SmaxMy, row, T_CONT_SMAXMY)
                                                        End If
                                                        If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_RZ) = True Then
                                                            SetResultValue(resRevit.SminMz, row, T_CONT_SMINMZ)
                                                            SetResultValue(resRevit.SmaxMz, row, T_CONT_SMAXMZ)
                                                        End If
                                                        '
                                                        resBarBars.Item(RSTIdValue).Item(mapRsa2Cas.Item(id_lcase_rsa).Value).Add(resRevit)
                                                        ' The last point does not advance the row set,
                                                        ' because the MoveNext at the end of the outer loop
                                                        ' does; advancing here too would skip the next bar's
                                                        ' first row.
                                                        If (j + 1 < gnPoints) Then
                                                            res = rowset.MoveNext()
                                                        End If
                                                        j += 1
                                                    Loop
                                                    ' Reversed positions come out descending, so the
                                                    ' whole case list is reversed to keep positions
                                                    ' ascending along the Revit element, e.g. 3, 2.7,
                                                    ' ..., 0 becomes 0, ..., 2.7, 3.
                                                    If (isReversedColumn = True) Then
                                                        resBarBars.Item(RSTIdValue).Item(mapRsa2Cas.Item(id_lcase_rsa).Value).Reverse()
                                                    End If
                                                End If
                                            Else
                                                ' The ruid was mapped but resolves to the invalid
                                                ' id; the row is skipped.
                                                Trace.TraceError("Bar ruid " & rowRuid.ToString & " RST element not found!")
                                            End If
                                        Else
                                            Trace.TraceError("Bar no. " & rowAtomId.ToString & " not found!")
                                        End If
                                        ' Progress advances once per outer row whether the row was
                                        ' stored or skipped.
                                        ipt += 1
                                        TransferEpilog.ProgressStep()
                                        res = rowset.MoveNext()
                                    Loop
                                Loop
                            End If
                            '--- END BARS 

                            '-- reactions same as barbar points
                            TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResultsReactions, 0, True)

                            ' Reactions and displacements are read per supported node and per
                            ' mapped case directly from the node servers rather than through a row
                            ' query.
                            Dim nodRea As IRobotReactionServer = Revit2RobotRSAOnly.TheRobotStructure.Results.Nodes.Reactions
                            Dim nodDisp As IRobotNodeDisplacementServer = Revit2RobotRSAOnly.TheRobotStructure.Results.Nodes.Displacements
                            ' Predefined selection of supported nodes; with none, no reactions are
                            ' recorded and resBars stays empty.
                            Dim selNods As RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.CreatePredefined(IRobotPredefinedSelection.I_PS_NODE_SUPPORTED)
                            Dim iNodesNumber As Integer = selNods.Count
                            If (iNodesNumber > 0) Then
                                Progress.ProgressSteps = coll.Count * iNodesNumber
                                ipt = 0
                                For i2 As Integer = 1 To iNodesNumber
                                    ' selNods holds node numbers at 1-based positions; each is
                                    ' fetched from the node server to get the RobotNode.
                                    Dim nod As RobotNode = Revit2Robot.m_NodServ.Get(selNods.Get(i2))
                                    Dim userNum As Integer = nod.Number
                                    ' A node outside the Robot node selection becomes 0 and is
                                    ' skipped by the test below.
                                    FilterOutUnselectedRSANode(userNum)
                                    If (userNum > 0) Then
                                        ' Each supported node is tied to a Revit footing; a node
                                        ' without one gives the invalid id, and in
                                        ' CurrentRevitSelection mode so does a footing outside the
                                        ' Revit filter.
                                        Dim RSTIdValue As Integer = Revit2Robot.FindFooting4RSANode(nod).Value
                                        FilterOutUnselectedRSTElement(RSTIdValue)
                                        If (RSTIdValue <> ElementId.InvalidElementId.Value) Then
                                            ' Only the first supported node found for a footing is
                                            ' recorded; later nodes mapped to the same footing are
                                            ' ignored.
                                            If (Not resBars.ContainsKey(RSTIdValue)) Then
                                                resBars.Add(RSTIdValue, New Dictionary(Of Long, ResultsBuilder.NodeResults))
                                                For Each dicPair As KeyValuePair(Of Integer, Autodesk.Revit.DB.ElementId) In mapRsa2Cas
                                                    ' The case is looked up by its Robot number from
                                                    ' mapRsa2Cas, so every footing gets one NodeResults
                                                    ' for each mapped case.
                                                    Dim lCase As IRobotCase = Revit2Robot.m_CasServ.Get(dicPair.Key)
                                                    Dim nodeResPoint As ResultsBuilder.NodeResults = New ResultsBuilder.NodeResults()
                                                    ' Both servers are indexed by node number and case
                                                    ' number; the reaction and displacement data fill
                                                    ' one NodeResults together.
                                                    Dim nodeRes As IRobotReactionData = nodRea.Value(nod.Number, lCase.Number)
                                                    Dim nodeDisp As IRobotDisplacementData = nodDisp.Value(nod.Number, lCase.Number)
                                                    '
                                                    nodeResPoint.Fx = nodeRes.FX
                                                    nodeResPoint.Fy = nodeRes.FY
                                                    nodeResPoint.Fz = nodeRes.FZ
                                                    nodeResPoint.Mx = nodeRes.MX
                                                    nodeResPoint.My = nodeRes.MY
                                                    nodeResPoint.Mz = nodeRes.MZ
                                                    '
                                                    nodeResPoint.Ux = nodeDisp.UX
                                                    nodeResPoint.Uy = nodeDisp.UY
                                                    nodeResPoint.Uz = nodeDisp.UZ
                                                    nodeResPoint.Rx = nodeDisp.RX
                                                    nodeResPoint.Ry = nodeDisp.RY
                                                    nodeResPoint.Rz = nodeDisp.RZ
                                                    '
                                                    resBars.Item(RSTIdValue).Add(dicPair.Value.Value, nodeResPoint)
                                                    '
                                                    ipt += 1
                                                    ' Progress here advances per node and case, matching
                                                    ' the estimate of coll.Count times the number of
                                                    ' supported nodes.
                                                    TransferEpilog.ProgressStep()
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            '-- surfaces
                            TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResultsSurfaces, 0, True)
                            ' Fills rsaNodes if it is still empty; panel rows carry only node
                            ' numbers, and their coordinates are taken from this cache.
                            BuildRSANodes()
                            '
                            Dim RSTCalcMode As Boolean = True
                            ' With RSTCalcMode True the panels are read in two passes:
                            ' displacements, forces, moments and shear on the middle layer first,
                            ' then stresses on another layer written into the same point objects.
                            Dim RSACalcModeIters As Integer = 2
                            If (RSTCalcMode = False) Then
                                RSACalcModeIters = 1
                            End If
                            ' Estimate of one step per case, FE node and pass.
                            Progress.ProgressSteps = coll.Count * rsaNodes.Count * RSACalcModeIters
                            ipt = 0
                            '
                            For i3 As Integer = 1 To RSACalcModeIters Step 1
                                ' Fresh query parameters per pass, since the two passes ask for
                                ' different ids and layers.
                                Dim paramsP As RobotResultQueryParams = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_RESULT_QUERY_PARAMS)
                                If (i3 = 1) Then
                                    If (RSTCalcMode = True) Then
                                        ' gnPoints is 11, matching the eleven ids set at positions
                                        ' 1 to 11 in this pass.
                                        paramsP.ResultIds.SetSize(gnPoints)
                                    Else
                                        paramsP.ResultIds.SetSize(16)
                                    End If
                                    paramsP.ResultIds.Set(1, T_DISP_NODE_UX)
                                    paramsP.ResultIds.Set(2, T_DISP_NODE_UY)
                                    paramsP.ResultIds.Set(3, T_DISP_NODE_UZ)
                                    paramsP.ResultIds.Set(4, T_FE_N_XX)
                                    paramsP.ResultIds.Set(5, T_FE_N_YY)
                                    paramsP.ResultIds.Set(6, T_FE_N_XY)
                                    paramsP.ResultIds.Set(7, T_FE_M_XX)
                                    paramsP.ResultIds.Set(8, T_FE_M_YY)
                                    paramsP.ResultIds.Set(9, T_FE_M_XY)
                                    paramsP.ResultIds.Set(10, T_FE_Q_XX)
                                    paramsP.ResultIds.Set(11, T_FE_Q_YY)

                                    If (RSTCalcMode = False) Then
                                        paramsP.ResultIds.Set(12, T_FE_S_XX)
                                        paramsP.ResultIds.Set(13, T_FE_S_YY)
                                        paramsP.ResultIds.Set(14, T_FE_S_XY)
                                        paramsP.ResultIds.Set(15, T_FE_T_XX)
                                        paramsP.ResultIds.Set(16, T_FE_T_YY)
                                    End If
                                    ' Forces, moments and shear are requested for the middle
                                    ' layer.
                                    paramsP.SetParam(IRobotResultParamType.I_RPT_LAYER, IRobotFeLayerType.I_FLT_MIDDLE)
                                Else
                                    paramsP.ResultIds.SetSize(5)
                                    paramsP.ResultIds.Set(1, T_FE_S_XX)
                                    paramsP.ResultIds.Set(2, T_FE_S_YY)
                                    paramsP.ResultIds.Set(3, T_FE_S_XY)
                                    paramsP.ResultIds.Set(4, T_FE_T_XX)
                                    paramsP.ResultIds.Set(5, T_FE_T_YY)
                                    ' The stress pass reads the five stress ids for layer value 6
                                    ' only.
                                    paramsP.SetParam(IRobotResultParamType.I_RPT_LAYER, 6)
                                End If
                                '
                                paramsP.SetParam(IRobotResultParamType.I_RPT_RESULTS_LOCAL_AXES, bCalculatePlate)
                                ' The buffer cap and local-axis flag follow the retry pass i, as
                                ' for the bar query.
                                If i > 1 Then
                                    paramsP.SetParam(IRobotResultParamType.I_RPT_MAX_BUFFER_SIZE, RES_REDUCED_BUFFER_SIZE_MB * 1000000)
                                End If
                                ' Nodal averaging gives one value per FE node, which lets the node
                                ' number identify a point within an element and case.
                                paramsP.SetParam(IRobotResultParamType.I_RPT_SMOOTHING, IRobotFeResultSmoothing.I_FRS_NODAL_AVE)
                                Dim arPoint(3) As Double
                                arPoint(0) = 0
                                arPoint(1) = 0
                                arPoint(2) = 0
                                ' The results x direction is defined by the global direction type,
                                ' with a zero vector passed alongside.
                                paramsP.SetParam(IRobotResultParamType.I_RPT_DIR_X, arPoint)
                                paramsP.SetParam(IRobotResultParamType.I_RPT_DIR_X_DEFTYPE, IRobotObjLocalXDirDefinitionType.I_OLXDDT_GLOBAL_DIR)
                                '
                                Dim selsP As RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(IRobotObjectType.I_OT_CASE)
                                ' Same case selection text as the bar query.
                                selsP.FromText(sleCases)
                                paramsP.Selection.Set(IRobotObjectType.I_OT_CASE, selsP)
                                '
                                Dim rowsetP As New RobotResultRowSet
                                Dim statusP As IRobotResultQueryReturnType = IRobotResultQueryReturnType.I_RQRT_MORE_AVAILABLE
                                Dim rowP As IRobotResultRow = Nothing
                                Dim lastpanel As Integer = -1
                                Do While (statusP <> IRobotResultQueryReturnType.I_RQRT_DONE)
                                    ' Same chunked reading as for bars: Query is repeated until
                                    ' DONE and each chunk is walked from its first row.
                                    statusP = Revit2RobotRSAOnly.TheRobotStructure.Results.Query(paramsP, rowsetP)
                                    Dim resP As Boolean = rowsetP.MoveFirst
                                    Do While (resP = True)
                                        rowP = rowsetP.CurrentRow
                                        '-- row data
                                        Dim rowAtomId As Integer = rowP.GetParam(IRobotResultParamType.I_RPT_PANEL)
                                        ' Panel rows use the panel number as atom, resolved
                                        ' through the same user-number map as bars; filtered
                                        ' panels become 0 and are skipped.
                                        FilterOutUnselectedRSAElement(rowAtomId)
                                        If (mapRuid2UNum.ContainsKey(rowAtomId) = True) Then
                                            Dim rowRuid As Integer = mapRuid2UNum.Item(rowAtomId)
                                            Dim RSTIdValue As Integer = GetRSTIdValue4Ruid(rowRuid)
                                            If (RSTIdValue <> ElementId.InvalidElementId.Value) Then
                                                ' The first row of an element creates its case-keyed
                                                ' dictionary.
                                                If (Not resSurf.ContainsKey(RSTIdValue)) Then
                                                    resSurf.Add(RSTIdValue, New Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults)))
                                                    ' The first row of each element records the
                                                    ' element's local coordinate system for writing,
                                                    ' when its x direction is defined locally.
                                                    If mapRsaBarLcs.ContainsKey(rowRuid) Then mapRSTId2BarLcs.Add(RSTIdValue, mapRsaBarLcs.Item(rowRuid))
                                                End If
                                                '
                                                Dim rowNodeIdRSA As Integer = rowP.GetParam(IRobotResultParamType.I_RPT_NODE)
                                                ' Only numbers mapped as Robot objects pass, so a
                                                ' bar number in a panel row is skipped.
                                                If (mapRsaBarPla.ContainsKey(rowRuid) = True) Then
                                                    If (rowAtomId <> lastpanel) Then
                                                        lastpanel = rowAtomId
                                                    End If
                                                    Dim id_lcase_rsa As Integer = rowP.GetParam(IRobotResultParamType.I_RPT_LOAD_CASE)
                                                    If (mapRsa2Cas.ContainsKey(id_lcase_rsa) = True) Then
                                                        ' The case dictionary maps FE node numbers to point
                                                        ' results.
                                                        If (Not resSurf.Item(RSTIdValue).ContainsKey(mapRsa2Cas.Item(id_lcase_rsa).Value)) Then
                                                            resSurf.Item(RSTIdValue).Add(mapRsa2Cas.Item(id_lcase_rsa).Value, New Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults))
                                                        End If
                                                        '
                                                        Dim onePoint As ResultsBuilder.Storage.SurfacePointResults = Nothing
                                                        ' Tells whether the point came from the first pass;
                                                        ' such points are updated in place and not added
                                                        ' again.
                                                        Dim POINT_RES_SET As Boolean = False
                                                        ' In the stress pass the point is expected to exist
                                                        ' already for the same element, case and node.
                                                        If (i3 = 2) Then
                                                            If (resSurf.Item(RSTIdValue).Item(mapRsa2Cas.Item(id_lcase_rsa).Value).ContainsKey(rowNodeIdRSA)) Then
                                                                onePoint = resSurf.Item(RSTIdValue).Item(mapRsa2Cas.Item(id_lcase_rsa).Value).Item(rowNodeIdRSA)
                                                                POINT_RES_SET = True
                                                            Else
                                                                ' If the first pass had no such point, a new one is
                                                                ' created and added below with only stresses set.
                                                                Trace.TraceWarning("Unique point for stresses??")
                                                            End If
                                                        End If
                                                        If (POINT_RES_SET = False) Then
                                                            '-- since the nodes are more (take more time to read the results) just pass along the fe nodes and reuse the previously created in RST
                                                            Dim xyzRSA As New XYZ(rsaNodes.Item(rowNodeIdRSA).X, rsaNodes.Item(rowNodeIdRSA).Y, rsaNodes.Item(rowNodeIdRSA).Z)
                                                            xyzRSA = clTransform.Instance.PointRSA2RST(xyzRSA)
                                                            ' Robot coordinates are moved into Revit space by
                                                            ' clTransform, then multiplied by 0.3048 (feet to
                                                            ' metres), matching the Metric package.
                                                            onePoint = New ResultsBuilder.Storage.SurfacePointResults(xyzRSA.X * 0.3048, xyzRSA.Y * 0.3048, xyzRSA.Z * 0.3048)
                                                        End If
                                                        '
                                                        If (i3 = 1) Then
                                                            ' First-pass values: displacements only for existing
                                                            ' translational DOFs, then forces, moments and shear
                                                            ' unconditionally.
                                                            If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UX) = True Then
                                                                SetResultValue(onePoint.UX, rowP, T_DISP_NODE_UX)
                                                            End If
                                                            If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UY) = True Then
                                                                SetResultValue(onePoint.UY, rowP, T_DISP_NODE_UY)
                                                            End If
                                                            If RSA_DOFExists(IRobotDegreeOfFreedom.I_DOF_UZ) = True Then
                                                                SetResultValue(onePoint.UZ, rowP, T_DISP_NODE_UZ)
                                                            End If
                                                            '
                                                            SetResultValue(onePoint.Fxx, rowP, T_FE_N_XX)
                                                            SetResultValue(onePoint.Fyy, rowP, T_FE_N_YY)
                                                            SetResultValue(onePoint.Fxy, rowP, T_FE_N_XY)
                                                            SetResultValue(onePoint.Mxx, rowP, T_FE_M_XX)
                                                            SetResultValue(onePoint.Myy, rowP, T_FE_M_YY)
                                                            SetResultValue(onePoint.Mxy, rowP, T_FE_M_XY)
                                                            SetResultValue(onePoint.Qxx, rowP, T_FE_Q_XX)
                                                            SetResultValue(onePoint.Qyy, rowP, T_FE_Q_YY)
                                                        End If
                                                        ' And binds tighter than Or, so stresses are copied
                                                        ' in every pass when RSTCalcMode is False and only
                                                        ' in the second pass when it is True.
                                                        If (RSTCalcMode = False Or RSTCalcMode = True And i3 = 2) Then
                                                            SetResultValue(onePoint.Sxx, rowP, T_FE_S_XX)
                                                            SetResultValue(onePoint.Syy, rowP, T_FE_S_YY)
                                                            SetResultValue(onePoint.Sxy, rowP, T_FE_S_XY)
                                                            SetResultValue(onePoint.Txx, rowP, T_FE_T_XX)
                                                            SetResultValue(onePoint.Tyy, rowP, T_FE_T_YY)
                                                        End If
                                                        '
                                                        If (POINT_RES_SET = False) Then
                                                            ' Only new points are added; a point updated in the
                                                            ' stress pass is already in the dictionary.
                                                            resSurf.Item(RSTIdValue).Item(mapRsa2Cas.Item(id_lcase_rsa).Value).Add(rowNodeIdRSA, onePoint)
                                                        End If
                                                        '
                                                    End If
                                                End If
                                            Else
                                                Trace.TraceError("Panel no. " & rowAtomId.ToString & " not found!")
                                            End If
                                        End If

                                        ' Progress advances for every panel row, including rows
                                        ' that were skipped.
                                        ipt += 1
                                        TransferEpilog.ProgressStep()
                                        resP = rowsetP.MoveNext()
                                    Loop
                                Loop
                                '
                            Next
                            '
                            Exit For
                        Catch Ex As Exception

                            ' Passes 1 and 2 only trace the failure and let the loop retry; pass 3
                            ' rethrows to the outer Catch.
                            If (i >= 3) Then
                                Throw Ex
                            Else
                                Trace.TraceError("RSA Results Access Method #" & i.ToString & " failed.")
                            End If

                        End Try
                    Next
                    '
                    ' create the results package
                    TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResultsPackage, 0, True)
                    ' Four steps: surfaces, bars, nodes and the finish.
                    Const WRITE_TO_DB_ESTIMATED_STEPS As Integer = 4
                    Progress.ProgressSteps = WRITE_TO_DB_ESTIMATED_STEPS '-- estimated
                    ' Regression hooks bracket package creation except in the SMX epilog.
                    If (TransferEpilog.IsEpilog4SMX() = False) Then
                        Revit2Robot.TheRegressionTest.BeforeResultsPackageCreation()
                    End If
                    ' A new Guid per run, so each transfer creates a separate package; earlier
                    ' ones are removed only through RES_ErasePreviousAnalysisResults.
                    Dim writeToResultsPackage As ResultsBuilder.Storage.ResultsPackageBuilder = ResultsAccess.CreateResultsPackage(System.Guid.NewGuid(), sPackageName, ResultsBuilder.UnitsSystem.Metric, ResultsBuilder.ResultsPackageTypes.Static)
                    SetAnalysisPackageHeader(writeToResultsPackage, RES_DateTimeOffset)
                    '
                    '-- surface results
                    Dim listOf_SurfacePointResults As List(Of ResultsBuilder.Storage.SurfacePointResults) = New List(Of ResultsBuilder.Storage.SurfacePointResults)
                    ' One SurfaceResults per element and case, built from that case's points in
                    ' dictionary order.
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults))) In resSurf
                        ' Identity unless the panel had a locally defined x direction, recorded at
                        ' its first row.
                        Dim transf As Transform = Transform.Identity
                        If (mapRSTId2BarLcs.ContainsKey(valP.Key)) Then
                            transf = mapRSTId2BarLcs.Item(valP.Key)
                        End If
                        For Each valC As KeyValuePair(Of Long, Dictionary(Of Long, ResultsBuilder.Storage.SurfacePointResults)) In resSurf.Item(valP.Key)
                            ' One list object is refilled for each element and case before
                            ' building its SurfaceResults.
                            listOf_SurfacePointResults.Clear()
                            For Each val As KeyValuePair(Of Long, ResultsBuilder.Storage.SurfacePointResults) In valC.Value
                                listOf_SurfacePointResults.Add(val.Value)
                            Next
                            '
                            Dim sr As ResultsBuilder.Storage.SurfaceResults = New ResultsBuilder.Storage.SurfaceResults(listOf_SurfacePointResults, transf)
                            ' Dictionary keys are id values and are turned back into ElementIds
                            ' for the builder.
                            Dim origin As ElementId = New ElementId(valP.Key)
                            Dim caseId As ElementId = New ElementId(valC.Key)
                            writeToResultsPackage.SetSurfaceResults(origin, caseId, sr)
                        Next
                    Next
                    listOf_SurfacePointResults.Clear()
                    listOf_SurfacePointResults = Nothing
                    TransferEpilog.ProgressStep()
                    '
                    '-- single bar results
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, List(Of ResultsBuilder.Storage.BarPointResults))) In resBarBars
                        ' One BarResultsByPoints per bar element and case, from the point list
                        ' ordered by position.
                        For Each valC As KeyValuePair(Of Long, List(Of ResultsBuilder.Storage.BarPointResults)) In resBarBars(valP.Key)
                            writeToResultsPackage.SetBarResults(New ElementId(valP.Key), New ElementId(valC.Key), New ResultsBuilder.Storage.BarResultsByPoints(valC.Value))
                        Next
                    Next
                    TransferEpilog.ProgressStep()
                    '
                    ' nodal results
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, ResultsBuilder.NodeResults)) In resBars
                        For Each valC As KeyValuePair(Of Long, ResultsBuilder.NodeResults) In resBars(valP.Key)
                            ' One NodeResults per footing and case.
                            writeToResultsPackage.SetNodeResults(New ElementId(valP.Key), New ElementId(valC.Key), valC.Value)
                        Next
                    Next
                    TransferEpilog.ProgressStep()
                    '
                    writeToResultsPackage.Finish()
                    ' The after-creation hook runs only once Finish has returned, and only outside
                    ' the SMX epilog.
                    If (TransferEpilog.IsEpilog4SMX() = False) Then
                        Revit2Robot.TheRegressionTest.AfterResultsPackageCreation()
                    End If
                    ' True is set only after Finish, so any exception while writing leaves the
                    ' result False.
                    RES_RM2RSAnalysisResults = True
                    TransferEpilog.ProgressStep()
                    '
                    ResultsAccess = Nothing
                    '
                Else
                    Trace.TraceError("ResAccess not created")
                End If
            End If
        Catch Ex As Exception
            '
            Trace.TraceError("Results transfer exception message: " & Ex.Message)
            '
            If Not String.IsNullOrWhiteSpace(Ex.Message) Then
                TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsTransferError _
                                          & " " & Ex.Message, -1)
            End If
            '
            TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsNotTransferred, -1)
        End Try
    End Function

    ''' <summary>
    ''' Builds a required-reinforcement package from Robot's calculated members and panels. There is
    ''' no retry loop and no load-case dimension: values are stored per element in parallel lists
    ''' keyed by numbers that are cast to Revit result-type enums when written. A package is written
    ''' only when at least one valid point was stored; otherwise a warning is added. Any exception
    ''' becomes warnings and a False result.
    ''' </summary>
    Public Function RES_RM2RSReqReinf() As Boolean

        RES_RM2RSReqReinf = False

        Dim sPackageName As String = (My.Resources.R2R_RRResultsPackageName & " " & RES_DateTimeOffset.ToString)
        Try
            Dim ResultsAccess As Autodesk.Revit.DB.ResultsBuilder.ResultsAccess = Nothing
            Try
                ' Creation failures are swallowed; Nothing leads to the trace at the end and a
                ' False result.
                ResultsAccess = Autodesk.Revit.DB.ResultsBuilder.ResultsAccess.CreateResultsAccess(RevitUtl.TheRevitDocument)
            Catch ex As Exception
            End Try
            '
            If (ResultsAccess IsNot Nothing) Then
                ' Set when any bar or panel point is stored; it decides whether a package is
                ' created at all.
                Dim bReinfResultsAvailable As Boolean = False
                '
                Dim resSurf As New Dictionary(Of Long, Dictionary(Of Long, List(Of Double)))
                ' Per element, lists keyed by numbers that are later cast to DomainResultType,
                ' LinearResultType or SurfaceResultType.
                Dim resBars As New Dictionary(Of Long, Dictionary(Of Long, List(Of Double)))
                '
                If (rsaNodes Is Nothing) Then
                    rsaNodes = New Dictionary(Of Integer, XYZ)
                End If
                '
                Dim mapRuid2UNum As New Dictionary(Of Integer, Integer)
                Dim mapRsaBarBeg As New Dictionary(Of Integer, XYZ)
                Dim mapRsaBarEnd As New Dictionary(Of Integer, XYZ)
                Dim mapRsaBarPla As New Dictionary(Of Integer, Double)
                Dim mapRsaBarLcs As New Dictionary(Of Integer, Transform)
                ' Local to this function, so LCS entries from the analysis transfer are not
                ' carried over.
                Dim mapRSTId2BarLcs As New Dictionary(Of Integer, Transform)
                BuildRSAObjectsMap(mapRuid2UNum, mapRsaBarBeg, mapRsaBarEnd, mapRsaBarPla, mapRsaBarLcs)
                '
                Dim ipt As Integer = 0
                ' Only members for which required reinforcement was calculated are returned.
                Dim bars As RobotSelection = Revit2RobotRSAOnly.TheRobotApplication.Project.ConcrReinfEngine.MemberRequiredReinf.GetCalculatedMembers()
                ' Universal access is driven by setting ResultId, Bar and CalcPoint before each
                ' ResultValue read.
                Dim uniRes As RobotUniversalResultAccess = Revit2RobotRSAOnly.TheRobotStructure.Results.Any
                Dim db_RequiredReinfAreaTopDbl As Double
                Dim db_RequiredReinfAreaBottomDbl As Double
                ' With no calculated members the bar stage is skipped and only panels can make
                ' results available.
                If bars.Count > 0 Then
                    '
                    TransferEpilog.SetProgressStage(My.Resources.R2R_ProgRRResultsBars, 0, True)
                    Dim iBarsNumber As Integer = bars.Count
                    ipt = 0
                    ' One progress step per calculated member.
                    Progress.ProgressSteps = iBarsNumber
                    '
                    Dim Ry_prime_RMb As Double = 0
                    ' Ry_prime_RMb starts at 0 and is read only when isRFEM is True, so otherwise
                    ' the validity test below sees 0.
                    Dim pos As Double
                    Dim isRFEM As Boolean = False
                    ' isRFEM is True for COM versions above 29.5; it adds a fourth list under key
                    ' 1044, read from result id 1947.
                    If (RobotCOMVersion.RM_COMVersion() > 29.5) Then
                        isRFEM = True
                    End If
                    '
                    For i As Integer = 1 To bars.Count Step 1
                        Dim bar As Integer = bars.Get(i)
                        ' Result id 1160 gives the number of calculation points; it is read only
                        ' when Available reports True.
                        uniRes.ResultId = 1160
                        uniRes.Bar = bar
                        If (uniRes.Available = True) Then
                            ' The count is read before filtering; a filtered member becomes 0,
                            ' which is never in the map, so it is skipped.
                            Dim nNoOfPoints As Integer = CInt(uniRes.ResultValue)
                            FilterOutUnselectedRSAElement(bar)
                            If (mapRuid2UNum.ContainsKey(bar) = True) Then
                                Dim barRuid As Integer = mapRuid2UNum.Item(bar)
                                Dim RSTIdValue As Integer = GetRSTIdValue4Ruid(barRuid)
                                ' Members whose ruid resolves to no Revit element are skipped
                                ' without a trace.
                                If (RSTIdValue <> ElementId.InvalidElementId.Value) Then
                                    If (Not resBars.ContainsKey(RSTIdValue)) Then
                                        resBars.Add(RSTIdValue, New Dictionary(Of Long, List(Of Double)))
                                    End If
                                    ' since now all the directions are available, add for each direction a different result id
                                    If Not resBars.Item(RSTIdValue).ContainsKey(10000) Then
                                        ' Lists are created once per element and then appended in
                                        ' step, so index k of each list refers to the same point.
                                        resBars.Item(RSTIdValue).Add(10000, New List(Of Double))
                                    End If
                                    If Not resBars.Item(RSTIdValue).ContainsKey(1024) Then
                                        resBars.Item(RSTIdValue).Add(1024, New List(Of Double))
                                    End If
                                    If Not resBars.Item(RSTIdValue).ContainsKey(1025) Then
                                        resBars.Item(RSTIdValue).Add(1025, New List(Of Double))
                                    End If
                                    If (isRFEM = True) Then
                                        If Not resBars.Item(RSTIdValue).ContainsKey(1044) Then
                                            resBars.Item(RSTIdValue).Add(1044, New List(Of Double))
                                        End If
                                    End If
                                    '
                                    Dim lstloc10000 As List(Of Double) = resBars.Item(RSTIdValue).Item(10000)
                                    Dim lstloc1024 As List(Of Double) = resBars.Item(RSTIdValue).Item(1024)
                                    Dim lstloc1025 As List(Of Double) = resBars.Item(RSTIdValue).Item(1025)
                                    Dim lstloc1044 As List(Of Double) = Nothing
                                    If (isRFEM = True) Then
                                        lstloc1044 = resBars.Item(RSTIdValue).Item(1044)
                                    End If
                                    '
                                    Dim xyz1 As XYZ = mapRsaBarBeg.Item(barRuid)
                                    ' Straight distance between the Robot end nodes, used for the
                                    ' position check and conversions as in the analysis bar loop.
                                    Dim xyz2 As XYZ = mapRsaBarEnd.Item(barRuid)
                                    Dim xyzDist As Double = xyz2.DistanceTo(xyz1)
                                    '
                                    Dim startParam As Double = 0
                                    Dim endParam As Double = 0
                                    Dim isReversed As Boolean = False
                                    ' Same reversal and parameter handling as for analysis bars.
                                    Dim bIsCurveParam As Boolean = CalcCurveParams(RSTIdValue, xyz1, xyz2, startParam, endParam, isReversed)
                                    '
                                    For iPCounter As Integer = 1 To nNoOfPoints Step 1
                                        ' CalcPoint selects the point; result id 1918 then gives
                                        ' its position along the bar.
                                        uniRes.CalcPoint = iPCounter
                                        uniRes.ResultId = 1918
                                        pos = uniRes.ResultValue
                                        ' A position beyond the bar length is traced but still
                                        ' stored if its values are valid.
                                        If (pos > xyzDist) Then
                                            Trace.TraceError("Bar " & bar.ToString & " RR result position outside bar end!")
                                        End If
                                        If (bIsCurveParam = True) Then
                                            ' Parametric mapping, e.g. pos 1.5 on a bar 3 long
                                            ' with parameters 2 to 4 gives 2 + 1.5 * 2 / 3 = 3.
                                            pos = startParam + (pos * (endParam - startParam) / xyzDist)
                                        End If
                                        If (isReversed = True) Then
                                            If (bIsCurveParam = True) Then
                                                ' Reversed parametric positions are mirrored inside
                                                ' the range, e.g. 2.5 in 2 to 4 gives 2 + (4 - 2.5)
                                                ' = 3.5.
                                                pos = startParam + (endParam - pos)
                                            Else
                                                ' Reversed straight positions are measured from the
                                                ' other end, e.g. 1 on a bar 3 long gives 2.
                                                pos = xyzDist - pos
                                            End If
                                        End If
                                        '
                                        uniRes.ResultId = 919
                                        ' Result ids 919 and 920 are read into the top and bottom
                                        ' variables.
                                        db_RequiredReinfAreaTopDbl = uniRes.ResultValue
                                        uniRes.ResultId = 920
                                        db_RequiredReinfAreaBottomDbl = uniRes.ResultValue
                                        '
                                        If (isRFEM = True) Then
                                            ' local bar minor Ry_prime used for shear calculations, cannot be ...
                                            uniRes.ResultId = 1947
                                            Ry_prime_RMb = uniRes.ResultValue
                                        End If
                                        '
                                        If (ValidDoubleValue(db_RequiredReinfAreaTopDbl) And ValidDoubleValue(db_RequiredReinfAreaBottomDbl) And (ValidDoubleValue(Ry_prime_RMb) = True Or isRFEM = False)) Then
                                            lstloc10000.Add(pos)
                                            lstloc1024.Add(db_RequiredReinfAreaTopDbl)
                                            lstloc1025.Add(db_RequiredReinfAreaBottomDbl)
                                            If (isRFEM = True) Then
                                                lstloc1044.Add(Ry_prime_RMb)
                                            End If
                                        Else
                                            Trace.TraceError("Bar no. " & bar.ToString & " Skipped point(" & pos.ToString & ")")
                                            Trace.TraceError("ReqReinf " & db_RequiredReinfAreaTopDbl.ToString & ", " & db_RequiredReinfAreaBottomDbl.ToString)
                                        End If
                                    Next
                                    '
                                    ' Add end points when they are not present (new behaviour - RSA2020)
                                    If (nNoOfPoints = 1 And lstloc10000.Count > 0) Then
                                        '
                                        pos = xyzDist
                                        ' With a single calculated point a second point at the bar
                                        ' end repeats its values, e.g. one point at 0 with top
                                        ' area 4 gives positions 0 and the bar length, both with
                                        ' 4; curves use endParam instead.
                                        If (bIsCurveParam = True) Then
                                            pos = endParam
                                        End If
                                        '
                                        lstloc10000.Add(pos)
                                        lstloc1024.Add(db_RequiredReinfAreaTopDbl)
                                        lstloc1025.Add(db_RequiredReinfAreaBottomDbl)
                                        If (isRFEM = True) Then
                                            lstloc1044.Add(Ry_prime_RMb)
                                        End If
                                        '
                                    End If
                                    '
                                    If (lstloc10000.Count > 0) Then
                                        '-- positins reve
                                        If (isReversed = True) Then
                                            ' Reversed elements have descending positions, so
                                            ' every parallel list is reversed together to keep
                                            ' their indexes aligned.
                                            Dim cnt As Integer = lstloc10000.Count
                                            lstloc10000.Reverse()
                                            lstloc1024.Reverse()
                                            lstloc1025.Reverse()
                                            If (isRFEM = True) Then
                                                lstloc1044.Reverse()
                                            End If
                                        End If
                                        ' Any element with at least one stored point makes the
                                        ' package worth writing.
                                        bReinfResultsAvailable = True
                                    End If
                                End If
                            End If

                        End If
                        '
                        ipt += 1
                        TransferEpilog.ProgressStep()
                    Next
                End If
                '
                '-- panels top/bottom
                TransferEpilog.SetProgressStage(My.Resources.R2R_ProgRRResultsPanels, 0, True)
                ' Panels with calculated slab reinforcement; if there are none the panel stage is
                ' skipped.
                Dim slabs As RobotSelection = Revit2RobotRSAOnly.TheRobotApplication.Project.ConcrReinfEngine.SlabRequiredReinf.GetCalculatedPanels()
                If slabs.Count > 0 Then
                    '
                    BuildRSANodes()

                    ' Panel values come from a row query over all panels, filtered below by
                    ' selection and mapping.
                    Dim paramsP As RobotResultQueryParams = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_RESULT_QUERY_PARAMS)

                    ipt = 0
                    ' One progress step per cached FE node, an estimate since rows are counted.
                    Progress.ProgressSteps = rsaNodes.Count
                    '
                    paramsP.ResultIds.SetSize(4)
                    ' Four result ids at positions 1 to 4, read back by id with GetValue.
                    paramsP.ResultIds.Set(1, 581)
                    paramsP.ResultIds.Set(2, 582)
                    paramsP.ResultIds.Set(3, 583)
                    paramsP.ResultIds.Set(4, 584)

                    paramsP.SetParam(IRobotResultParamType.I_RPT_RESULTS_LOCAL_AXES, True)
                    ' Nodal averaging gives one row per panel and FE node, used as one point.
                    paramsP.SetParam(IRobotResultParamType.I_RPT_SMOOTHING, IRobotFeResultSmoothing.I_FRS_NODAL_AVE)
                    '
                    Dim rowsetP As New RobotResultRowSet
                    Dim statusP As IRobotResultQueryReturnType = IRobotResultQueryReturnType.I_RQRT_MORE_AVAILABLE
                    Dim rowP As IRobotResultRow = Nothing
                    Dim lastpanel As Integer = -1
                    ' Tells whether the current element's lists exist; it is reset when a new
                    ' element appears and the lists are created on that element's first valid row.
                    Dim lpa As Boolean = False
                    ' These references point at the lists of the element being filled, so rows of
                    ' one element are expected to arrive consecutively.
                    Dim lstlocX As List(Of Double) = Nothing
                    Dim lstlocY As List(Of Double) = Nothing
                    Dim lstlocZ As List(Of Double) = Nothing
                    Dim lstlocBTX As List(Of Double) = Nothing
                    Dim lstlocBTY As List(Of Double) = Nothing
                    Dim lstlocTBX As List(Of Double) = Nothing
                    Dim lstlocTBY As List(Of Double) = Nothing
                    Do While (statusP <> IRobotResultQueryReturnType.I_RQRT_DONE)
                        statusP = Revit2RobotRSAOnly.TheRobotStructure.Results.Query(paramsP, rowsetP)
                        Dim resP As Boolean = rowsetP.MoveFirst
                        Do While (resP = True)
                            rowP = rowsetP.CurrentRow
                            '-- row data
                            Dim rowAtomId As Integer = rowP.GetParam(IRobotResultParamType.I_RPT_PANEL)
                            ' Panels outside the Robot selection become 0 and are skipped.
                            FilterOutUnselectedRSAElement(rowAtomId)
                            If (mapRuid2UNum.ContainsKey(rowAtomId) = True) Then
                                Dim rowRuid As Integer = mapRuid2UNum.Item(rowAtomId)
                                Dim RSTIdValue As Integer = GetRSTIdValue4Ruid(rowRuid)
                                If (RSTIdValue <> ElementId.InvalidElementId.Value) Then
                                    If (Not resSurf.ContainsKey(RSTIdValue)) Then
                                        resSurf.Add(RSTIdValue, New Dictionary(Of Long, List(Of Double)))
                                        ' Identity is used later unless the panel's x direction is
                                        ' defined locally.
                                        If mapRsaBarLcs.ContainsKey(rowRuid) Then mapRSTId2BarLcs.Add(RSTIdValue, mapRsaBarLcs.Item(rowRuid))
                                        lpa = False
                                    End If
                                    '
                                    Dim rowNodeIdRSA As Integer = rowP.GetParam(IRobotResultParamType.I_RPT_NODE)
                                    '
                                    If (mapRsaBarPla.ContainsKey(rowRuid) = True) Then
                                        ' Only numbers mapped as Robot objects pass, so bar
                                        ' numbers are skipped.
                                        If (rowAtomId <> lastpanel) Then
                                            lastpanel = rowAtomId
                                        End If
                                        ' Same coordinate source and transform as the analysis
                                        ' panels; a node missing from rsaNodes throws and ends the
                                        ' transfer with warnings.
                                        Dim xyz As New XYZ(rsaNodes.Item(rowNodeIdRSA).X, rsaNodes.Item(rowNodeIdRSA).Y, rsaNodes.Item(rowNodeIdRSA).Z)
                                        xyz = clTransform.Instance.PointRSA2RST(xyz)

                                        '

                                        Dim AtX_BottomInDbl As Double = rowP.GetValue(581)
                                        ' Read into variables named bottom X, bottom Y, top X and
                                        ' top Y, stored under keys 16, 18, 17 and 19 respectively.
                                        Dim AtY_BottomInDbl As Double = rowP.GetValue(582)
                                        Dim AtX_TopInDbl As Double = rowP.GetValue(583)
                                        Dim AtY_TopInDbl As Double = rowP.GetValue(584)

                                        ' All four values must be finite; a rejected row is traced
                                        ' with its coordinates in metres and its four values.
                                        If (ValidDoubleValue(AtX_BottomInDbl) And ValidDoubleValue(AtY_BottomInDbl) And ValidDoubleValue(AtX_TopInDbl) And ValidDoubleValue(AtY_TopInDbl) = True) Then

                                            ' Add is safe from duplicate keys because lpa was
                                            ' reset when this element's dictionary was created.
                                            If (lpa = False) Then
                                                resSurf.Item(RSTIdValue).Add(10000, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(10001, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(10002, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(16, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(18, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(17, New List(Of Double))
                                                resSurf.Item(RSTIdValue).Add(19, New List(Of Double))

                                                lstlocX = resSurf.Item(RSTIdValue).Item(10000)
                                                lstlocY = resSurf.Item(RSTIdValue).Item(10001)
                                                lstlocZ = resSurf.Item(RSTIdValue).Item(10002)

                                                lstlocBTX = resSurf.Item(RSTIdValue).Item(16)
                                                lstlocBTY = resSurf.Item(RSTIdValue).Item(18)
                                                lstlocTBX = resSurf.Item(RSTIdValue).Item(17)
                                                lstlocTBY = resSurf.Item(RSTIdValue).Item(19)
                                                lpa = True
                                            End If
                                            '

                                            lstlocX.Add(xyz.X * 0.3048)
                                            ' Coordinates are stored in metres as parallel lists,
                                            ' one entry per accepted FE node row.
                                            lstlocY.Add(xyz.Y * 0.3048)
                                            lstlocZ.Add(xyz.Z * 0.3048)
                                            lstlocBTX.Add(AtX_BottomInDbl)
                                            lstlocBTY.Add(AtY_BottomInDbl)
                                            lstlocTBX.Add(AtX_TopInDbl)
                                            lstlocTBY.Add(AtY_TopInDbl)
                                            bReinfResultsAvailable = True
                                        Else
                                            ' Skipped rows leave the element's lists unchanged, so
                                            ' the coordinate and value lists stay aligned.
                                            Trace.TraceError("Panel no. " & rowAtomId.ToString & " Skipped point(" & (xyz.X * 0.3048).ToString & ", " & (xyz.Y * 0.3048).ToString & ", " & (xyz.Z * 0.3048).ToString & ")")
                                            Trace.TraceError("ReqReinf " & AtX_BottomInDbl.ToString & ", " & AtY_BottomInDbl.ToString & ", " & AtX_TopInDbl.ToString & ", " & AtY_TopInDbl.ToString)
                                        End If
                                    End If
                                Else
                                    Trace.TraceError("Panel no. " & rowAtomId.ToString & " not found!")
                                End If
                            End If

                            ipt += 1
                            TransferEpilog.ProgressStep()
                            resP = rowsetP.MoveNext()
                        Loop
                    Loop
                End If
                '
                '------------------------------------------
                '-- reinforcement surdaces
                If (bReinfResultsAvailable = True) Then
                    ' Used here only to remove old reinforcement areas from each bar before its
                    ' new positions are written.
                    Dim rreinf As New clTheoreticalReinforcement

                    TransferEpilog.SetProgressStage(My.Resources.R2R_ProgResultsPackage, 0, True)
                    ' Three steps: surfaces, bars and the finish.
                    Const WRITE_TO_DB_ESTIMATED_STEPS As Integer = 3
                    Progress.ProgressSteps = WRITE_TO_DB_ESTIMATED_STEPS '-- estimated

                    ' RequiredReinforcement package type with a new Guid each run.
                    Dim writeToResultsPackage As ResultsBuilder.Storage.ResultsPackageBuilder = ResultsAccess.CreateResultsPackage(System.Guid.NewGuid(), sPackageName, ResultsBuilder.UnitsSystem.Metric, ResultsBuilder.ResultsPackageTypes.RequiredReinforcement)
                    SetRequiredReinforcementPackageHeader(writeToResultsPackage, RES_DateTimeOffset)
                    '----
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, List(Of Double))) In resSurf
                        For Each lst As KeyValuePair(Of Long, List(Of Double)) In resSurf(valP.Key)
                            ' Coordinate keys 10000 to 10002 are skipped; every other list is
                            ' written per element with no load case, its key cast to
                            ' SurfaceResultType.
                            If Not ((lst.Key = 10000) Or (lst.Key = 10001) Or (lst.Key = 10002)) Then
                                Dim resType As ResultsBuilder.SurfaceResultType = lst.Key
                                '
                                writeToResultsPackage.SetSurfaceResult(New ElementId(valP.Key), Nothing, resType, lst.Value)
                            End If
                        Next
                    Next
                    '
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, List(Of Double))) In resSurf
                        ' Points are built from the three coordinate lists index by index, in the
                        ' same order as the value lists written above.
                        If (valP.Value.ContainsKey(10000) = True And valP.Value.ContainsKey(10001) = True And valP.Value.ContainsKey(10002) = True) Then
                            Dim lstX As List(Of Double) = valP.Value.Item(10000)
                            Dim lstY As List(Of Double) = valP.Value.Item(10001)
                            Dim lstZ As List(Of Double) = valP.Value.Item(10002)
                            '
                            Dim cntsurf As Integer = lstX.Count
                            '
                            Dim xyzpoints As List(Of ResultsBuilder.Storage.SurfacePointResults) = New List(Of ResultsBuilder.Storage.SurfacePointResults)
                            For iptsurf As Integer = 1 To cntsurf Step 1
                                xyzpoints.Add(New ResultsBuilder.Storage.SurfacePointResults(lstX(iptsurf - 1), lstY(iptsurf - 1), lstZ(iptsurf - 1)))
                            Next
                            '
                            Dim transf As Transform = Transform.Identity
                            ' Identity unless the panel's x direction is defined locally.
                            If (mapRSTId2BarLcs.ContainsKey(valP.Key)) Then
                                transf = mapRSTId2BarLcs.Item(valP.Key)
                            End If
                            writeToResultsPackage.SetSurfaceResults(New ElementId(valP.Key), Nothing, New ResultsBuilder.Storage.SurfaceResults(xyzpoints, transf))
                        End If
                    Next
                    '----
                    TransferEpilog.ProgressStep()
                    '-- reinforcement beams
                    For Each valP As KeyValuePair(Of Long, Dictionary(Of Long, List(Of Double))) In resBars
                        ' Bars carry keys 10000, 1024, 1025 and, for isRFEM, 1044.
                        For Each lst As KeyValuePair(Of Long, List(Of Double)) In resBars(valP.Key)
                            ' Required rebar areas are now stored on domain level, while preserving ability to apply to shear for RFEM
                            If ((lst.Key = 10000) Or (lst.Key = 10001) Or (lst.Key = 10002)) Then
                                ' Key 10000 holds the positions and is written as a
                                ' DomainResultType.
                                Dim resTypeDomain As ResultsBuilder.DomainResultType = lst.Key
                                Dim elemID As New ElementId(valP.Key)
                                writeToResultsPackage.SetBarResult(elemID, Nothing, resTypeDomain, lst.Value)
                                ' Delete Existing required reinforcement areas
                                If lst.Key = 10000 Then
                                    ' Old areas are deleted once per element, when its position
                                    ' list is written.
                                    rreinf.DeleteOldReinforcementAreasFromFamilyInstance(elemID)
                                End If
                            Else
                                ' Area lists and the isRFEM list are written as LinearResultType.
                                Dim resType As ResultsBuilder.LinearResultType = lst.Key
                                writeToResultsPackage.SetBarResult(New ElementId(valP.Key), Nothing, resType, lst.Value)
                            End If
                        Next
                    Next
                    '
                    TransferEpilog.ProgressStep()
                    ' True is set only after Finish; an exception while writing leaves the result
                    ' False.
                    writeToResultsPackage.Finish()
                    RES_RM2RSReqReinf = True
                    TransferEpilog.ProgressStep()

                Else
                    TransferEpilog.AddWarning(My.Resources.R2R_WarnRRResultsNotAvailable, -1)
                End If
                '
                '-- END reinforcement surdaces
                '------------------------------------------
                ResultsAccess = Nothing
                '
            Else
                Trace.TraceError("ResAccess not created")
            End If
        Catch Ex As Exception
            '
            Trace.TraceError("Results transfer exception message: " & Ex.Message)
            '
            If Not String.IsNullOrWhiteSpace(Ex.Message) Then
                TransferEpilog.AddWarning(My.Resources.R2R_WarnResultsTransferError _
                                          & " " & Ex.Message, -1)
            End If
            '
            TransferEpilog.AddWarning(My.Resources.R2R_WarnRRResultsNotTransferred, -1)
        End Try
    End Function


    ''' <summary>
    ''' Resolves each Revit load case to a Robot case number. In the SMX epilog the ruid comes from
    ''' TheMapping.RSId2RMId; otherwise from TheRobotParameters when lcAsAtomParam is set, else from
    ''' the ruid list read from project info. Cases found in Robot are added to mapRsa2Cas and
    ''' appended to simpleCases with a leading space, e.g. cases 1 and 4 give " 1 4"; cases without
    ''' a Robot match are left out.
    ''' </summary>
    Private Sub BuildLoadCaseMap(ByVal loadCases As IList(Of Autodesk.Revit.DB.Element), ByVal mapRsa2Cas As Dictionary(Of Integer, ElementId), ByRef simpleCases As String)
        ' A fresh container is set before retrieval, so ruids read in an earlier run do not
        ' remain.
        Revit2Robot.TheLoadCaseElemRUIDs = New clRobotElemRUIDs
        If (TransferEpilog.IsEpilog4SMX() = False) Then
            ProjectInfo.RetrieveRobotElemRUIDs(Revit2Robot.TheLoadCaseElemRUIDs, "RM_RUID_LoadCases")
        End If
        '
        Dim rvtLoadCase As Autodesk.Revit.DB.[Structure].LoadCase
        Dim robLoadCaseId As Integer
        Dim lcAsAtomParam As Boolean = False
        If (TransferEpilog.IsEpilog4SMX() = False) Then
            Revit2Robot.TheRobotParameters.IsPartialSendInfo()
        End If
        '
        For Each el As Autodesk.Revit.DB.Element In loadCases
            If TypeOf el Is Autodesk.Revit.DB.[Structure].LoadCase Then
                rvtLoadCase = CType(el, Autodesk.Revit.DB.[Structure].LoadCase)
                '
                Dim ruid As Integer = 0
                If (TransferEpilog.IsEpilog4SMX() = True) Then
                    If (Revit2Robot.TheMapping.RSId2RMId.ContainsKey(CInt(rvtLoadCase.Id.Value))) Then
                        ruid = Revit2Robot.TheMapping.RSId2RMId.Item(CInt(rvtLoadCase.Id.Value))
                    End If
                Else
                    If (lcAsAtomParam = True) Then
                        ruid = Revit2Robot.TheRobotParameters.RSTId2RMRuid(rvtLoadCase)
                    Else
                        ruid = Revit2Robot.TheLoadCaseElemRUIDs.GetRUID(rvtLoadCase)
                    End If
                End If
                '
                robLoadCaseId = Revit2Robot.m_CasServ.FindWithId(ruid)
                ' Only positive Robot numbers are taken as found cases.
                If (robLoadCaseId > 0) Then
                    mapRsa2Cas.Add(robLoadCaseId, rvtLoadCase.Id)
                    simpleCases = simpleCases & " " & robLoadCaseId.ToString
                End If

            End If
        Next
    End Sub
    ''' <summary>
    ''' Direct mapping first; otherwise the ruid is looked up among the super-elements and that
    ''' item's Number is taken as the Revit id value.
    ''' </summary>
    Private Function GetRSTIdValue4Ruid(ByVal ruid As Integer) As Integer
        Dim RSTIdValue As Integer = ElementId.InvalidElementId.Value
        If (Revit2Robot.TheMapping.RMId2RSId.ContainsKey(ruid) = True) Then
            RSTIdValue = Revit2Robot.TheMapping.RMId2RSId.Item(ruid)
        Else
            RSTIdValue = Revit2Robot.TheRevitSuperElements.Item4RobotObject(ruid).Number
        End If
        Return RSTIdValue
    End Function
    ''' <summary>
    ''' Adds one ruid to the maps. A bar found by ruid gets its start and end node coordinates;
    ''' otherwise the object server is tried, and an existing object is marked as a panel and, when
    ''' its local x direction is defined locally, gets its LCS as a Transform. A user number already
    ''' present is traced and not added again, so the first ruid claiming a number keeps it.
    ''' </summary>
    Private Sub BuildRSAObjectMap(ByVal ruid As Integer,
                                  ByVal mapRsaUNum2Ruid As Dictionary(Of Integer, Integer),
                                  ByVal mapRuid2BarBeg As Dictionary(Of Integer, XYZ),
                                  ByVal mapRuid2BarEnd As Dictionary(Of Integer, XYZ),
                                  ByVal mapRuid2Pla As Dictionary(Of Integer, Double),
                                  ByVal mapRuid2Lcs As Dictionary(Of Integer, Transform))
        ' try rsa bars
        Dim user_num As Integer = Revit2Robot.m_BarServ.FindWithId(ruid)
        Dim bar As RobotBar
        Dim ok As Boolean = False
        ' bar exists
        If (user_num > 0) Then
            ' ok marks a bar; when False the object server's number is used and the panel branch
            ' runs.
            ok = True
        Else
            ' try objects: ok = false
            user_num = Revit2Robot.m_ObjServ.FindWithId(ruid)
        End If
        '-- user num already added?
        If (user_num > 0) Then
            If (mapRsaUNum2Ruid.ContainsKey(user_num) = False) Then
                ' Keyed by user number, which is how result rows identify elements.
                mapRsaUNum2Ruid.Add(user_num, ruid)
                If (ok = True) Then
                    bar = Revit2Robot.m_BarServ.Get(user_num)
                    Dim xyz1 As XYZ = XYZ.Zero
                    Dim xyz2 As XYZ = XYZ.Zero
                    ' A zero node number leaves that end at XYZ.Zero.
                    If (bar.StartNode <> 0) Then
                        Dim node1 As IRobotNode = Revit2Robot.m_NodServ.Get(bar.StartNode)
                        xyz1 = New XYZ(node1.X, node1.Y, node1.Z)
                    End If
                    If (bar.EndNode <> 0) Then
                        Dim node2 As IRobotNode = Revit2Robot.m_NodServ.Get(bar.EndNode)
                        xyz2 = New XYZ(node2.X, node2.Y, node2.Z)
                    End If
                    '
                    mapRuid2BarBeg.Add(ruid, xyz1)
                    mapRuid2BarEnd.Add(ruid, xyz2)  '
                Else
                    ' plates: do only if all elements in superel, the barbar points (dist from beg: for reac point transf is done in code
                    If (Revit2Robot.m_ObjServ.Exist(user_num) > 0) Then
                        Dim aobj As RobotObjObject = Revit2Robot.m_ObjServ.Get(user_num)
                        ' The value 0 is a placeholder; only the key is tested later.
                        mapRuid2Pla.Add(ruid, 0)
                        ' local
                        Dim ldx As Double
                        Dim ldy As Double
                        Dim ldz As Double
                        ' GetDirX reports how the local x is defined; the LCS basis is read in
                        ' every case but stored only for the local definition.
                        Dim orientationType As IRobotObjLocalXDirDefinitionType = aobj.Main.Attribs.GetDirX(ldx, ldy, ldz)
                        Dim xDir As RobotGeoPoint3D = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_GEO_POINT_3D)
                        Dim yDir As RobotGeoPoint3D = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_GEO_POINT_3D)
                        Dim zDir As RobotGeoPoint3D = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_GEO_POINT_3D)
                        aobj.Main.Attribs.GetLCS(xDir, yDir, zDir)
                        If (orientationType = IRobotObjLocalXDirDefinitionType.I_OLXDDT_LOCAL) Then
                            ' Only the basis vectors are set, so the origin stays that of Identity
                            ' and the transform rotates without moving points.
                            Dim LCS_Trf As Transform = Transform.Identity
                            LCS_Trf.BasisX = New XYZ(xDir.X, xDir.Y, xDir.Z)
                            LCS_Trf.BasisY = New XYZ(yDir.X, yDir.Y, yDir.Z)
                            LCS_Trf.BasisZ = New XYZ(zDir.X, zDir.Y, zDir.Z)
                            '
                            Dim tfbar As Transform = LCS_Trf
                            '
                            mapRuid2Lcs.Add(ruid, tfbar)
                        End If
                    End If
                End If
            Else
                ' The repeated ruid gets no bar or panel data.
                Trace.TraceError("Duplicated user number" & user_num.ToString & "for ruid " & ruid.ToString)
            End If
        Else
            ' Ruids with no Robot bar or object are skipped.
            Trace.TraceError("No user number for ruid " & ruid.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Maps directly mapped ruids first, then the ruids of each super-element. Super-elements are
    ''' read from index 1 until Item returns Nothing; one whose Revit element cannot be fetched is
    ''' skipped.
    ''' </summary>
    Private Sub BuildRSAObjectsMap(ByVal mapRsaUNum2Ruid As Dictionary(Of Integer, Integer),
                                   ByVal mapRuid2BarBeg As Dictionary(Of Integer, XYZ),
                                   ByVal mapRuid2BarEnd As Dictionary(Of Integer, XYZ),
                                   ByVal mapRuid2Pla As Dictionary(Of Integer, Double),
                                   ByVal mapRuid2Lcs As Dictionary(Of Integer, Transform))
        '
        'direct map of analytical elements
        For Each ruid As Integer In Revit2Robot.TheMapping.RMId2RSId.Keys
            BuildRSAObjectMap(ruid, mapRsaUNum2Ruid, mapRuid2BarBeg, mapRuid2BarEnd, mapRuid2Pla, mapRuid2Lcs)
        Next
        '
        ' map in superelements
        Dim isel As Integer = 1
        Do
            Dim selSuperEl As clSuperBarItem = Revit2Robot.TheRevitSuperElements.Item(isel)
            If (selSuperEl Is Nothing) Then
                Exit Do
            End If
            '-- map the objects
            Dim el As Autodesk.Revit.DB.Element = Nothing
            ' A failing GetElement leaves el Nothing, which skips that super-element.
            Try
                el = RevitUtl.TheRevitDocument.GetElement(New ElementId(CLng(selSuperEl.Number)))
            Catch ex As Exception
            End Try
            '
            If (el IsNot Nothing) Then

                For Each ruid As Integer In selSuperEl.ElementIds
                    BuildRSAObjectMap(ruid, mapRsaUNum2Ruid, mapRuid2BarBeg, mapRuid2BarEnd, mapRuid2Pla, mapRuid2Lcs)
                Next
            End If
            '
            isel += 1
        Loop
    End Sub
    ''' <summary>
    ''' Reads the Cartesian coordinates of all FE nodes once into rsaNodes; if the cache already
    ''' holds entries nothing is queried. rsaNodes must not be Nothing, which both callers ensure
    ''' before calling.
    ''' </summary>
    Private Sub BuildRSANodes()
        Dim rowsetP As RobotResultRowSet
        Dim paramsInit As RobotResultQueryParams
        Dim rowInit As IRobotResultRow
        Dim statusInit As IRobotResultQueryReturnType
        '
        If (rsaNodes.Count = 0) Then

            paramsInit = Revit2RobotRSAOnly.TheRobotApplication.CmpntFactory.Create(IRobotComponentType.I_CT_RESULT_QUERY_PARAMS)
            paramsInit.ResultIds.SetSize(3)
            paramsInit.ResultIds.Set(1, T_NODE_COORD_CART_X)
            paramsInit.ResultIds.Set(2, T_NODE_COORD_CART_Y)
            paramsInit.ResultIds.Set(3, T_NODE_COORD_CART_Z)
            ' Same chunked query pattern as the result loops: Query repeats until DONE and each
            ' chunk is walked from its first row.
            paramsInit.SetParam(IRobotResultParamType.I_RPT_RESULTS_LOCAL_AXES, True)

            rowsetP = New RobotResultRowSet
            rowInit = Nothing
            statusInit = IRobotResultQueryReturnType.I_RQRT_MORE_AVAILABLE
            Do While (statusInit <> IRobotResultQueryReturnType.I_RQRT_DONE)
                statusInit = Revit2RobotRSAOnly.TheRobotStructure.Results.Query(paramsInit, rowsetP)
                Dim resP As Boolean = rowsetP.MoveFirst
                Do While (resP = True)
                    rowInit = rowsetP.CurrentRow
                    '-- row data
                    Dim nodeNumber As Integer = rowInit.GetParam(IRobotResultParamType.I_RPT_NODE)
                    Dim qx As Double
                    Dim qy As Double
                    Dim qz As Double
                    ' SetResultValue leaves a coordinate unchanged if its id cannot be read, and
                    ' traces a warning.
                    SetResultValue(qx, rowInit, T_NODE_COORD_CART_X)
                    SetResultValue(qy, rowInit, T_NODE_COORD_CART_Y)
                    SetResultValue(qz, rowInit, T_NODE_COORD_CART_Z)
                    rsaNodes.Add(nodeNumber, New XYZ(qx, qy, qz))
                    resP = rowsetP.MoveNext()

                Loop
            Loop
        End If
    End Sub
    '
    '
    Private Function CalcCurveParams(ByVal RSTIdValue As Long, ByVal barBeg As XYZ, ByVal barEnd As XYZ, ByRef begParam As Double, ByRef endParam As Double, ByRef IsReversedColumn As Boolean) As Boolean
        ' Decides whether the Revit element is a family instance whose bar runs opposite to the
        ' Robot bar; any exception is swallowed.
        Dim BResult As Boolean = False
        ' Reset first so a non-family element or a failure reports not reversed.
        IsReversedColumn = False
        '
        Try
            Dim firstEl As Autodesk.Revit.DB.Element = RevitUtl.TheRevitDocument.GetElement(New ElementId(RSTIdValue))
            If (firstEl IsNot Nothing) Then
                Dim fi As Autodesk.Revit.DB.FamilyInstance = Nothing
                If TypeOf firstEl Is Autodesk.Revit.DB.FamilyInstance Then
                    fi = CType(firstEl, Autodesk.Revit.DB.FamilyInstance)
                    ' The test compares the Robot end points with the family instance's structural
                    ' type.
                    IsReversedColumn = RevitUtl.IsBarReversedColumn(barBeg.X, barBeg.Y, barBeg.Z, barEnd.X, barEnd.Y, barEnd.Z, fi.StructuralType)
                End If
                '
            End If
        Catch Ex As Exception
        End Try
        '
        Return BResult
    End Function

    '******************************************************************
    ' erase results package
    '******************************************************************
    Public Function RES_ErasePreviousAnalysisResults() As Boolean

        ' True only if at least one package was deleted.
        RES_ErasePreviousAnalysisResults = False

        ' Packages are collected first and deleted afterwards, so ResultsPackages is not changed
        ' while it is being enumerated.
        Dim listGuidName As List(Of KeyValuePair(Of Guid, String)) = New List(Of KeyValuePair(Of Guid, String))
        Dim ResultsAccess As Autodesk.Revit.DB.ResultsBuilder.ResultsAccess = Nothing
        Try
            ResultsAccess = Autodesk.Revit.DB.ResultsBuilder.ResultsAccess.CreateResultsAccess(RevitUtl.TheRevitDocument)
        Catch ex As Exception
        End Try
        If (ResultsAccess IsNot Nothing) Then
            For Each item As Autodesk.Revit.DB.ResultsBuilder.ResultsPackage In ResultsAccess.ResultsPackages
                ' Only packages whose provider name matches the one set by the package headers are
                ' deleted; Option Compare Text makes the match case-insensitive.
                If item.ProviderName = My.Resources.R2R_ResultsPackageVendorDesc Then
                    listGuidName.Add(New KeyValuePair(Of Guid, String)(item.GUID, item.Name))
                End If
            Next
            '
            For Each item As KeyValuePair(Of Guid, String) In listGuidName
                ResultsAccess.DeleteResultsPackage(item.Key)
                ' The log entry is skipped in the RSA context; the deletion happens in any case.
                If (TransferEpilog.IsEpilog4RSAContext() = False) Then
                    Revit2Robot.TheLog.AddEvent(My.Resources.R2R_MsgResultsRemoved & item.Value, -1)
                End If
                RES_ErasePreviousAnalysisResults = True
            Next
            ResultsAccess = Nothing
        End If
    End Function

    '******************************************************************
    Public Sub RES_CheckPreviousAnalysisExistence()

        Dim listCurrentAnalyses As List(Of String) = New List(Of String)()

        Dim ResultsAccess As Autodesk.Revit.DB.ResultsBuilder.ResultsAccess = Nothing
        Try
            ResultsAccess = Autodesk.Revit.DB.ResultsBuilder.ResultsAccess.CreateResultsAccess(RevitUtl.TheRevitDocument)
        Catch ex As Exception
        End Try
        If (ResultsAccess IsNot Nothing) Then
            ' One warning per earlier package from this provider; nothing is deleted here.
            For Each item As Autodesk.Revit.DB.ResultsBuilder.ResultsPackage In ResultsAccess.ResultsPackages
                If item.ProviderName = My.Resources.R2R_ResultsPackageVendorDesc Then
                    TransferEpilog.AddWarning(My.Resources.R2R_MsgPreviousResultsExist & item.Name, -1)
                End If
            Next

            ResultsAccess = Nothing
        End If
    End Sub


    '******************************************************************
    ' other stuff
    '******************************************************************

    Public Function RSA_DOFExists(ByVal dof As IRobotDegreeOfFreedom, Optional ByVal init As Boolean = False) As Boolean

        ' An unknown DOF value returns True after a trace, so the caller copies the value rather
        ' than dropping it.
        Dim res As Boolean = True
        ' init refreshes DOFS from the current structure type before answering.
        If init = True Then
            InitDOFS()
        End If

        ' Index order UX, UY, UZ, RX, RY, RZ matches the character order of the InitDOFSFrom
        ' strings.
        Select Case dof
            Case IRobotDegreeOfFreedom.I_DOF_UX '0
                res = DOFS(0)
            Case IRobotDegreeOfFreedom.I_DOF_UY '1
                res = DOFS(1)
            Case IRobotDegreeOfFreedom.I_DOF_UZ '2
                res = DOFS(2)
            Case IRobotDegreeOfFreedom.I_DOF_RX '3
                res = DOFS(3)
            Case IRobotDegreeOfFreedom.I_DOF_RY '4
                res = DOFS(4)
            Case IRobotDegreeOfFreedom.I_DOF_RZ '5
                res = DOFS(5)
            Case Else
                Trace.TraceError("DOF out of range - check this call")
        End Select
        '
        Return res
    End Function

    Private Sub InitDOFS()

        ' Sets DOFS from Robot's project type, e.g. a 2D truss keeps UX and UY, a 3D frame, plate
        ' or shell all six, and unlisted types also all six.
        Select Case Revit2RobotRSAOnly.TheRobotStructure.Type
            Case IRobotProjectType.I_PT_TRUSS_2D
                InitDOFSFrom("1,1,0,0,0,0")

            Case IRobotProjectType.I_PT_GRILLAGE
                InitDOFSFrom("0,0,1,1,1,0")

            Case IRobotProjectType.I_PT_TRUSS_3D
                InitDOFSFrom("1,1,1,0,0,0")

            Case IRobotProjectType.I_PT_FRAME_2D
                InitDOFSFrom("1,0,1,0,1,0")

            Case IRobotProjectType.I_PT_AXISYMMETRIC
                InitDOFSFrom("1,0,1,0,0,0")

            Case IRobotProjectType.I_PT_FRAME_3D, IRobotProjectType.I_PT_PLATE, IRobotProjectType.I_PT_SHELL
                InitDOFSFrom("1,1,1,1,1,1")

            ' The two structure-geometry types leave DOFS as it was, which is all False before any
            ' other initialisation.
            Case IRobotProjectType.I_PT_STRUCTURE_GEOMETRY, IRobotProjectType.I_PT_STRUCTURE_GEOMETRY_FRAME3D

            Case Else
                InitDOFSFrom("1,1,1,1,1,1")

        End Select

    End Sub
    ''' <summary>
    ''' Reads the characters at positions 0, 2, ..., 10 of a comma-separated six-flag string, so the
    ''' string needs at least 11 characters. Any character other than "0" counts as True, e.g.
    ''' "1,0,1,0,1,0" sets UX, UZ and RY.
    ''' </summary>
    Private Sub InitDOFSFrom(ByVal sdof As String)

        For i As Integer = 0 To 5 Step 1

            If (sdof(i * 2) = "0") Then
                DOFS(i) = False
            Else
                DOFS(i) = True
            End If
        Next

    End Sub
    ''' <summary>
    ''' Copies one value from a row by result id into the ByRef target; if GetValue throws, a
    ''' warning is traced and the target keeps its value, so one unreadable id does not stop the
    ''' read.
    ''' </summary>
    Private Sub SetResultValue(ByRef RBRes As Object, ByVal row As IRobotResultRow, ByVal RSAResType As Integer)
        Try
            RBRes = row.GetValue(RSAResType)
        Catch ex As Exception
            Trace.TraceWarning("RSARestype " & RSAResType.ToString & " exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns ResultsType when it is not blank, otherwise an empty string, e.g. "Static" gives
    ''' "Static" and "  " gives "".
    ''' </summary>
    Public Function RES_ProposePackageModelName(ByVal ResultsType As String) As String
        RES_ProposePackageModelName = ""

        If Trim(RES_ProposePackageModelName) <> "" And Trim(ResultsType) <> "" Then
            RES_ProposePackageModelName = RES_ProposePackageModelName & " - "
        End If

        If Trim(ResultsType) <> "" Then
            RES_ProposePackageModelName = RES_ProposePackageModelName & ResultsType
        End If

    End Function
    '
    '
    Private Sub SetAnalysisPackageHeader(ByVal analysisPackageBuilder As Autodesk.Revit.DB.ResultsBuilder.Storage.ResultsPackageBuilder, ByVal DateTimeOffset As DateTime)
        '
        Dim modelName As String = RES_AnalysisResultsModel
        ' Blank or whitespace-only names fall back to names proposed by ResultsNoRevit.
        If (Trim(modelName) = "") Then
            modelName = ResultsNoRevit.RES_ProposeAnalysisPackageModelName()
        End If
        analysisPackageBuilder.SetModelName(modelName)
        '
        Dim analysisName As String = RES_AnalysisResultsAnalysis
        If (Trim(analysisName) = "") Then
            analysisName = ResultsNoRevit.RES_ProposeAnalysisPackageAnalysisName()
        End If
        analysisPackageBuilder.SetAnalysisName(analysisName)
        '
        Dim description As String = RES_AnalysisResultsDescription
        If Trim(description) <> "" Then

        End If
        ' The description is written as stored, even when blank; the provider name set next is
        ' what RES_ErasePreviousAnalysisResults and RES_CheckPreviousAnalysisExistence match, so
        ' packages written here are the ones they find.
        analysisPackageBuilder.SetDescription(description)
        '
        analysisPackageBuilder.SetProviderName(My.Resources.R2R_ResultsPackageVendorDesc)
        analysisPackageBuilder.SetVendorDescription("Example Vendor, www.vendor.example")
        analysisPackageBuilder.SetVendorId("EXVN")
        ' The creation time is the run's RES_DateTimeOffset, the same value used in the package
        ' name.
        analysisPackageBuilder.SetCreationTime(DateTimeOffset)

    End Sub
    ''' <summary>
    ''' Same header logic as SetAnalysisPackageHeader, using the required-reinforcement fields and
    ''' proposals; the shared provider name means these packages are also found by the erase and
    ''' existence checks.
    ''' </summary>
    Private Sub SetRequiredReinforcementPackageHeader(ByVal analysisPackageBuilder As Autodesk.Revit.DB.ResultsBuilder.Storage.ResultsPackageBuilder, ByVal DateTimeOffset As DateTime)
        '
        Dim modelName As String = RES_RequiredReinforcementModel
        If (Trim(modelName) = "") Then
            modelName = ResultsNoRevit.RES_ProposeRequiredReinfPackageModelName()
        End If
        analysisPackageBuilder.SetModelName(modelName)
        '
        Dim analysisName As String = RES_RequiredReinforcementAnalysis
        If (Trim(analysisName) = "") Then
            analysisName = ResultsNoRevit.RES_ProposeRequiredReinfPackageAnalysisName()
        End If
        analysisPackageBuilder.SetAnalysisName(analysisName)
        '
        Dim description As String = RES_RequiredReinforcementDescription
        If Trim(description) <> "" Then

        End If
        analysisPackageBuilder.SetDescription(description)
        '
        analysisPackageBuilder.SetProviderName(My.Resources.R2R_ResultsPackageVendorDesc)
        analysisPackageBuilder.SetVendorDescription("Example Vendor, www.vendor.example")
        analysisPackageBuilder.SetVendorId("EXVN")
        analysisPackageBuilder.SetCreationTime(DateTimeOffset)
    End Sub
    ''' <summary>
    ''' In CurrentRobotSelection mode a number not in the Robot object selection is set to 0, which
    ''' no user-number map contains; in other modes the number is unchanged.
    ''' </summary>
    Private Sub FilterOutUnselectedRSAElement(ByRef RSAUserNumber As Integer)
        If (Revit2Robot.TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection) Then

            If (Revit2Robot.TheRobotObjectSelection.Contains(RSAUserNumber) = False) Then
                RSAUserNumber = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same rule for nodes against the Robot node selection; callers skip numbers that are not
    ''' positive.
    ''' </summary>
    Private Sub FilterOutUnselectedRSANode(ByRef RSAUserNumber As Integer)
        If (Revit2Robot.TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection) Then

            If (Revit2Robot.TheRobotNodeSelection.Contains(RSAUserNumber) = False) Then
                RSAUserNumber = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' In CurrentRevitSelection mode an element not accepted by TheFilter becomes the invalid id;
    ''' any exception while fetching or testing also gives the invalid id, so the caller skips the
    ''' element.
    ''' </summary>
    Private Sub FilterOutUnselectedRSTElement(ByRef RSTIdValue As Long)
        '
        '
        Try
            If (RSTIdValue <> ElementId.InvalidElementId.Value) Then
                If (Revit2Robot.TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection) Then
                    If Revit2Robot.TheFilter.exist(RevitUtl.TheRevitDocument.GetElement(New ElementId(RSTIdValue))) = False Then
                        RSTIdValue = ElementId.InvalidElementId.Value
                    End If
                End If
            End If
        Catch ex As Exception
            RSTIdValue = ElementId.InvalidElementId.Value
        End Try
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities; any finite value, including 0 or a negative value, is
    ''' accepted.
    ''' </summary>
    Private Function ValidDoubleValue(ByVal d As Double) As Boolean
        If Double.IsInfinity(d) Then
            Return False
        ElseIf Double.IsNaN(d) Then
            Return False
        End If
        Return True
    End Function

    Public Sub RESInit()

    End Sub

    Public Sub RESEnd()

    End Sub
End Module
