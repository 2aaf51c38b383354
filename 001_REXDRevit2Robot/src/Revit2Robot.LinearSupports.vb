' Converts Revit boundary conditions that run along curves into Robot objects and supports, and
' holds helpers used around that import. RM_ImportLinearSupport hands the curve chain either to a
' path that builds plain point arrays with a per-segment support flag, or to one that builds Robot
' line and arc segments. Both paths first try to put supports on the edges of an existing Robot
' host. Failing that, they create a new polyline or contour and label it. They share module state:
' the m_ObjNumber counter, m_PointsArray, the m_zOffset shift and the bounding box values
' m_xMin..m_zMax. The file also validates a Robot project before an update and maps Revit bar ids
' to Robot bar indices.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Collections
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Utility
Imports System.Windows.Forms
#If REV2017 Then
Imports Autodesk.Revit.DB.Structure
#End If

Partial Module Revit2Robot



    Private Sub UpdateRobotParametersWithRevitProjectName()
        ' Any failure reading or writing the project parameter is ignored, so the Robot project
        ' keeps whatever name it had.
        On Error Resume Next

        Dim sProjName As String = TheRobotParameters.GetProjectParameter("Revit Project Name")
        ' The path is written only when the parameter already holds a non-blank value, so a
        ' project with no stored name is left as it is.
        If Trim(sProjName) <> "" Then
            TheRobotParameters.SetProjectParameter("Revit Project Name", TheRevitDocument.PathName)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the user declines one of the warning prompts; in every other case it
    ''' returns True. It also reports through UpdateFromPartialSend and
    ''' m_RMProjectCreatedFromSelection whether the Robot project came from a partial send of a
    ''' Revit selection.
    ''' </summary>
    Public Function RM_ValidateProject4Update(ByRef UpdateFromPartialSend As Boolean) As Boolean
        Dim ret As Boolean = False
        ' Both flags are cleared first so that values from a previous call cannot carry over when
        ' the project no longer comes from a selection.
        m_RMProjectCreatedFromSelection = False
        UpdateFromPartialSend = False
        If TheRobotParameters.IsRMProjectCreatedFromRevitSelection Then
            m_RMProjectCreatedFromSelection = True
            If (TheRobotParameters.IsPartialSendInfo()) Then
                UpdateFromPartialSend = True
            End If

        End If
        ret = True

        ' The prompt shown depends on how the session ids stored in Revit compare with those in
        ' the Robot project.
        Select Case CheckSessionIdsMatch()
            Case CheckSessionIdResult.NoIdsInRST
                ' User tries to update from a newly created project (not yet synchronized)
                Dim sMsg1 = My.Resources.Resources.R2R_WarnUpdateToDifferentFile
                Dim sRevitProject = TheRobotParameters.GetProjectParameter("Revit Project Name")
                If MsgBox(sMsg1 & vbCr & sRevitProject & vbCr & My.Resources.Resources.R2R_AskContinue, MsgBoxStyle.YesNo, My.Resources.Resources.R2R_TITLE) <> MsgBoxResult.Yes Then
                    Return False
                Else
                    ' Generate session id's
                    StoreNewSessionIds()
                End If
            Case CheckSessionIdResult.OlderMatchInRST
                ' User tries to update from an old project 
                If Not UpdateFromPartialSend Then
                    If MsgBox(My.Resources.Resources.R2R_WarnUpdateFromOlderFile & vbCr & My.Resources.Resources.R2R_AskContinue, MsgBoxStyle.YesNo, My.Resources.Resources.R2R_TITLE) <> MsgBoxResult.Yes Then
                        Return False
                    End If
                End If
            Case CheckSessionIdResult.NoIdInRSA
                ' User tries to update from a file not created by REVIT Structure
                If MsgBox(My.Resources.Resources.R2R_WarnUpdateFromRSACreatedFile & vbCr & My.Resources.Resources.R2R_AskContinue, MsgBoxStyle.YesNo, My.Resources.Resources.R2R_TITLE) <> MsgBoxResult.Yes Then
                    Return False
                End If
            Case CheckSessionIdResult.LatestMatchInRST
                ' Everything ok.
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' Outputs are declared as Object but callers pass Double variables; with Option Strict Off the
    ''' converted values are copied back into them. Center and normal are written only for arcs, so
    ''' for a line those outputs keep the caller's previous values.
    ''' </summary>
    Public Sub GetCurveData(ByVal curve As Autodesk.Revit.DB.Curve,
                            ByRef isArc As Object,
                            ByRef xStart As Object,
                            ByRef yStart As Object,
                            ByRef zStart As Object,
                            ByRef xEnd As Object,
                            ByRef yEnd As Object,
                            ByRef zEnd As Object,
                            ByRef xCenter As Object,
                            ByRef yCenter As Object,
                            ByRef zCenter As Object,
                            ByRef xNormal As Object,
                            ByRef yNormal As Object,
                            ByRef zNormal As Object)

        Dim TheTrasform As clTransform = clTransform.Instance

        ' Start Point
        TheTrasform.PointRST2RSA(curve.GetEndPoint(0).X, _
                                    curve.GetEndPoint(0).Y, _
                                    curve.GetEndPoint(0).Z - m_zOffset, _
                                    xStart, yStart, zStart)

        ' The shared bounding box is reset to this curve's start point on each call, so afterwards
        ' it spans only the last curve passed in.
        m_xMin = xStart
        m_yMin = yStart
        m_zMin = zStart

        m_xMax = xStart
        m_yMax = yStart
        m_zMax = zStart

        ' End point 
        TheTrasform.PointRST2RSA(curve.GetEndPoint(1).X, _
                                    curve.GetEndPoint(1).Y, _
                                    curve.GetEndPoint(1).Z - m_zOffset, _
                                    xEnd, yEnd, zEnd)


        ' Each coordinate of the end point widens the min and max of its own axis.
        extendMinMax(xEnd, m_xMin, m_xMax)
        extendMinMax(yEnd, m_yMin, m_yMax)
        extendMinMax(zEnd, m_zMin, m_zMax)

        isArc = False

        If TypeOf curve Is Autodesk.Revit.DB.Arc Then
            Dim TheArc As Autodesk.Revit.DB.Arc = curve
            isArc = True

            ' Center point 
            TheTrasform.PointRST2RSA(TheArc.Center.X, _
                                        TheArc.Center.Y, _
                                        TheArc.Center.Z - m_zOffset, _
                                        xCenter, yCenter, zCenter)


            ' Normal
            TheTrasform.DirectionRST2RSA(TheArc.Normal, _
                                             xNormal, yNormal, zNormal)


        End If
    End Sub
    ''' <summary>
    ''' Uses a strict less-than on the absolute difference. For example, eq(2.0, 2.00005) is True
    ''' with the default 0.0001, while a difference equal to eps counts as not equal.
    ''' </summary>
    Private Function eq(ByVal d1 As Double, ByVal d2 As Double, Optional ByVal eps As Double = 0.0001) As Boolean
        If Math.Abs(d1 - d2) < eps Then
            eq = True
        Else
            eq = False
        End If
    End Function
    ''' <summary>
    ''' Same comparison with the looser 0.001 tolerance, so eqFat(2.0, 2.0005) is True even though
    ''' eq gives False.
    ''' </summary>
    Private Function eqFat(ByVal d1 As Double, ByVal d2 As Double) As Boolean
        Return eq(d1, d2, 0.001)
    End Function

    Public Sub SetAnalyticalArc(ByVal arc As RobotOM.RobotGeoSegmentArc, ByVal val As Boolean)
        ' Errors from the Robot COM object are ignored, so an arc whose Div cannot be read is left
        ' unchanged.
        On Error Resume Next

        Dim DIV As Object = arc.Div
        DIV.IsAnalytical = True

    End Sub

    ''' <summary>
    ''' Returns True once the condition's point has been converted into the three ByRef coordinates.
    ''' If reading Point or converting it raises an error, control jumps to the end and the result
    ''' stays False.
    ''' </summary>
    Public Function GetBoundaryConditionCoords(ByVal BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions, ByRef xStart0 As Double, ByRef yStart0 As Double, ByRef zStart0 As Double) As Boolean
        GetBoundaryConditionCoords = False

        On Error GoTo EndMethod

        clTransform.Instance.PointRST2RSA(BoundaryCondition.Point, xStart0, yStart0, zStart0)

        Return True
EndMethod:
    End Function
    
    ''' <summary>
    ''' Reads one integer parameter of the boundary condition by its built-in enum value. Any error,
    ''' a missing parameter or a non-integer storage type leaves the result False.
    ''' </summary>
    Public Function IsAreaBoundaryCondition(ByVal BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions) As Boolean
        IsAreaBoundaryCondition = False

        On Error GoTo EndMethod

        Dim StiffnessTypeParam As Parameter = TheRevitParameters.GetParameterByEnum(BoundaryCondition, CType(-1140500, BuiltInParameter))

        If Not StiffnessTypeParam Is Nothing AndAlso StiffnessTypeParam.StorageType = StorageType.Integer AndAlso StiffnessTypeParam.AsInteger() = 2 Then
            ' Area support
            IsAreaBoundaryCondition = True
        End If
EndMethod:
    End Function

    ''' <summary>
    ''' ReconstructArcs runs first, and the chain is then checked for arcs. Only chains with arcs go
    ''' to the segment-based path; chains of straight lines use the flat point-array path.
    ''' </summary>
    Public Sub RM_ImportLinearSupport(ByVal Element As Autodesk.Revit.DB.Element, ByVal curves As Autodesk.Revit.DB.CurveArray, _
                                          ByVal HostElement As Autodesk.Revit.DB.Element, ByVal BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions)
        ReconstructArcs(curves)

        If CurvesWithArcs(curves) Then
            RM_ImportLinearSupportComplex(Element, curves, HostElement, BoundaryCondition)
        Else
            RM_ImportLinearSupportSimple(Element, curves, HostElement, BoundaryCondition)
        End If

    End Sub

    ''' <summary>
    ''' Walks the curve chain into xArray/yArray/zArray through PushPoint and keeps StiffnessArray
    ''' alongside it. The flag at a point's index says whether the segment leaving that point should
    ''' carry the support. Supports go on matching edges of the Robot host when one exists;
    ''' otherwise a new polyline or contour is created.
    ''' </summary>
    Public Sub RM_ImportLinearSupportSimple(ByVal Element As Autodesk.Revit.DB.Element, ByVal curves As Autodesk.Revit.DB.CurveArray, _
                                          ByVal HostElement As Autodesk.Revit.DB.Element, ByVal BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions)
        Dim xStart, yStart, zStart As Double
        Dim xEnd, yEnd, zEnd As Double
        Dim xCenter, yCenter, zCenter As Double
        Dim xNormal, yNormal, zNormal As Double

        Dim TheRBCT_Geom As New clRBCT_Geom
        Dim isArc As Boolean

        Dim itr As System.Collections.IEnumerator = curves.ForwardIterator
        itr.Reset()
        ' bReset marks the first curve, whose start point seeds the point arrays.
        Dim bReset As Boolean = True
        Dim xPrev As Double
        Dim yPrev As Double
        Dim zPrev As Double
        Dim xArray() As Double
        Dim yArray() As Double
        Dim zArray() As Double
        Dim StiffnessArray() As Boolean
        Dim indx As Short
        Dim indxOld As Short = 0
        Dim Index As Integer = 0

        Dim revitElement2 As RobotOM.RobotObjObject
        Dim pObjEdge As RobotOM.RobotObjEdge
        Dim iSeg As Short

        Dim listOfVertices As List(Of Autodesk.Revit.DB.XYZ)

        Dim curveCount As Integer = 0

        Do While itr.MoveNext()
            If itr.Current Is Nothing Then
                Exit Do
            End If

            curveCount += 1

            'Default values
            listOfVertices = Nothing

            ' The end of the previous curve is kept so that the start of this curve can be
            ' compared with it to detect a gap in the chain.
            If Not bReset Then
                xPrev = xEnd
                yPrev = yEnd
                zPrev = zEnd
            End If
            ' indxOld records the point count before this curve, so a growth of indx shows that
            ' PushPoint really added a point.
            indxOld = indx

            GetCurveData(CType(itr.Current, Autodesk.Revit.DB.Curve), isArc, xStart, yStart, zStart, xEnd, yEnd, zEnd, xCenter, yCenter, zCenter, xNormal, yNormal, zNormal)


            If bReset Then

                Call TheRBCT_Geom.PushPoint(xStart, yStart, zStart, xArray, yArray, zArray, 0.001, True)

                indx = UBound(xArray)
                bReset = False
            Else
                Dim eq As Boolean = False
                ' A start within 0.001 on all three axes of the previous end continues the chain,
                ' so no extra point is pushed for it.
                If Math.Abs(xStart - xPrev) < 0.001 AndAlso Math.Abs(yStart - yPrev) < 0.001 AndAlso Math.Abs(zStart - zPrev) < 0.001 Then
                    eq = True
                End If
                If Not eq Then
                    ' A gap exists, so the segment leaving the previous end point is flagged
                    ' False. For curves (0,0,0)-(1,0,0) and (2,0,0)-(3,0,0) the points 0,1,2,3 get
                    ' flags True, False, True, True, and the bridging segment from 1 to 2 gets no
                    ' support.
                    StiffnessArray(indx - 1) = False
                    Call TheRBCT_Geom.PushPoint(xStart, yStart, zStart, xArray, yArray, zArray, 0.001, True)
                    indx = UBound(xArray)
                End If
            End If

            ' The flag is set only when the array grew; ReDim Preserve keeps the earlier flags
            ' while making room for the new point.
            If indx > indxOld Then
                ReDim Preserve StiffnessArray(indx)
                StiffnessArray(indx - 1) = True
            End If

            'Create new Polyline if existing any Vertex on the edge
            If Not listOfVertices Is Nothing AndAlso listOfVertices.Count > 2 Then
                For iv As Short = 1 To listOfVertices.Count - 2
                    Dim newPoint As Autodesk.Revit.DB.XYZ = clTransform.Instance.PointRST2RSA(listOfVertices(iv))
                    Call TheRBCT_Geom.PushPoint(newPoint.X, newPoint.Y, newPoint.Z, xArray, yArray, zArray, 0.001, True)

                    m_ObjNumber = m_ObjNumber + 1
                    Index = m_ObjNumber
                    m_PointsArray.SetSize(2)
                    indx = UBound(xArray)

                    m_PointsArray.Set(1, xArray(indx - 2), yArray(indx - 2), zArray(indx - 2))
                    m_PointsArray.Set(2, xArray(indx - 1), yArray(indx - 1), zArray(indx - 1))

                    m_ObjServ.CreatePolyline(m_ObjNumber, m_PointsArray)
                Next
            End If

            indxOld = indx
            ' The end point is pushed with the same 0.001 tolerance, and its flag is set only if a
            ' point was really added.
            Call TheRBCT_Geom.PushPoint(xEnd, yEnd, zEnd, xArray, yArray, zArray, 0.001, True)

            indx = UBound(xArray)
            If indx > indxOld Then
                ReDim Preserve StiffnessArray(indx)
                StiffnessArray(indx - 1) = True
            End If
        Loop

        ' Point indices 0 to indx-1 are copied into the 1-based m_PointsArray, which is used both
        ' for edge matching and for any new object.
        If indx > 0 Then 'indx = 0 when there is no line
            m_PointsArray.SetSize(indx)

            Dim i As Short
            For i = 0 To CShort(indx - 1)
                m_PointsArray.Set(i + 1, xArray(i), yArray(i), zArray(i))
            Next i

            Dim bAreaBoundaryCondition As Boolean = IsAreaBoundaryCondition(BoundaryCondition)

            Dim OtherElement As RobotOM.RobotObjObject = Nothing

            Dim pEdgeCol As RobotOM.IRobotCollection = Nothing
            Dim bSupportCreated As Boolean = False
            Dim bSupportCreatedAsArea As Boolean = False

            ' Looks up the Robot object that corresponds to the Revit host and, when there is one,
            ' its edge collection.
            GetRMHostAndEdges(HostElement, OtherElement, pEdgeCol)

            If Not pEdgeCol Is Nothing Then
                'Check if Wall, Floor (Slab), Pad, Foundation Slab
                If bAreaBoundaryCondition Then
                    BoundaryConditions.BoundaryConditionsDefineSurfaceInRM(BoundaryCondition, OtherElement, OtherElement.UniqueId)
                    bSupportCreatedAsArea = True
                Else
                    ' Each host edge is matched geometrically against the point chain. A positive
                    ' result is a 1-based segment index, and a support is added only when that
                    ' segment's flag is True, so gap segments get none.
                    For iSeg = 1 To CShort(pEdgeCol.Count)
                        pObjEdge = pEdgeCol.Get(iSeg)
                        Dim edgeIndex As Integer = GetEdgeIndexBasedOnGeometricalComparison(pObjEdge, m_PointsArray)

                        If edgeIndex > 0 AndAlso StiffnessArray(edgeIndex - 1) = True Then

                            BoundaryConditions.BoundaryConditionsDefineLinearInRM(BoundaryCondition, OtherElement.Number, OtherElement.UniqueId, pObjEdge)
                            bSupportCreated = True
                        End If
                    Next

                End If
            Else
                ' With no edge collection, an area condition can still land on the Robot objects
                ' found through the host's ids; an index of 0 from FindWithId means the object is
                ' absent and it is skipped.
                If bAreaBoundaryCondition And Not HostElement Is Nothing Then
                    'Is wall staircase boundary condition
                    Dim wallsIds As List(Of Integer) = Nothing
                    GetRMHostsIds(HostElement, wallsIds)
                    If Not wallsIds Is Nothing AndAlso wallsIds.Count > 0 Then
                        For Each id As Integer In wallsIds
                            Dim objIndex As Integer = m_ObjServ.FindWithId(id)
                            If objIndex > 0 Then
                                OtherElement = m_ObjServ.Get(objIndex)
                                BoundaryConditions.BoundaryConditionsDefineSurfaceInRM(BoundaryCondition, OtherElement, OtherElement.UniqueId)
                                bSupportCreatedAsArea = True
                            End If
                        Next
                    End If
                End If

                If Not bSupportCreatedAsArea Then
                    ' Clearing HostElement forces the fallback below to build a new object for the
                    ' support.
                    HostElement = Nothing
                End If
            End If
            'Create new Polyline if host not created, or the linear Stiffness not defined
            If HostElement Is Nothing Or (Not bSupportCreated And Not bSupportCreatedAsArea) Then

                ' The shared m_ObjNumber counter is advanced so that the new object takes the next
                ' number.
                m_ObjNumber = m_ObjNumber + 1
                Index = m_ObjNumber

                If Index <> 0 Then
                    ' An area condition becomes a closed contour carrying a surface support.
                    ' Otherwise an open polyline is built, and its edges receive linear supports.
                    If bAreaBoundaryCondition Then
                        m_ObjServ.CreateContour(m_ObjNumber, m_PointsArray)
                    Else
                        m_ObjServ.CreatePolyline(m_ObjNumber, m_PointsArray)
                    End If

                    revitElement2 = m_ObjServ.Get(Index)
                    If Not revitElement2 Is Nothing Then

                        If bAreaBoundaryCondition Then
                            BoundaryConditions.BoundaryConditionsDefineSurfaceInRM(BoundaryCondition, revitElement2, revitElement2.UniqueId)
                        Else
                            Dim myEdges As RobotOM.RobotObjEdgeCollection = revitElement2.Main.Edges

                            For iSeg = 1 To CShort(myEdges.Count)
                                pObjEdge = myEdges.Get(iSeg)

                                ' The new polyline's edges follow m_PointsArray in order, so edge
                                ' iSeg lines up with flag iSeg-1 and gap segments are skipped here
                                ' as well.
                                If StiffnessArray(iSeg - 1) = True Then
                                    BoundaryConditions.BoundaryConditionsDefineLinearInRM(BoundaryCondition, revitElement2.Number, revitElement2.UniqueId, pObjEdge)
                                End If
                            Next
                        End If

                        revitElement2.Update()
                    End If
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Builds a list of Robot geometry segments in which each segment is stored by its start point
    ''' P1, so the next segment's P1 is its end. Arcs replace the segment that begins at the arc
    ''' start with an arc segment through a point on the arc. The list either matches host edges or
    ''' becomes the geometry of a new polyline or contour labelled with REVIT_FOOTING.
    ''' </summary>
    Public Sub RM_ImportLinearSupportComplex(ByVal Element As Autodesk.Revit.DB.Element, ByVal curves As Autodesk.Revit.DB.CurveArray, _
                                          ByVal HostElement As Autodesk.Revit.DB.Element, ByVal BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions)
        Dim xStart, yStart, zStart As Double
        Dim xEnd, yEnd, zEnd As Double
        Dim xCenter, yCenter, zCenter As Double
        Dim xNormal, yNormal, zNormal As Double

        Dim isArc As Boolean

        Dim itr As System.Collections.IEnumerator = curves.ForwardIterator
        itr.Reset()
        Dim bReset As Boolean = True

        Dim plLine As New RobotOM.RobotGeoPolyline

        Dim mySegments() As RobotOM.RobotGeoSegment
        Dim mySegment As RobotOM.RobotGeoSegment
        Dim mySegmentArc As RobotOM.RobotGeoSegmentArc

        Dim indx As Short = 0
        Dim Index As Integer = 0

        Dim revitElement As RobotOM.RobotObjObject

        Dim iSeg As Short
        Dim pObjEdge As RobotOM.RobotObjEdge
        Do While itr.MoveNext()
            If itr.Current Is Nothing Then
                Exit Do
            End If

            GetCurveData(CType(itr.Current, Autodesk.Revit.DB.Curve), isArc, xStart, yStart, zStart, xEnd, yEnd, zEnd, xCenter, yCenter, zCenter, xNormal, yNormal, zNormal)

            If bReset Then

                ' The first curve starts the list with one line segment at its start point. The
                ' array is then grown so that one empty slot always stays beyond the next free
                ' one.
                plLine.Clear()
                indx = 0

                mySegment = New RobotOM.RobotGeoSegmentLine
                ReDim mySegments(1)
                mySegments(UBound(mySegments) - 1) = mySegment
                ReDim Preserve mySegments(UBound(mySegments) + 1)

                mySegment.P1.Set(xStart, yStart, zStart)

                indx = 1

                bReset = False
            End If

            If isArc Then
                Dim xpArc As Double
                Dim ypArc As Double
                Dim zpArc As Double
                ' GetPointOnArc gives an intermediate point on the arc from its ends, center and
                ' normal; the arc segment is defined by its start P1 and this point P2.
                Call GetPointOnArc(xStart, yStart, zStart, xEnd, yEnd, zEnd, xCenter, yCenter, zCenter, xNormal, yNormal, zNormal, xpArc, ypArc, zpArc, False)

                ' Arc
                mySegmentArc = New RobotOM.RobotGeoSegmentArc

                ' Note that the first part of the contour should be a line, and today we add the arc at the end.
                ' This should be changed in order to have the arc properly defined in the contour.
                mySegment = mySegments(UBound(mySegments) - 2)
                mySegmentArc.P2.Set(xpArc, ypArc, zpArc)
                mySegmentArc.P1.Set(xStart, yStart, zStart)
                SetAnalyticalArc(mySegmentArc, True)

                mySegments(UBound(mySegments) - 2) = Nothing
                mySegments(UBound(mySegments) - 2) = mySegmentArc

            End If

            ' Segment
            mySegment = New RobotOM.RobotGeoSegmentLine
            ' Every curve appends a segment starting at its end point, and indx counts the filled
            ' slots 0 to indx-1.
            mySegments(UBound(mySegments) - 1) = mySegment

            ReDim Preserve mySegments(UBound(mySegments) + 1)

            mySegment.P1.Set(xEnd, yEnd, zEnd)

            indx = indx + 1
        Loop

        Dim bAreaBoundaryCondition As Boolean = IsAreaBoundaryCondition(BoundaryCondition)

        Dim OtherElement As RobotOM.RobotObjObject = Nothing
        Dim pEdgeCol As RobotOM.IRobotCollection = Nothing
        Dim bSupportCreatedAsLinear As Boolean = False
        Dim bSupportCreatedAsArea As Boolean = False

        GetRMHostAndEdges(HostElement, OtherElement, pEdgeCol)

        If Not pEdgeCol Is Nothing Then
            'Check if Wall, Floor (Slab), Pad, Foundation Slab
            If bAreaBoundaryCondition Then
                BoundaryConditions.BoundaryConditionsDefineSurfaceInRM(BoundaryCondition, OtherElement, OtherElement.UniqueId)
                bSupportCreatedAsArea = True
            Else
                ' Only the segment start points are used for edge matching; any matching host edge
                ' gets a support, since this path keeps no per-segment flags.
                m_PointsArray.SetSize(indx)
                For i As Short = 0 To CShort(indx - 1)
                    m_PointsArray.Set(i + 1, mySegments(i).P1.X, mySegments(i).P1.Y, mySegments(i).P1.Z)
                Next
                For iSeg = 1 To CShort(pEdgeCol.Count)
                    pObjEdge = pEdgeCol.Get(iSeg)

                    If GetEdgeIndexBasedOnGeometricalComparison(pObjEdge, m_PointsArray) > 0 Then
                        BoundaryConditions.BoundaryConditionsDefineLinearInRM(BoundaryCondition, OtherElement.Number, OtherElement.UniqueId, pObjEdge)

                        bSupportCreatedAsLinear = True
                    End If
                Next
            End If
        Else
            If bAreaBoundaryCondition And Not HostElement Is Nothing Then
                'Is wall staircase boundary condition
                Dim wallsIds As List(Of Integer) = Nothing
                GetRMHostsIds(HostElement, wallsIds)
                If Not wallsIds Is Nothing AndAlso wallsIds.Count > 0 Then
                    For Each id As Integer In wallsIds
                        Index = m_ObjServ.FindWithId(id)
                        If Index > 0 Then
                            OtherElement = m_ObjServ.Get(Index)
                            BoundaryConditions.BoundaryConditionsDefineSurfaceInRM(BoundaryCondition, OtherElement, OtherElement.UniqueId)
                            bSupportCreatedAsArea = True
                        End If
                    Next
                End If
            End If

            If Not bSupportCreatedAsArea Then
                ' Clearing HostElement forces a new object to be built below.
                HostElement = Nothing
            End If
        End If

        'Create new Polyline if host not created, or the linear Stiffness not defined
        If HostElement Is Nothing Or (Not bSupportCreatedAsLinear And Not bSupportCreatedAsArea) Then

            m_ObjNumber = m_ObjNumber + 1
            Index = m_ObjNumber

            ' The object is created directly under the next number, and its geometry is assigned
            ' from the segments afterwards.
            revitElement = m_ObjServ.Create(m_ObjNumber)


            If bAreaBoundaryCondition Then

                Dim plLineCont As New RobotOM.RobotGeoContour
                For i As Short = 0 To CShort(indx - 1)
                    mySegment = mySegments(i)
                    plLineCont.Add(mySegment)
                Next
                plLineCont.Initialize()
                revitElement.Main.Geometry = plLineCont
                ' The contour for an area condition is set with Meshed -1 and the open polyline
                ' with Meshed 0; each geometry is initialised before the object itself.
                revitElement.Main.Attribs.Meshed = -1
                revitElement.Initialize()
                plLineCont = Nothing
            Else
                For i As Short = 0 To CShort(indx - 1)
                    mySegment = mySegments(i)
                    plLine.Add(mySegment)
                Next
                plLine.Initialize()
                revitElement.Main.Geometry = plLine
                revitElement.Main.Attribs.Meshed = 0
                revitElement.Initialize()

                plLine = Nothing
            End If


            If Index <> 0 Then
                ' The object is fetched again by number before labelling. An area condition labels
                ' the whole object, while a linear one labels each edge with REVIT_FOOTING.
                revitElement = m_ObjServ.Get(Index)
                If Not revitElement Is Nothing Then
                    If bAreaBoundaryCondition Then
                        revitElement.SetLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT, REVIT_FOOTING)
                    Else
                        Dim myEdges As RobotOM.RobotObjEdgeCollection = revitElement.Main.Edges

                        For iSeg = 1 To CShort(myEdges.Count)
                            pObjEdge = myEdges.Get(iSeg)
                            pObjEdge.SetLabel(RobotOM.IRobotLabelType.I_LT_SUPPORT, REVIT_FOOTING)
                        Next
                    End If

                    revitElement.Update()
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the Robot bar index, not its id, for a Revit element found in RSId2RMId with a
    ''' positive id that the bar server can locate. In every other case it returns defaultMapping,
    ''' and an error keeps the value assigned so far.
    ''' </summary>
    Public Function MapBarRS2RM(ByVal Element As Integer, ByVal defaultMapping As Integer) As Integer
        On Error GoTo EndMethod:

        MapBarRS2RM = defaultMapping
        If TheMapping.RSId2RMId.ContainsKey(Element) Then
            Dim id As Integer = TheMapping.RSId2RMId(Element)
            If id > 0 Then

                Dim indx As Integer = m_BarServ.FindWithId(id)

                If indx > 0 Then
                    MapBarRS2RM = indx 'Preffer indx otherwise call Get 
                End If
            End If
        End If
EndMethod:
    End Function

End Module
