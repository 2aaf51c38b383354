' Compares Revit structural elements with their Robot analysis counterparts and moves the Revit
' elements onto the analysis geometry. Each compare method builds a clChangeItem from both
' geometries and stores it in dChanges under the Revit element id. AutoAssignActions then grades
' each stored item by size and marks it for an analytical change. ApplyModelChanges applies them,
' panels before bars, and logs a warning for big changes. UpdateEpsilons must run before grading;
' otherwise the generation tolerance stays 0.0 and every positive deviation ranks at least medium.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RobotOM

Public Class clChangesCollector

    ''' <summary>
    ''' Registered changes keyed by Revit element id value; Add throws if the same element is
    ''' registered twice.
    ''' </summary>
    Public dChanges As SortedDictionary(Of Integer, clChangeItem)
    ''' <summary>
    ''' Cache of Robot node positions keyed by node number: Key tells whether the node existed,
    ''' Value is its position already transformed into Revit coordinates (Nothing when missing).
    ''' </summary>
    Private dRSANodes As SortedDictionary(Of Integer, KeyValuePair(Of Boolean, XYZ))
    ''' <summary>
    ''' Deviations at or above this tolerance rank as big changes; UpdateEpsilons resets
    ''' non-positive values to the default.
    ''' </summary>
    Public RST_AMEpsilon As Double = RST_AMEpsilonDefault

    Public Const RST_AMEpsilonDefault As Double = 0.3
    Public Const RSA_ModelGenerationEpsilonDefault As Double = 0.001
    ''' <summary>
    ''' Starts at 0.0, so it only takes its default or derived value once UpdateEpsilons has run.
    ''' </summary>
    Public RSA_ModelGenerationEpsilon As Double = 0.0

    ''' <summary>
    ''' Registers a bar change by comparing the family instance's location curve with a straight
    ''' line between the two Robot end points, which are used without coordinate transformation.
    ''' </summary>
    Public Sub CompareElementsAndRegisterBarChanges(ByVal FamilyInstance As Autodesk.Revit.DB.FamilyInstance,
                                                    ByVal RSABarNumber As Integer,
                                                    ByVal RSAStorey As String,
                                                    ByVal RSAStartPoint As Double(),
                                                    ByVal RSAEndPoint As Double())

        Dim RSTCurve As Curve = RevitUtlCommon.GetFamilyInstanceCurveFromLocation(FamilyInstance)
        Dim RSAStartPointXYZ As XYZ = New XYZ(RSAStartPoint(0), RSAStartPoint(1), RSAStartPoint(2))
        Dim RSAEndPointXYZ As XYZ = New XYZ(RSAEndPoint(0), RSAEndPoint(1), RSAEndPoint(2))
        Dim RSACurve As Curve = Nothing

        Try
            ' Line.CreateBound throws when the points coincide or are too close; the catch turns
            ' that into Nothing so the bar is silently not registered.
            RSACurve = Line.CreateBound(RSAStartPointXYZ, RSAEndPointXYZ)
        Catch ex As Exception
            RSACurve = Nothing
        End Try

        ' Jj pro jistotu jet zde dvakrt
        If (RSACurve IsNot Nothing) And (RSTCurve IsNot Nothing) Then
            ' Only items whose CMPType evaluates true are stored; the rest are dropped.
            Dim changeItem As New clChangeItem(FamilyInstance, RSTCurve, RSABarNumber, RSACurve, RSAStorey)
            If changeItem.CMPType Then dChanges.Add(FamilyInstance.Id.Value, changeItem)
        End If

    End Sub

    ''' <summary>
    ''' Registers a panel change by rebuilding the Robot contour as a Revit curve loop and comparing
    ''' it with the Revit slab or wall outline.
    ''' </summary>
    Public Sub CompareElementsAndRegisterPanelChanges(ByVal Element As Autodesk.Revit.DB.Element, ByVal RSAObject As RobotObjObject, ByVal RSAStorey As String)
        Dim RSTCurveLoop As CurveLoop = New CurveLoop

        ' Only single-part objects with a contour geometry of at least two segments yield curves;
        ' otherwise the rebuilt loop stays empty but the item may still be compared.
        If RSAObject.PartsCount = 1 Then
            Dim mainPart As RobotObjPartMain = RSAObject.Main
            If mainPart.Geometry IsNot Nothing Then
                If mainPart.Geometry.Type = IRobotGeoObjectType.I_GOT_CONTOUR Then
                    Dim Cnt As RobotGeoContour = mainPart.Geometry
                    Dim RSTCurve As Curve
                    Dim RSAStartPoint As XYZ = New XYZ(0, 0, 0)
                    Dim RSAEndPoint As XYZ = New XYZ(0, 0, 0)
                    Dim RSAMidPoint As XYZ = New XYZ(0, 0, 0)

                    If Cnt IsNot Nothing Then
                        Dim nSegments As Integer = Cnt.Segments.Count
                        If nSegments > 1 Then
                            Dim Segment1 As RobotGeoSegment
                            Dim Segment1Arc As RobotGeoSegmentArc
                            Dim Segment2 As RobotGeoSegment
                            ' Robot segment collections are 1-based; each segment runs from its
                            ' own P1 to the next segment's P1, and the last wraps to segment 1.
                            ' With 3 segments the pairs are (1,2), (2,3), (3,1), closing the loop.
                            For i As Integer = 2 To nSegments + 1
                                Segment1 = Cnt.Segments.Get(i - 1)
                                If i <= nSegments Then
                                    Segment2 = Cnt.Segments.Get(i)
                                Else
                                    Segment2 = Cnt.Segments.Get(1)
                                End If

                                If (Segment1 IsNot Nothing) And (Segment2 IsNot Nothing) Then
                                    RSAStartPoint = clTransform.Instance.PointRSA2RST(Segment1.P1.X, Segment1.P1.Y, Segment1.P1.Z)
                                    RSAEndPoint = clTransform.Instance.PointRSA2RST(Segment2.P1.X, Segment2.P1.Y, Segment2.P1.Z)

                                    RSTCurve = Nothing
                                    ' Segment types other than line and arc produce no curve and
                                    ' are not appended.
                                    If Segment1.Type = IRobotGeoSegmentType.I_GST_LINE Then
                                        RSTCurve = Line.CreateBound(RSAStartPoint, RSAEndPoint)
                                    ElseIf Segment1.Type = IRobotGeoSegmentType.I_GST_ARC Then
                                        Segment1Arc = Segment1
                                        If Segment1Arc IsNot Nothing Then
                                            ' For an arc segment P2 serves as the point the arc
                                            ' passes through, so Arc.Create gets both ends plus
                                            ' that interior point.
                                            RSAMidPoint = clTransform.Instance.PointRSA2RST(Segment1Arc.P2.X, Segment1Arc.P2.Y, Segment1Arc.P2.Z)
                                            RSTCurve = Arc.Create(RSAStartPoint, RSAEndPoint, RSAMidPoint)
                                        End If
                                    End If

                                    If RSTCurve IsNot Nothing Then
                                        RSTCurveLoop.Append(RSTCurve)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

        ' Pokud se smj uplatovat zmny, zapamatuj si je
        Dim RSACurveLoop As CurveLoop = Nothing

        ' Despite their names, RSACurveLoop and RSATypeName receive the Revit element's own first
        ' loop and type name; elements that are neither Floor nor Wall leave the loop Nothing and
        ' register nothing.
        Dim RSATypeName As String = ""
        If TypeOf Element Is Autodesk.Revit.DB.Floor Then
            Dim Slab As Autodesk.Revit.DB.Floor = Element
            If (Slab.FloorType IsNot Nothing) AndAlso (Slab.FloorType.Name IsNot Nothing) Then
                RSATypeName = Slab.FloorType.Name
            End If
            ' FirstOrDefault gives Nothing when the element has no loops, which skips registration
            ' below.
            RSACurveLoop = Slab.GetLoops().FirstOrDefault()
        ElseIf TypeOf Element Is Autodesk.Revit.DB.Wall Then
            Dim Wall As Autodesk.Revit.DB.Wall = Element
            If (Wall.WallType IsNot Nothing) AndAlso (Wall.WallType.Name IsNot Nothing) Then
                RSATypeName = Wall.WallType.Name
            End If
            RSACurveLoop = Wall.GetLoops().FirstOrDefault()
        End If

        If RSACurveLoop IsNot Nothing Then
            Dim changeItem As New clChangeItem(Element, RSACurveLoop, RSATypeName, RSAObject.Number, RSTCurveLoop, RSAStorey)
            If changeItem.CMPType Then dChanges.Add(Element.Id.Value, changeItem)
        End If

    End Sub

    ''' <summary>
    ''' Returns True on the first item marked for a physical or analytical model change; if none is
    ''' found the function's default False is returned.
    ''' </summary>
    Public Function AnyModelChanges() As Boolean
        Dim changeItem As clChangeItem
        Dim Enum1 As SortedDictionary(Of Integer, clChangeItem).Enumerator = dChanges.GetEnumerator
        While Enum1.MoveNext()
            changeItem = Enum1.Current.Value
            If (changeItem.CMPAction = clChangeItem.CMPActions.CMPPhysicalModelChange) Or (changeItem.CMPAction = clChangeItem.CMPActions.CMPAnalyticalModelChange) Then
                AnyModelChanges = True
                Exit While
            End If
        End While
    End Function

    ''' <summary>
    ''' Two passes over the same items: floors, walls and structural foundations are applied first,
    ''' then structural columns and framing. Items in any other category are never applied.
    ''' </summary>
    Public Sub ApplyModelChanges()

        For Each RSTId As Integer In dChanges.Keys
            Dim changeItem As clChangeItem = dChanges.Item(RSTId)
            If RevitCategories.IsRevitCategory(changeItem.RSTTypeId, BuiltInCategory.OST_Floors) Or RevitCategories.IsRevitCategory(changeItem.RSTTypeId, BuiltInCategory.OST_Walls) Or RevitCategories.IsRevitCategory(changeItem.RSTTypeId, BuiltInCategory.OST_StructuralFoundation) Then
                ApplyModelChange2Panel(RSTId, changeItem)
            End If
        Next
        For Each RSTId As Integer In dChanges.Keys
            Dim changeItem As clChangeItem = dChanges.Item(RSTId)
            If RevitCategories.IsRevitCategory(changeItem.RSTTypeId, BuiltInCategory.OST_StructuralColumns) Or RevitCategories.IsRevitCategory(changeItem.RSTTypeId, BuiltInCategory.OST_StructuralFraming) Then
                ApplyModelChange2Bar(RSTId, changeItem)
            End If
        Next
    End Sub

    Private Sub ApplyModelChange2Bar(ByVal RSTId As Integer, ByVal changeItem As clChangeItem)
        Dim Element As Autodesk.Revit.DB.Element = Nothing

        ' Only analytical-change items look up and move the element; for any other action Element
        ' stays Nothing, so RegisterChangeInElement logs nothing.
        If changeItem.CMPAction = clChangeItem.CMPActions.CMPAnalyticalModelChange Then
            ApplyAnalyticalChange2Bar(RSTId, Element, changeItem)
        End If

        RegisterChangeInElement(Element, changeItem)

    End Sub

    Private Sub ApplyModelChange2Panel(ByVal RSTId As Integer, ByVal changeItem As clChangeItem)
        Dim Element As Autodesk.Revit.DB.Element = Nothing

        If changeItem.CMPAction = clChangeItem.CMPActions.CMPAnalyticalModelChange Then
            ApplyAnalyticalChange2Panel(RSTId, Element, changeItem)
        End If

        RegisterChangeInElement(Element, changeItem)

    End Sub

    ''' <summary>
    ''' Moves a Revit element onto a Robot bar's end nodes. Node positions are fetched once and
    ''' cached in dRSANodes, including a (False, Nothing) entry for missing nodes so they are not
    ''' queried again. The element is moved only when both nodes exist; otherwise False is returned.
    ''' </summary>
    Public Function EnsureAMLinePlacement(ByRef element As Element, ByRef rsaBar As RobotBar, Optional FirstPlacementFailure As Boolean = False) As Boolean
        Dim boolResult As Boolean = False

        Dim RSAStartNodeNumber As Integer = rsaBar.StartNode
        Dim RSAEndNodeNumber As Integer = rsaBar.EndNode
        Dim revitStartPoint As XYZ
        Dim revitEndPoint As XYZ

        If Not dRSANodes.ContainsKey(RSAStartNodeNumber) Then
            If Revit2Robot.m_NodServ.Exist(RSAStartNodeNumber) Then
                Dim rsaStartNode As RobotNode = Revit2Robot.m_NodServ.Get(RSAStartNodeNumber)
                revitStartPoint = clTransform.Instance.PointRSA2RST(rsaStartNode.X, rsaStartNode.Y, rsaStartNode.Z)
                Dim kvp As KeyValuePair(Of Boolean, XYZ) = New KeyValuePair(Of Boolean, XYZ)(True, revitStartPoint)
                dRSANodes.Add(RSAStartNodeNumber, kvp)
            Else
                Dim kvp As KeyValuePair(Of Boolean, XYZ) = New KeyValuePair(Of Boolean, XYZ)(False, Nothing)
                dRSANodes.Add(RSAStartNodeNumber, kvp)
            End If
        End If

        If Not dRSANodes.ContainsKey(RSAEndNodeNumber) Then
            If Revit2Robot.m_NodServ.Exist(RSAEndNodeNumber) Then
                Dim rsaEndNode As RobotNode = Revit2Robot.m_NodServ.Get(RSAEndNodeNumber)
                revitEndPoint = clTransform.Instance.PointRSA2RST(rsaEndNode.X, rsaEndNode.Y, rsaEndNode.Z)
                Dim kvp As KeyValuePair(Of Boolean, XYZ) = New KeyValuePair(Of Boolean, XYZ)(True, revitEndPoint)
                dRSANodes.Add(RSAEndNodeNumber, kvp)
            Else
                Dim kvp As KeyValuePair(Of Boolean, XYZ) = New KeyValuePair(Of Boolean, XYZ)(False, Nothing)
                dRSANodes.Add(RSAEndNodeNumber, kvp)
            End If
        End If

        If dRSANodes.ContainsKey(RSAStartNodeNumber) And dRSANodes.ContainsKey(RSAEndNodeNumber) Then
            Dim kvpStartPoint As KeyValuePair(Of Boolean, XYZ) = dRSANodes(RSAStartNodeNumber)
            Dim kvpEndPoint As KeyValuePair(Of Boolean, XYZ) = dRSANodes(RSAEndNodeNumber)

            If (kvpStartPoint.Key = True) And (kvpEndPoint.Key = True) Then
                revitStartPoint = kvpStartPoint.Value
                revitEndPoint = kvpEndPoint.Value
                boolResult = EnsureAMLinePlacement(element, revitStartPoint, revitEndPoint, FirstPlacementFailure)
            End If
        End If

        Return boolResult
    End Function

    ''' <summary>
    ''' Retries placement for the same bar with FirstPlacementFailure set to True.
    ''' </summary>
    Public Function HandleEnsureAMLinePlacementFailure(ByRef element As Element, ByRef rsaBar As RobotBar) As Boolean
        Dim boolResult As Boolean = EnsureAMLinePlacement(element, rsaBar, True)
        Return boolResult
    End Function

    ''' <summary>
    ''' Returns the result of moving the element; anything that is not a FamilyInstance is left
    ''' untouched and yields False.
    ''' </summary>
    Public Function EnsureAMLinePlacement(ByRef element As Element, ByVal startPoint As XYZ, ByVal endPoint As XYZ, Optional FirstPlacementFailure As Boolean = False) As Boolean
        Dim f_bResult As Boolean = False
        ' The beam, column or brace is moved onto the analysis bar's ends.
        If TypeOf element Is FamilyInstance Then f_bResult = RevitUtlCommon.MoveRevitElement(CType(element, FamilyInstance), {startPoint.X, startPoint.Y, startPoint.Z}, {endPoint.X, endPoint.Y, endPoint.Z})

        Return f_bResult
    End Function

    Public Shared Sub EnsureAMContourPlacement(ByRef element As Element, ByVal RSAContour As CurveLoop)
        ' The slab or wall takes the analysis panel's contour as its outline.
        If TypeOf element Is Floor Then CType(element, Floor).SetBoundary(RSAContour)
        If TypeOf element Is Wall Then CType(element, Wall).SetBoundary(RSAContour)
    End Sub

    ''' <summary>
    ''' Resolves the element by id when the caller passed Nothing, so the ByRef argument carries the
    ''' found element back to ApplyModelChange2Bar for the warning log.
    ''' </summary>
    Private Sub ApplyAnalyticalChange2Bar(ByVal RSTId As Integer, ByRef element As Element, ByVal changeItem As clChangeItem)

        If element Is Nothing Then
            element = RevitUtlCommon.GetRevitElementByIdValue(RSTId)
        End If

        If element IsNot Nothing Then
            ' The stored Robot end points go through the Robot-to-Revit transform before the
            ' element is moved.
            EnsureAMLinePlacement(element, clTransform.Instance.PointRSA2RST(changeItem.RSAPoint1(0), changeItem.RSAPoint1(1), changeItem.RSAPoint1(2)), clTransform.Instance.PointRSA2RST(changeItem.RSAPoint2(0), changeItem.RSAPoint2(1), changeItem.RSAPoint2(2)), False)
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the stored Robot polygon as a closed loop of straight lines and applies it as the
    ''' element's boundary.
    ''' </summary>
    Private Sub ApplyAnalyticalChange2Panel(ByVal RSTId As Integer, ByRef element As Element, ByVal changeItem As clChangeItem)

        If element Is Nothing Then
            element = RevitUtlCommon.GetRevitElementByIdValue(RSTId)
        End If

        If element IsNot Nothing Then

            Dim f_oCurveLoop As CurveLoop = New CurveLoop
            ' RSAPoints is indexed by coordinate (0=X, 1=Y, 2=Z) and then by point. Each point is
            ' joined to the next and the last back to the first. With nPoints = 4 the lines are
            ' 0-1, 1-2, 2-3, 3-0, so arcs from the original contour become chords.
            For RSAPointIndex1 As Integer = 0 To changeItem.nPoints - 1
                Dim RSAPointIndex2 As Integer = RSAPointIndex1
                Dim RSAPointIndex3 As Integer = RSAPointIndex1 + 1
                If RSAPointIndex3 >= changeItem.nPoints Then
                    RSAPointIndex3 = 0
                End If
                Dim rstLine As Line = Line.CreateBound(clTransform.Instance.PointRSA2RST(changeItem.RSAPoints(0)(RSAPointIndex2), changeItem.RSAPoints(1)(RSAPointIndex2), changeItem.RSAPoints(2)(RSAPointIndex2)),
                                                       clTransform.Instance.PointRSA2RST(changeItem.RSAPoints(0)(RSAPointIndex3), changeItem.RSAPoints(1)(RSAPointIndex3), changeItem.RSAPoints(2)(RSAPointIndex3)))
                f_oCurveLoop.Append(rstLine)
            Next

            EnsureAMContourPlacement(element, f_oCurveLoop)
        End If

    End Sub

    ''' <summary>
    ''' The element argument is Nothing whenever the lookup was skipped or failed, which suppresses
    ''' the warning.
    ''' </summary>
    Private Sub RegisterChangeInElement(ByVal element As Element, ByVal changeItem As clChangeItem)

        ' A warning is logged only for big changes (range value 0) whose element was found.
        If changeItem.CMPRange = 0 AndAlso element IsNot Nothing Then
            Revit2Robot.TheLog.AddWarning(String.Format(My.Resources.R2R_WarnAnalyticalModelExceeded, String.Format("{0} ({1})", element.Name, element.Id.Value)), 0)
        End If

    End Sub


    ''' <summary>
    ''' Both dictionaries must exist before any compare or placement call, since those methods add
    ''' to them without checking.
    ''' </summary>
    Public Sub New()
        dChanges = New SortedDictionary(Of Integer, clChangeItem)
        dRSANodes = New SortedDictionary(Of Integer, KeyValuePair(Of Boolean, XYZ))
    End Sub

    ''' <summary>
    ''' Enforces RSA_ModelGenerationEpsilon &lt; RST_AMEpsilon. With the defaults 0.3 and 0.001
    ''' nothing changes. If RST_AMEpsilon is 0.3 and the generation value is 0.5, the generation
    ''' value becomes 0.03.
    ''' </summary>
    Public Sub UpdateEpsilons()
        'Logika nastaven Epsilony:

        ' Pokud je Epsilon <= NULA, nastav defaultn hodnotu
        If (RST_AMEpsilon <= 0) Then
            RST_AMEpsilon = clChangesCollector.RST_AMEpsilonDefault
        End If

        ' Pokud je Generation Epsilon <= NULA, nastav defaultn hodnotu
        If (RSA_ModelGenerationEpsilon <= 0) Then
            RSA_ModelGenerationEpsilon = clChangesCollector.RSA_ModelGenerationEpsilonDefault
        End If

        ' Pokud je velikost Generation Epsilonu vt ne Analytical Epsilon, pak zmen Generation Epsilon tak, 
        ' aby byl nejmn 10x men ne Analytical Epsilon (aby ml model alespo n ansu bt...)

        If (RST_AMEpsilon <= RSA_ModelGenerationEpsilon) Then
            RSA_ModelGenerationEpsilon = (RST_AMEpsilon / 10)
        End If
    End Sub

    ''' <summary>
    ''' Grades a deviation into three bands. With the defaults 0.3 and 0.001, 0.3 or more is big
    ''' (inclusive), 0.05 is medium, and 0.001 or less is small.
    ''' </summary>
    Private Function GetChangeRange(ByVal value As Double) As clChangeItem.CMPRanges
        If value >= RST_AMEpsilon Then
            GetChangeRange = clChangeItem.CMPRanges.CMPBigChange
        ElseIf value > RSA_ModelGenerationEpsilon Then
            GetChangeRange = clChangeItem.CMPRanges.CMPMediumChange
        Else
            GetChangeRange = clChangeItem.CMPRanges.CMPSmallChange
        End If
    End Function

    Public Sub AssignRangeTypesToItems(ByRef changeItems As IEnumerable(Of clChangeItem))
        For Each changeitem As clChangeItem In changeItems
            changeitem.CMPRange = GetChangeRange(changeitem.CMPRangeValue)
        Next
    End Sub

    ''' <summary>
    ''' Every item gets the analytical-change action, both actual and proposed, whatever its range.
    ''' </summary>
    Public Sub AssignActionsToItems(ByRef changeItems As IEnumerable(Of clChangeItem))
        For Each changeitem As clChangeItem In changeItems
            changeitem.CMPAction = clChangeItem.CMPActions.CMPAnalyticalModelChange
            changeitem.CMPActionProposed = clChangeItem.CMPActions.CMPAnalyticalModelChange
        Next
    End Sub

    ''' <summary>
    ''' Ranges are assigned before actions; both calls work on the items inside dChanges, so the
    ''' changes persist in the collection.
    ''' </summary>
    Public Sub AutoAssignActions()
        Dim changeItems As IEnumerable(Of clChangeItem) = dChanges.Values
        AssignRangeTypesToItems(changeItems)
        changeItems = dChanges.Values
        AssignActionsToItems(changeItems)
    End Sub
End Class
