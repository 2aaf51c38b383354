' Compares one element of the RST model with its RSA counterpart and classifies how the two
' differ. A constructor takes either a pair of straight curves (columns and framing) or a pair of
' curve loops (walls, floors, foundations), converts their endpoints or vertices through
' clTransform into the coordinate arrays, and then calls CompareModelElements. That method first
' checks for identity, then sends the element by category to a chain of Test methods that stops at
' the first match. Each match calls DefineChange, which records CMPType and the largest point
' displacement. The single-point fields also serve as scratch storage during surface comparisons,
' so their values change as comparisons run.
Option Compare Text

Imports System.Collections.Generic
Imports System.Linq
Imports Autodesk.Revit.DB

''' <summary>
''' Instances come from the two public constructors; the protected parameterless one exists so Clone
''' can build a copy without tessellating or comparing anything.
''' </summary>
Public Class clChangeItem
  ''' <summary>
  ''' Bar number (constructor for bars) or panel number (constructor for surfaces) passed in by the
  ''' caller; it is stored and never used in the comparison.
  ''' </summary>
  Public RSAId As Integer
  Public RSAStorey As String
  ''' <summary>
  ''' Id value of the RST element; with RSTTypeId and the other RST fields it is copied by Clone but
  ''' plays no part in the geometry tests.
  ''' </summary>
  Public RSTId As Integer
  Public RSTType As String
  ''' <summary>
  ''' Category id value, compared against BuiltInCategory members in CompareModelElements to choose
  ''' the test chain and in the bar constructor to decide whether to read IsSlantedColumn.
  ''' </summary>
  Public RSTTypeId As Integer
  ''' <summary>
  ''' Only ever True for a structural column whose IsSlantedColumn property says so; it picks
  ''' CompareSlantedColumn over CompareVerticalColumn.
  ''' </summary>
  Public RSTIsSlantedColumn As Boolean
  ''' <summary>
  ''' For bars this is the family symbol name; for surfaces it is whatever type name the caller
  ''' passes.
  ''' </summary>
  Public RSTFamily As String

  ''' <summary>
  ''' Result of the comparison: stays CMPNoChange when the elements are identical, when the input
  ''' fails validation, or when the category has no test chain.
  ''' </summary>
  Public CMPType As CMPTypes
  ''' <summary>
  ''' Values are grouped by element kind, and each group ends with a catch-all (…Changed) that its
  ''' chain assigns when no more specific test matched.
  ''' </summary>
  Public Enum CMPTypes
    CMPNoChange = 0

    CMPColumn2Slanted = 1
    CMPColumnBottom = 2
    CMPColumnTop = 3
    CMPColumnBottomAndTop = 4
    CMPColumnMoved = 5
    CMPColumnChanged = 6

    CMPSlantedColumn2Vertical = 7
    CMPSlantedColumnBottom = 8
    CMPSlantedColumnTop = 9
    CMPSlantedColumnBottomAndTop = 10
    CMPSlantedColumnMoved = 11
    CMPSlantedColumnChanged = 12

    CMPBeamLength = 13
    CMPBeamVerticalOffset = 14
    CMPBeamMoved = 15
    CMPBeamOneEndMoved = 16
    CMPBeamChanged = 17

    CMPWallMovedVertically = 18
    CMPWallMovedHorizontally = 19
    CMPWallMoved = 20
    CMPWallTop = 21
    CMPWallBottom = 22
    CMPWallBottomAndTop = 23
    CMPWallSides = 24
    CMPWallChanged = 25

    CMPFloorMovedVertically = 26
    CMPFloorMovedHorizontally = 27
    CMPFloorMoved = 28
    CMPFloorOneEdge = 29
    CMPFloorOneVertex = 30
    CMPFloorChanged = 31
  End Enum

  ''' <summary>
  ''' Set to CMPNoChange by both constructors and copied by Clone; DefineChange does not compute it,
  ''' so any other value has to be assigned from outside this class.
  ''' </summary>
  Public CMPRange As CMPRanges
  Public Enum CMPRanges
    CMPBigChange = 0
    CMPMediumChange = 1
    CMPSmallChange = 2
    CMPNoChange = 3
  End Enum

  ''' <summary>
  ''' Largest endpoint or vertex displacement found by DefineChange, as returned by
  ''' geom.PointsDistance; 0 until a change is defined.
  ''' </summary>
  Public CMPRangeValue As Double

  ''' <summary>
  ''' Both action fields start as CMPNotSet and are only copied by Clone here; nothing in this class
  ''' chooses an action.
  ''' </summary>
  Public CMPAction As CMPActions
  Public CMPActionProposed As CMPActions
  Public Enum CMPActions
    CMPNotSet = 0
    CMPNone = 1
    CMPAnalyticalModelChange = 2
    CMPPhysicalModelChange = 3
    CMPInvalidChange = 4
  End Enum

  ''' <summary>
  ''' Endpoints of a bar, x, y and z in indices 0 to 2. For surfaces RSTPoint1 and RSAPoint1 are
  ''' overwritten as a working pair on every vertex visited, so after a surface comparison they hold
  ''' whichever vertex was last read.
  ''' </summary>
  Public RSTPoint1(3) As Double
  Public RSTPoint2(3) As Double
  Public RSAPoint1(3) As Double
  Public RSAPoint2(3) As Double

  ''' <summary>
  ''' Zero selects bar mode in IdenticalElements and DefineChange; a positive value is the vertex
  ''' count of a surface loop.
  ''' </summary>
  Public nPoints As Integer
  ''' <summary>
  ''' Jagged arrays indexed as (coordinate)(vertex): outer index 0, 1, 2 is x, y, z, inner index is
  ''' the vertex position in loop order.
  ''' </summary>
  Public RSAPoints(3)() As Double
  Public RSTPoints(3)() As Double

  ''' <summary>
  ''' Geometry helper that supplies distances, vector lengths, vector construction and the swap used
  ''' throughout the tests.
  ''' </summary>
  Private geom As New clRBCT_Geom

  ' -----------------------------------------------------------------------------------------------
  ' Constructors ______________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Protected Sub New()

  End Sub
  ''' <summary>
  ''' Builds a bar item from the RST curve and RSA curve of one element and, when both are straight,
  ''' converts their endpoints and runs the comparison.
  ''' </summary>
  Public Sub New(ByVal FamilyInstance As Autodesk.Revit.DB.FamilyInstance, ByVal RSTCurve As Autodesk.Revit.DB.Curve, ByVal RSABarNumber As Integer, ByVal RSACurve As Autodesk.Revit.DB.Curve, ByVal RSAStorey_ As String)
    ' -----------------------------------------------------------------------------------------------
    ' Constructor for Bars
    ' -----------------------------------------------------------------------------------------------
    On Error Resume Next

    RSAId = RSABarNumber
    RSAStorey = RSAStorey_

    RSTId = FamilyInstance.Id.Value
    RSTType = FamilyInstance.Category.Name
    RSTTypeId = FamilyInstance.Category.Id.Value
    RSTIsSlantedColumn = False
    ' Category id values of built-in categories equal the BuiltInCategory enum values, so the
    ' integer comparison works; IsSlantedColumn is read only for structural columns.
    If RSTTypeId = Autodesk.Revit.DB.BuiltInCategory.OST_StructuralColumns Then
      RSTIsSlantedColumn = FamilyInstance.IsSlantedColumn
    End If
    RSTFamily = FamilyInstance.Symbol.Name

    ' Defaults that survive when validation fails below, which makes a rejected pair
    ' indistinguishable from an identical one by CMPType alone.
    CMPType = CMPTypes.CMPNoChange
    CMPRange = CMPRanges.CMPNoChange
    CMPRangeValue = 0
    CMPAction = CMPActions.CMPNotSet
    CMPActionProposed = CMPActions.CMPNotSet

    Dim ValidatesRST As Boolean
    Dim ValidatesRSA As Boolean

    Dim tessPoints As List(Of XYZ)

    ' A straight line tessellates to just its two endpoints, so requiring exactly two points
    ' admits only straight segments; arcs and other curves give more points and skip the
    ' comparison.
    tessPoints = RevitUtlCommon.XYZIList2List(RSTCurve.Tessellate)
    ValidatesRST = (Not (tessPoints Is Nothing)) AndAlso (tessPoints.Count = 2)

    tessPoints = RevitUtlCommon.XYZIList2List(RSACurve.Tessellate)
    ValidatesRSA = (Not (tessPoints Is Nothing)) AndAlso (tessPoints.Count = 2)

    If ValidatesRST Then
      If ValidatesRSA Then
        ' Endpoint 0 goes to Point1 and endpoint 1 to Point2 on both sides; IdenticalElements may
        ' later exchange the RSA pair if the two curves run in opposite directions. The following
        ' code reads the filled slots as the element's coordinates.
        clTransform.Instance.PointRST2RSA(RSTCurve.GetEndPoint(0), RSTPoint1(0), RSTPoint1(1), RSTPoint1(2))
        clTransform.Instance.PointRST2RSA(RSTCurve.GetEndPoint(1), RSTPoint2(0), RSTPoint2(1), RSTPoint2(2))
        clTransform.Instance.PointRST2RSA(RSACurve.GetEndPoint(0), RSAPoint1(0), RSAPoint1(1), RSAPoint1(2))
        clTransform.Instance.PointRST2RSA(RSACurve.GetEndPoint(1), RSAPoint2(0), RSAPoint2(1), RSAPoint2(2))

        ' Zero marks bar mode, so IdenticalElements and DefineChange use the Point1/Point2 pairs
        ' instead of the vertex arrays.
        nPoints = 0

        ' Reached only when both curves passed the straightness check.
        CompareModelElements()

      End If
    End If

  End Sub
  ''' <summary>
  ''' Builds a surface item from the RST and RSA outlines of one wall, floor or foundation, storing
  ''' one vertex per edge and then running the comparison.
  ''' </summary>
  Public Sub New(ByVal SurfaceElement As Autodesk.Revit.DB.Element, ByVal RSTCurves As Autodesk.Revit.DB.CurveLoop, ByVal RSTTypeName As String, ByVal RSAPanelNumber As Integer, ByVal RSACurves As Autodesk.Revit.DB.CurveLoop, ByVal RSAStorey_ As String)
    ' -----------------------------------------------------------------------------------------------
    ' Constructor for Surfaces
    ' -----------------------------------------------------------------------------------------------
    Dim lnCount As Integer

    ' As in the bar constructor, failures are skipped; every early exit below leaves CMPType at
    ' CMPNoChange without comparing.
    On Error Resume Next

    RSAId = RSAPanelNumber
    RSAStorey = RSAStorey_

    RSTId = SurfaceElement.Id.Value
    RSTType = SurfaceElement.Category.Name
    RSTTypeId = SurfaceElement.Category.Id.Value
    RSTIsSlantedColumn = False
    RSTFamily = RSTTypeName

    CMPType = CMPTypes.CMPNoChange
    CMPRange = CMPRanges.CMPNoChange
    CMPRangeValue = 0
    CMPAction = CMPActions.CMPNotSet
    CMPActionProposed = CMPActions.CMPNotSet

    ' Vertices are later compared strictly by index, so both loops need the same number of edges.
    If (RSTCurves.Count <> RSACurves.Count) Then
      Exit Sub
    End If

    ' Every RST edge must be a straight segment (exactly two tessellation points); one curved edge
    ' rejects the whole surface.
    For Each lCurve As Curve In RSTCurves
      Dim pointsTessellate As List(Of XYZ) = RevitUtlCommon.XYZIList2List(lCurve.Tessellate)
      If pointsTessellate IsNot Nothing Then
        If pointsTessellate.Count <> 2 Then
          Exit Sub
        End If
      Else
        Exit Sub
      End If
    Next

    ' Same straightness rule for the RSA loop.
    For Each lCurve As Curve In RSACurves
      Dim pointsTessellate As List(Of XYZ) = RevitUtlCommon.XYZIList2List(lCurve.Tessellate)
      If pointsTessellate IsNot Nothing Then
        If pointsTessellate.Count <> 2 Then
          Exit Sub
        End If
      Else
        Exit Sub
      End If
    Next

    ' nPoints becomes positive here, which switches IdenticalElements and DefineChange to vertex
    ' mode.
    nPoints = RSTCurves.Count

    ' ReDim takes an upper bound, so each inner array gets nPoints + 1 slots; with 4 edges the
    ' indices run 0 to 4, vertices fill 0 to 3 and slot 4 stays 0. Only outer indices 0 to 2 are
    ' sized, matching x, y and z.
    ReDim RSTPoints(0)(nPoints)
    ReDim RSTPoints(1)(nPoints)
    ReDim RSTPoints(2)(nPoints)
    ReDim RSAPoints(0)(nPoints)
    ReDim RSAPoints(1)(nPoints)
    ReDim RSAPoints(2)(nPoints)

    lnCount = 0
    ' Only the start point of each edge is stored; in a closed loop each edge's end is the next
    ' edge's start, so this yields one vertex per edge in loop order.
    For Each lC As Curve In RSTCurves
      clTransform.Instance.PointRST2RSA(lC.GetEndPoint(0), RSTPoints(0)(lnCount), RSTPoints(1)(lnCount), RSTPoints(2)(lnCount))
      lnCount += 1
    Next

    lnCount = 0
    ' RSA vertices are read the same way, so vertex k on one side is paired with vertex k on the
    ' other; a loop that starts at a different corner or runs the other way pairs different
    ' corners.
    For Each lC As Curve In RSACurves
      clTransform.Instance.PointRST2RSA(lC.GetEndPoint(0), RSAPoints(0)(lnCount), RSAPoints(1)(lnCount), RSAPoints(2)(lnCount))
      lnCount += 1
    Next

    ' Runs only when both loops have matching counts and all straight edges.
    CompareModelElements()

  End Sub

  ' -----------------------------------------------------------------------------------------------
  '   Clone   ___________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Public Function Clone() As clChangeItem
    ' Uses the protected constructor so no tessellation or comparison runs; every field is then
    ' copied across, including the comparison results.
    Dim toRet As New clChangeItem

    toRet.RSAId = RSAId
    toRet.RSAStorey = RSAStorey
    toRet.RSTId = RSTId
    toRet.RSTType = RSTType
    toRet.RSTTypeId = RSTTypeId
    toRet.RSTIsSlantedColumn = RSTIsSlantedColumn
    toRet.RSTFamily = RSTFamily

    toRet.CMPType = CMPType
    toRet.CMPRange = CMPRange
    toRet.CMPRangeValue = CMPRangeValue
    toRet.CMPAction = CMPAction
    toRet.CMPActionProposed = CMPActionProposed

    ' The fixed-size point arrays of the new instance are filled element by element, so the copy
    ' does not share them with the original.
    toRet.RSTPoint1(0) = RSTPoint1(0)
    toRet.RSTPoint1(1) = RSTPoint1(1)
    toRet.RSTPoint1(2) = RSTPoint1(2)

    toRet.RSTPoint2(0) = RSTPoint2(0)
    toRet.RSTPoint2(1) = RSTPoint2(1)
    toRet.RSTPoint2(2) = RSTPoint2(2)

    toRet.RSAPoint1(0) = RSAPoint1(0)
    toRet.RSAPoint1(1) = RSAPoint1(1)
    toRet.RSAPoint1(2) = RSAPoint1(2)

    toRet.RSAPoint2(0) = RSAPoint2(0)
    toRet.RSAPoint2(1) = RSAPoint2(1)
    toRet.RSAPoint2(2) = RSAPoint2(2)

    toRet.nPoints = nPoints
    ' Array.Clone on a jagged array copies only the outer array, so the clone and the original
    ' refer to the same per-coordinate inner arrays.
    toRet.RSAPoints = RSAPoints.Clone
    toRet.RSTPoints = RSTPoints.Clone

    Return toRet
  End Function
  ' -----------------------------------------------------------------------------------------------
  '   CompareModelElements   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA element by its category
  ' -----------------------------------------------------------------------------------------------
  Public Sub CompareModelElements()
    ' Identity is checked first; an identical pair keeps CMPNoChange and no test chain runs. For
    ' bars this call can also exchange the RSA endpoints, which all later tests rely on.
    If Not IdenticalElements() Then

      ' Every chain below ends with an unconditional fallback, so a non-identical element of one
      ' of these categories always gets a specific CMPType; other categories keep CMPNoChange.
      Select Case RSTTypeId
        Case Autodesk.Revit.DB.BuiltInCategory.OST_StructuralColumns
          If (RSTIsSlantedColumn) Then
            CompareSlantedColumn()
          Else
            CompareVerticalColumn()
          End If
        Case Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFraming
          CompareFraming()
        Case Autodesk.Revit.DB.BuiltInCategory.OST_Walls
          CompareWall()
        ' Foundations and floors share the slab chain and so receive the CMPFloor… types.
        Case Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFoundation
          CompareSlab()
        Case Autodesk.Revit.DB.BuiltInCategory.OST_Floors
          CompareSlab()
      End Select

    End If

  End Sub

  ' -----------------------------------------------------------------------------------------------
  '   IdenticalPoints   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare two points
  '
  '     Input: point1: first point
  '            point2: second point
  '
  '    Output: True/False
  ' -----------------------------------------------------------------------------------------------
  Public Function IdenticalPoints(ByVal point1 As Object, ByVal point2 As Object) As Boolean
    IdenticalPoints = False

    ' Points closer than 0.000001 by PointsDistance count as the same; the same tolerance is used
    ' by every test in the class.
    If geom.PointsDistance(point1, point2) < 0.000001 Then
      IdenticalPoints = True
    End If

  End Function
  ' -----------------------------------------------------------------------------------------------
  '   IdenticalElements   ___________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA model elements and loop if they are identical or not
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Public Function IdenticalElements() As Boolean
    ' Besides answering the question, this method changes state: in bar mode it can exchange
    ' RSAPoint1 and RSAPoint2, and in surface mode it overwrites RSAPoint1 and RSTPoint1 with
    ' vertex data.
    IdenticalElements = False

    If nPoints = 0 Then

      ' Aligns curve direction: if the RSA start matches the RST end (or the RSA end matches the
      ' RST start), the RSA endpoints are exchanged so Point1 pairs with Point1. Example: RST
      ' (0,0,0)-(0,0,3) and RSA (0,0,3)-(0,0,0) become aligned and then compare as identical.
      If geom.PointsDistance(RSAPoint1, RSTPoint2) < 0.000001 Then
        geom.Swap(RSAPoint1(0), RSAPoint2(0))
        geom.Swap(RSAPoint1(1), RSAPoint2(1))
        geom.Swap(RSAPoint1(2), RSAPoint2(2))
      Else
        If geom.PointsDistance(RSAPoint2, RSTPoint1) < 0.000001 Then
          geom.Swap(RSAPoint1(0), RSAPoint2(0))
          geom.Swap(RSAPoint1(1), RSAPoint2(1))
          geom.Swap(RSAPoint1(2), RSAPoint2(2))
        End If
      End If

      ' Identical only when both aligned endpoint pairs match within tolerance.
      If geom.PointsDistance(RSAPoint1, RSTPoint1) < 0.000001 Then
        If geom.PointsDistance(RSAPoint2, RSTPoint2) < 0.000001 Then

          IdenticalElements = True

        End If
      End If

    Else
      ' Surface mode: each vertex is compared with the vertex of the same index, and the first
      ' pair farther apart than the tolerance ends the check with False.
      For lC As Integer = 0 To (nPoints - 1)

        RSAPoint1(0) = RSAPoints(0)(lC)
        RSAPoint1(1) = RSAPoints(1)(lC)
        RSAPoint1(2) = RSAPoints(2)(lC)

        RSTPoint1(0) = RSTPoints(0)(lC)
        RSTPoint1(1) = RSTPoints(1)(lC)
        RSTPoint1(2) = RSTPoints(2)(lC)

        If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then
          IdenticalElements = False
          Exit Function
        End If

      Next

      IdenticalElements = True

    End If

  End Function
  ' -----------------------------------------------------------------------------------------------
  '   CompareVerticalColumn   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA vertical column and loop if they are identical or not
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub CompareVerticalColumn()

    ' Each test runs only while no earlier one has set CMPType, so order decides the result.
    ' Example: RST (0,0,0)-(0,0,3), RSA (0,0,-0.5)-(0,0,3) has no horizontal spread, matches
    ' TestColumnBottom, and never reaches TestColumnBottomAndTop although both RSA ends lie on the
    ' RST axis.
    If CMPType = CMPTypes.CMPNoChange Then TestColumn2Slanted()
    If CMPType = CMPTypes.CMPNoChange Then TestColumnBottom()
    If CMPType = CMPTypes.CMPNoChange Then TestColumnTop()
    If CMPType = CMPTypes.CMPNoChange Then TestColumnBottomAndTop()
    If CMPType = CMPTypes.CMPNoChange Then TestColumnMoved()
    If CMPType = CMPTypes.CMPNoChange Then TestColumnChanged()

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   CompareSlantedColumn   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA slanted column and loop if they are identical or not
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub CompareSlantedColumn()

    ' Same first-match rule as for vertical columns, with tests that keep a moved end on the
    ' original axis line.
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumn2Vertical()
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumnBottom()
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumnTop()
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumnBottomAndTop()
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumnMoved()
    If CMPType = CMPTypes.CMPNoChange Then TestSlantedColumnChanged()

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   CompareFraming   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA framing elements and loop if they are identical or not
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub CompareFraming()

    ' First match wins: a change along the beam's own line is tried first, then a purely vertical
    ' shift of both ends, then a common translation, then exactly one end moved, then the
    ' catch-all.
    If CMPType = CMPTypes.CMPNoChange Then TestBeamLength()
    If CMPType = CMPTypes.CMPNoChange Then TestBeamVerticalOffset()
    If CMPType = CMPTypes.CMPNoChange Then TestBeamMoved()
    If CMPType = CMPTypes.CMPNoChange Then TestBeamOneEndMoved()
    If CMPType = CMPTypes.CMPNoChange Then TestBeamChanged()

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   CompareWall   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA wall and loop if they are identical or not
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub CompareWall()

    ' First match wins; the vertical, horizontal and general translation tests come before the top
    ' and bottom edge tests, and TestWallChanged is the unconditional fallback.
    If CMPType = CMPTypes.CMPNoChange Then TestWallMovedVertically()
    If CMPType = CMPTypes.CMPNoChange Then TestWallMovedHorizontally()
    If CMPType = CMPTypes.CMPNoChange Then TestWallMoved()
    If CMPType = CMPTypes.CMPNoChange Then TestWallTop()
    If CMPType = CMPTypes.CMPNoChange Then TestWallBottom()
    If CMPType = CMPTypes.CMPNoChange Then TestWallBottomAndTop()
    If CMPType = CMPTypes.CMPNoChange Then TestWallSides()
    If CMPType = CMPTypes.CMPNoChange Then TestWallChanged()

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   CompareSlab   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA slab and loop if they are identical or not
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub CompareSlab()

    ' First match wins: whole-slab translations first, then two adjacent moved vertices, then one
    ' moved vertex, then FloorChanged as the fallback.
    If CMPType = CMPTypes.CMPNoChange Then FloorMovedVertically()
    If CMPType = CMPTypes.CMPNoChange Then FloorMovedHorizontally()
    If CMPType = CMPTypes.CMPNoChange Then FloorMoved()
    If CMPType = CMPTypes.CMPNoChange Then FloorOneEdge()
    If CMPType = CMPTypes.CMPNoChange Then FloorOneVertex()
    If CMPType = CMPTypes.CMPNoChange Then FloorChanged()

  End Sub

  ' -----------------------------------------------------------------------------------------------
  '   DefineChange   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Compare the RST and RSA element and calculates CMPType and CMPRange
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Public Sub DefineChange(ByVal CMPType As CMPTypes)
    ' Sets CMPType from the argument and CMPRangeValue as the largest displacement; CMPRange is
    ' not changed here.
    Dim ChangeRange As Double

    Me.CMPType = CMPType

    If nPoints = 0 Then

      ' Bar mode: the larger of the two endpoint distances. Example: if PointsDistance gives 0.2
      ' for the first pair and 0.5 for the second, CMPRangeValue becomes 0.5.
      Me.CMPRangeValue = geom.PointsDistance(RSTPoint1, RSAPoint1)
      ChangeRange = geom.PointsDistance(RSTPoint2, RSAPoint2)
      If ChangeRange > Me.CMPRangeValue Then
        Me.CMPRangeValue = ChangeRange
      End If

    Else

      ' Surface mode: the maximum over all vertices, with the first vertex seeding the value;
      ' distances of 0, 0.3 and 0.1 give 0.3. RSAPoint1 and RSTPoint1 are left holding the last
      ' vertex.
      For lC As Integer = 0 To (nPoints - 1)

        RSAPoint1(0) = RSAPoints(0)(lC)
        RSAPoint1(1) = RSAPoints(1)(lC)
        RSAPoint1(2) = RSAPoints(2)(lC)

        RSTPoint1(0) = RSTPoints(0)(lC)
        RSTPoint1(1) = RSTPoints(1)(lC)
        RSTPoint1(2) = RSTPoints(2)(lC)

        ChangeRange = geom.PointsDistance(RSTPoint1, RSAPoint1)
        If lC = 0 Then
          Me.CMPRangeValue = ChangeRange
        Else
          If ChangeRange > Me.CMPRangeValue Then
            Me.CMPRangeValue = ChangeRange
          End If
        End If

      Next

    End If

  End Sub

  ' -----------------------------------------------------------------------------------------------
  '   TestColumn2Slanted   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Check if a column is changed to a slanted column
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumn2Slanted()
    Dim Point(3) As Double

    ' Builds the horizontal projection of the RSA axis (z set to 0); a length above the tolerance
    ' means the RSA column leans. Example: RSA (0,0,0)-(0.1,0,3) gives a projection of length 0.1,
    ' so the column is now slanted.
    geom.InitVect(Point, (RSAPoint2(0) - RSAPoint1(0)), (RSAPoint2(1) - RSAPoint1(1)), 0)
    If geom.VectorLength(Point) > 0.000001 Then

      DefineChange(CMPTypes.CMPColumn2Slanted)

    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestColumnBottom   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a column is changed to a column with moved bottom point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumnBottom()

    ' Point 2 is treated as the top and point 1 as the bottom: the top must be unchanged and the
    ' bottom moved, in any direction. This relies on the endpoint alignment done in
    ' IdenticalElements.
    If IdenticalPoints(RSAPoint2, RSTPoint2) Then
      If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then

        DefineChange(CMPTypes.CMPColumnBottom)

      End If
    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestColumnTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a column is changed to a column with moved top point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumnTop()

    ' Mirror of TestColumnBottom: the bottom is unchanged and the top has moved.
    If IdenticalPoints(RSAPoint1, RSTPoint1) Then
      If geom.PointsDistance(RSAPoint2, RSTPoint2) > 0.000001 Then

        DefineChange(CMPTypes.CMPColumnTop)

      End If
    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestColumnBottomAndTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a column is changed to a column with moved bottom and top point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumnBottomAndTop()

    ' By this point neither end matched alone, so a match here means both RSA ends moved while
    ' staying on the line through the RST endpoints.
    TestBarLength(CMPTypes.CMPColumnBottomAndTop)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestColumnMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a column is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumnMoved()

    ' Matches when both ends moved by the same vector, i.e. the column was translated without
    ' changing its shape.
    TestBarMoved(CMPTypes.CMPColumnMoved)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestColumnChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for a column is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestColumnChanged()

    ' Fallback that always defines a change, so a vertical column that reaches it is never left at
    ' CMPNoChange.
    TestBarChanged(CMPTypes.CMPColumnChanged)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumn2Vertical   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a SlantedColumn is changed to Column2Vertical
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumn2Vertical()
    Dim Point(3) As Double

    ' Opposite of TestColumn2Slanted: an RSA axis whose horizontal projection is shorter than the
    ' tolerance is now vertical.
    geom.InitVect(Point, (RSAPoint2(0) - RSAPoint1(0)), (RSAPoint2(1) - RSAPoint1(1)), 0)
    If geom.VectorLength(Point) < 0.000001 Then

      DefineChange(CMPTypes.CMPSlantedColumn2Vertical)

    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumnBottom   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a SlantedColumn is changed to a SlantedColumn with moved bottom point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumnBottom()

    ' Unlike TestColumnBottom, the moved bottom must stay on the original axis line while the top
    ' stays fixed.
    TestBarStart(CMPTypes.CMPSlantedColumnBottom)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumnTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a SlantedColumn is changed to a SlantedColumn with moved top point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumnTop()

    ' The moved top must stay on the original axis line while the bottom stays fixed.
    TestBarEnd(CMPTypes.CMPSlantedColumnTop)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumnBottomAndTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a SlantedColumn is changed to a SlantedColumn with moved bottom and top point
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumnBottomAndTop()

    TestBarLength(CMPTypes.CMPSlantedColumnBottomAndTop)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumnMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if a SlantedColumn is changed to a SlantedColumn with moved point (all points are changed)
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumnMoved()

    TestBarMoved(CMPTypes.CMPSlantedColumnMoved)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestSlantedColumnChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for a column is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestSlantedColumnChanged()

    TestBarChanged(CMPTypes.CMPSlantedColumnChanged)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBeamLength   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if Beam length is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBeamLength()

    ' Matches when both RSA ends lie on the RST beam line. Example: RST (0,0,3)-(5,0,3) and RSA
    ' (0,0,3)-(6,0,3) match, since the extended end is still on the line.
    TestBarLength(CMPTypes.CMPBeamLength)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBeamVerticalOffset   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if Beam Vertical Offset is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBeamVerticalOffset()
    Dim Point1(3), Point2(3) As Double
    Dim V1, V2 As Double

    ' Horizontal displacement of each end, with the z difference dropped.
    geom.InitVect(Point1, (RSAPoint1(0) - RSTPoint1(0)), (RSAPoint1(1) - RSTPoint1(1)), 0)
    geom.InitVect(Point2, (RSAPoint2(0) - RSTPoint2(0)), (RSAPoint2(1) - RSTPoint2(1)), 0)

    V1 = geom.VectorLength(Point1)
    V2 = geom.VectorLength(Point2)

    ' Both ends kept their x and y; because identity and collinearity were already ruled out, at
    ' least one end changed height. Example: both ends raised by 0.2 on a horizontal beam gives
    ' this type.
    If (V1 < 0.000001 And V2 < 0.000001) Then

      DefineChange(CMPTypes.CMPBeamVerticalOffset)

    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBeamMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if Beam is moved (z values changed)
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBeamMoved()

    ' Reached only when at least one end moved horizontally, so a match is a translation with a
    ' horizontal component.
    TestBarMoved(CMPTypes.CMPBeamMoved)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBeamOneEndMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if one end of a Beam is moved (in xy plane)
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBeamOneEndMoved()

    ' Exactly one end matches and the other moved, in either orientation. Example: RST
    ' (0,0,3)-(5,0,3), RSA (0,0,3)-(5,1,3) gives CMPBeamOneEndMoved.
    If IdenticalPoints(RSAPoint1, RSTPoint1) Then
      If geom.PointsDistance(RSAPoint2, RSTPoint2) > 0.000001 Then

        DefineChange(CMPTypes.CMPBeamOneEndMoved)

      End If
    Else
      If IdenticalPoints(RSAPoint2, RSTPoint2) Then
        If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then

          DefineChange(CMPTypes.CMPBeamOneEndMoved)

        End If
      End If
    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBeamChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for a framing element is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBeamChanged()

    TestBarChanged(CMPTypes.CMPBeamChanged)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBarLength   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if Beam or Column length is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBarLength(ByVal CMPType As CMPTypes)
    Dim Vect1, Vect2, Vect3 As Object

    ' Vect2 runs along the RST axis and Vect3 toward RSAPoint1; a near-zero vector product of the
    ' two means RSAPoint1 lies on the line through the RST endpoints.
    Vect2 = geom.def_vector(RSTPoint2, RSTPoint1)
    Vect3 = geom.def_vector(RSTPoint2, RSAPoint1)

    Vect1 = geom.Prod_vect_unnormalized(Vect2, Vect3)

    If geom.VectorLength(Vect1) < 0.000001 Then

      ' Same test for RSAPoint2, built from the other RST end; both RSA points must be on the line
      ' for a match.
      Vect2 = geom.def_vector(RSTPoint1, RSTPoint2)
      Vect3 = geom.def_vector(RSTPoint1, RSAPoint2)

      Vect1 = geom.Prod_vect_unnormalized(Vect2, Vect3)

      If geom.VectorLength(Vect1) < 0.000001 Then

        DefineChange(CMPType)

      End If
    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBarMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if Beam is moved (z values changed)
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBarMoved(ByVal CMPType As CMPTypes)
    Dim dif1(3) As Double, dif2(3) As Object

    ' Displacement of the first end, all three coordinates.
    geom.InitVect(dif1, (RSAPoint1(0) - RSTPoint1(0)), (RSAPoint1(1) - RSTPoint1(1)), (RSAPoint1(2) - RSTPoint1(2)))

    ' Displacement of the second end.
    geom.InitVect(dif2, (RSAPoint2(0) - RSTPoint2(0)), (RSAPoint2(1) - RSTPoint2(1)), (RSAPoint2(2) - RSTPoint2(2)))

    Dim dif3(3) As Double
    ' The two displacements are subtracted; a near-zero result means both ends moved by the same
    ' vector. Example: RST (0,0,0)-(5,0,0), RSA (1,2,0)-(6,2,0) gives (1,2,0) at both ends and a
    ' zero difference.
    dif3(0) = dif1(0) - dif2(0)
    dif3(1) = dif1(1) - dif2(1)
    dif3(2) = dif1(2) - dif2(2)

    If geom.VectorLength(dif3) < 0.000001 Then

      DefineChange(CMPType)

    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBarStart   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if start point of a Beam/Column is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBarStart(ByVal CMPType As CMPTypes)
    Dim Vect1, Vect2, Vect3 As Object

    ' The end point must be unchanged; only then is the start checked against the axis line.
    If IdenticalPoints(RSAPoint2, RSTPoint2) Then

      ' Vector product of the axis with the vector to RSAPoint1: near zero means the moved start
      ' still lies on the original line.
      Vect2 = geom.def_vector(RSTPoint1, RSTPoint2)
      Vect3 = geom.def_vector(RSTPoint1, RSAPoint1)

      Vect1 = geom.Prod_vect_unnormalized(Vect2, Vect3)

      If geom.VectorLength(Vect1) < 0.000001 Then

        DefineChange(CMPType)

      End If
    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBarEnd   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Test if end point of a Beam/Column is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBarEnd(ByVal CMPType As CMPTypes)
    Dim Vect1, Vect2, Vect3 As Object

    ' The start point must be unchanged; the end is then checked against the axis line built from
    ' the RST end.
    If IdenticalPoints(RSAPoint1, RSTPoint1) Then

      Vect2 = geom.def_vector(RSTPoint2, RSTPoint1)
      Vect3 = geom.def_vector(RSTPoint2, RSAPoint2)

      Vect1 = geom.Prod_vect_unnormalized(Vect2, Vect3)

      If geom.VectorLength(Vect1) < 0.000001 Then

        DefineChange(CMPType)

      End If
    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestBarChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for Beam/Column is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestBarChanged(ByVal CMPType As CMPTypes)

    ' Unconditional: defines the given type with the displacement computed by DefineChange.
    DefineChange(CMPType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallMovedVertically   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a wall or slab is moved vertically
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallMovedVertically()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallMovedVertically

    ' Delegates to the shared panel test with the wall-specific type, so walls and floors use the
    ' same translation rules.
    TestPanelMovedVertically(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallMovedHorizontally   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a wall or slab is moved horizontaly
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallMovedHorizontally()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallMovedHorizontally

    TestPanelMovedHorizontally(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a wall is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallMoved()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallMoved

    ' Any common translation of every vertex, with no restriction on direction.
    TestPanelMoved(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a walls top edge is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallTop()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallTop

    ' Top edge only: the two highest RST vertices may move, but only vertically; every other
    ' vertex must be unchanged.
    TestWallBottomAndTop(ChangeType, True, False)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallBottom   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a walls bottom edge is moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallBottom()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallBottom

    ' Bottom edge only: the two lowest RST vertices may move vertically while all others stay put.
    TestWallBottomAndTop(ChangeType, False, True)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallBottomAndTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if a walls bottom and top edge are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallBottomAndTop()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallBottomAndTop

    ' Both edges may move vertically at once; only vertices outside the top and bottom edges must
    ' be unchanged.
    TestWallBottomAndTop(ChangeType, True, True)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallSides   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if wall points are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallSides()

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for a wall is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallChanged()
    Dim ChangeType As CMPTypes = CMPTypes.CMPWallChanged

    ' Unconditional fallback for walls, reached when no earlier wall test matched.
    DefineChange(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorMovedVertically   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if floor is moved vertically
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorMovedVertically()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorMovedVertically

    ' Same translation test as walls, reported with the floor type.
    TestPanelMovedVertically(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorMovedHorizontally   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if floor is moved horizontaly
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorMovedHorizontally()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorMovedHorizontally

    TestPanelMovedHorizontally(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if floor is moved vertically or horizontally
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorMoved()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorMoved

    ' Any common translation of all vertices, reported as CMPFloorMoved.
    TestPanelMoved(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorOneEdge   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if one ore two edges are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorOneEdge()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorOneEdge
    Dim FirstMovedVertex As Integer
    Dim Index As Integer

    ' Exactly two vertices must have moved, and they must be neighbours in the loop.
    If MovedVerticesCount() = 2 Then
      FirstMovedVertex = MovedVertex()

      ' Neighbour after the first moved vertex. Example with 4 vertices: moved {1,2} gives first
      ' 1, index 2 is moved, so one edge changed; moved {0,2} fails here and below.
      Index = FirstMovedVertex + 1
      If VertexMoved(Index) Then

        DefineChange(ChangeType)

      Else
        ' Wrap-around case: when vertex 0 moved and vertex 1 did not, the other moved vertex must
        ' be the last one, e.g. {0,3} in a 4-vertex loop.
        If FirstMovedVertex = 0 Then
          Index = nPoints - 1
          If VertexMoved(Index) Then

            DefineChange(ChangeType)

          End If
        End If
      End If
    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorOneVertex   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if one ore two vertex are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorOneVertex()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorOneVertex

    ' Exactly one vertex moved, anywhere in the loop.
    If MovedVerticesCount() = 1 Then

      DefineChange(ChangeType)

    End If

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FloorChanged   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Default test for a floor is changed
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FloorChanged()
    Dim ChangeType As CMPTypes = CMPTypes.CMPFloorChanged

    ' Unconditional fallback for floors and foundations.
    DefineChange(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestPanelMovedVertically   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if points are moved vertically
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestPanelMovedVertically(ByVal ChangeType As CMPTypes)

    ' VerticalOnly = True: the common displacement may have no x or y component.
    TestPanelMoved(ChangeType, True, False)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestPanelMovedHorizontally   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if points are moved horizontaly
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestPanelMovedHorizontally(ByVal ChangeType As CMPTypes)

    ' HorizontalOnly = True: the common displacement may have no z component.
    TestPanelMoved(ChangeType, False, True)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestPanelMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if walls or slabs are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestPanelMoved(ByVal ChangeType As CMPTypes)

    TestPanelMoved(ChangeType, False, False)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestPanelMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if points are moved vertically or horizontally
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestPanelMoved(ByVal ChangeType As CMPTypes, ByVal VerticalOnly As Boolean, ByVal HorizontalOnly As Boolean)
    ' Vertex 0 is the reference: its displacement defines the translation that every other vertex
    ' must share.
    RSAPoint1(0) = RSAPoints(0)(0)
    RSAPoint1(1) = RSAPoints(1)(0)
    RSAPoint1(2) = RSAPoints(2)(0)

    RSTPoint1(0) = RSTPoints(0)(0)
    RSTPoint1(1) = RSTPoints(1)(0)
    RSTPoint1(2) = RSTPoints(2)(0)

    Dim dif1(3), dif2(3), dif3(3) As Double

    geom.InitVect(dif1, (RSAPoint1(0) - RSTPoint1(0)), (RSAPoint1(1) - RSTPoint1(1)), (RSAPoint1(2) - RSTPoint1(2)))

    ' When vertex 0 is unchanged there is no nonzero common translation, so no change is defined
    ' here even if other vertices moved.
    If geom.VectorLength(dif1) < 0.000001 Then
      'first point is identical, the panel is not moved as a whole
    Else

      ' Direction filters apply only to the reference displacement; the loop below then forces all
      ' vertices to match it.
      If VerticalOnly Then
        If Math.Abs(dif1(0)) > 0.000001 Then Exit Sub
        If Math.Abs(dif1(1)) > 0.000001 Then Exit Sub
      End If
      If HorizontalOnly Then
        If Math.Abs(dif1(2)) > 0.000001 Then Exit Sub
      End If

      ' Each remaining vertex's displacement is compared with the reference; any difference above
      ' the tolerance rejects the translation. Example: all four vertices raised by 0.5 give
      ' (0,0,0.5) everywhere and pass the vertical-only test.
      For lC As Integer = 1 To (nPoints - 1)

        RSAPoint1(0) = RSAPoints(0)(lC)
        RSAPoint1(1) = RSAPoints(1)(lC)
        RSAPoint1(2) = RSAPoints(2)(lC)

        RSTPoint1(0) = RSTPoints(0)(lC)
        RSTPoint1(1) = RSTPoints(1)(lC)
        RSTPoint1(2) = RSTPoints(2)(lC)

        geom.InitVect(dif2, (RSAPoint1(0) - RSTPoint1(0)), (RSAPoint1(1) - RSTPoint1(1)), (RSAPoint1(2) - RSTPoint1(2)))
        geom.InitVect(dif3, (dif2(0) - dif1(0)), (dif2(1) - dif1(1)), (dif2(2) - dif1(2)))

        If geom.VectorLength(dif3) > 0.000001 Then Exit Sub

      Next

      ' Reached only when every vertex shares the nonzero reference displacement.
      DefineChange(ChangeType)

    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   TestWallBottomAndTop   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Checks if top or bottom edge are moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub TestWallBottomAndTop(ByVal ChangeType As CMPTypes, ByVal Top As Boolean, ByVal Bottom As Boolean)
    ' -1 means no edge vertex was found, so no index is excluded from the unchanged check below.
    Dim index1, index2, index3, index4 As Integer

    index1 = -1
    index2 = -1
    index3 = -1
    index4 = -1

    If Top Then
      ' Example: RST vertices (0,0,0), (4,0,0), (4,0,3), (0,0,3) give top edge (2,3); if RSA
      ' raises vertices 2 and 3 to z 3.5 and leaves 0 and 1, CMPWallTop is defined.
      FindEdge(True, index1, index2)
      If ((index1 >= 0) And (index2 >= 0)) Then
        ' Each edge vertex must keep its x and y; VertexVerticallyMoved is also True for an
        ' unchanged vertex, so one edge vertex may stay put.
        If (Not VertexVerticallyMoved(index1)) OrElse (Not VertexVerticallyMoved(index2)) Then Exit Sub
      End If
    End If

    If Bottom Then
      FindEdge(False, index3, index4)
      If ((index3 >= 0) And (index4 >= 0)) Then
        If (Not VertexVerticallyMoved(index3)) OrElse (Not VertexVerticallyMoved(index4)) Then Exit Sub
      End If
    End If

    ' Every vertex outside the selected edges must be unchanged; one moved vertex there rejects
    ' the match.
    For lC As Integer = 0 To (nPoints - 1)

      If Not (lC = index1) And Not (lC = index2) And Not (lC = index3) And Not (lC = index4) Then

        RSAPoint1(0) = RSAPoints(0)(lC)
        RSAPoint1(1) = RSAPoints(1)(lC)
        RSAPoint1(2) = RSAPoints(2)(lC)

        RSTPoint1(0) = RSTPoints(0)(lC)
        RSTPoint1(1) = RSTPoints(1)(lC)
        RSTPoint1(2) = RSTPoints(2)(lC)

        If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then

          Exit Sub

        End If
      End If

    Next

    DefineChange(ChangeType)

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FindEdge   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Find edge
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FindEdge(ByVal Top As Boolean, ByRef index1 As Integer, ByRef index2 As Integer)
    Dim z1, z2 As Double

    ' Starts from the highest (Top) or lowest RST vertex, then chooses which of its two loop
    ' neighbours completes the edge.
    FindVertex(Top, index1)

    If index1 >= 0 Then
      index2 = index1 + 1
      ' Neighbour after index1, wrapping from the last vertex to 0; its z is kept in z1.
      If index2 >= nPoints Then index2 = 0

      z1 = RSTPoints(2)(index2)

      index2 = index1 - 1
      ' Neighbour before index1, wrapping from 0 to the last vertex; its z is kept in z2.
      If index2 < 0 Then index2 = nPoints - 1

      z2 = RSTPoints(2)(index2)

      ' For the top edge the higher neighbour wins, for the bottom edge the lower one; on a tie
      ' the following neighbour is used. Example: from vertex 2 of the rectangle, z1 = 3 (vertex
      ' 3) and z2 = 0 (vertex 1), so the edge is (2,3).
      If Top Then
        If z2 > z1 Then
          index2 = index2
        Else
          index2 = index1 + 1
          If index2 >= nPoints Then index2 = 0
        End If
      Else
        If z2 < z1 Then
          index2 = index2
        Else
          index2 = index1 + 1
          If index2 >= nPoints Then index2 = 0
        End If
      End If
    Else

      ' No start vertex, so both indices report not found.
      index2 = -1

    End If
  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   FindVertex   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Find vertex for top or bottom
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Sub FindVertex(ByVal Top As Boolean, ByRef index As Integer)
    ' Callers pass index = -1 so the first vertex seeds the search; ties keep the earliest index,
    ' e.g. two vertices at z 3 give the lower index.
    Dim z_temp, z As Double

    For lC As Integer = 0 To (nPoints - 1)

      z_temp = RSTPoints(2)(lC)

      If index < 0 Then
        z = z_temp
        index = lC
      Else
        If Top Then
          If z_temp > z Then
            z = z_temp
            index = lC
          End If
        Else
          If z_temp < z Then
            z = z_temp
            index = lC
          End If
        End If
      End If

    Next

  End Sub
  ' -----------------------------------------------------------------------------------------------
  '   MovedVertex   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Find "one" moved vertex
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Function MovedVertex() As Integer
    ' Returns the index of the first vertex that moved beyond the tolerance, or -1 when none did;
    ' overwrites RSAPoint1 and RSTPoint1 as it scans.
    MovedVertex = -1
    For lC As Integer = 0 To (nPoints - 1)

      RSAPoint1(0) = RSAPoints(0)(lC)
      RSAPoint1(1) = RSAPoints(1)(lC)
      RSAPoint1(2) = RSAPoints(2)(lC)

      RSTPoint1(0) = RSTPoints(0)(lC)
      RSTPoint1(1) = RSTPoints(1)(lC)
      RSTPoint1(2) = RSTPoints(2)(lC)

      If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then

        MovedVertex = lC
        Exit For

      End If
    Next
  End Function
  ' -----------------------------------------------------------------------------------------------
  '   MovedVerticesCount   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Find the number moved vertex
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Function MovedVerticesCount() As Integer
    ' Counts vertices whose RSA and RST positions differ beyond the tolerance; 0 for a pair of
    ' identical loops.
    MovedVerticesCount = 0
    For lC As Integer = 0 To (nPoints - 1)

      RSAPoint1(0) = RSAPoints(0)(lC)
      RSAPoint1(1) = RSAPoints(1)(lC)
      RSAPoint1(2) = RSAPoints(2)(lC)

      RSTPoint1(0) = RSTPoints(0)(lC)
      RSTPoint1(1) = RSTPoints(1)(lC)
      RSTPoint1(2) = RSTPoints(2)(lC)

      If geom.PointsDistance(RSAPoint1, RSTPoint1) > 0.000001 Then

        MovedVerticesCount = MovedVerticesCount + 1

      End If
    Next

  End Function
  ' -----------------------------------------------------------------------------------------------
  '   VertexMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Check if vertex "Index" moved
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Function VertexMoved(ByVal Index As Object) As Boolean
    VertexMoved = False

    ' Out-of-range indices return False, e.g. Index = nPoints when FloorOneEdge adds 1 to the last
    ' vertex.
    If (Index >= 0) And (Index < nPoints) Then
      RSAPoint1(0) = RSAPoints(0)(Index)
      RSAPoint1(1) = RSAPoints(1)(Index)
      RSAPoint1(2) = RSAPoints(2)(Index)

      RSTPoint1(0) = RSTPoints(0)(Index)
      RSTPoint1(1) = RSTPoints(1)(Index)
      RSTPoint1(2) = RSTPoints(2)(Index)

      If Not IdenticalPoints(RSAPoint1, RSTPoint1) Then VertexMoved = True

    End If

  End Function
  ' -----------------------------------------------------------------------------------------------
  '   VertexVerticallyMoved   _________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  '   Purpose: Check if vertex "Index" moved vertically
  '
  ' ___________________________________________________________________________
  ' -----------------------------------------------------------------------------------------------
  Private Function VertexVerticallyMoved(ByVal Index As Object) As Boolean
    VertexVerticallyMoved = False

    ' Only the lower bound is checked; callers pass indices produced by FindEdge, which stay
    ' within 0 to nPoints - 1.
    If Index >= 0 Then
      RSAPoint1(0) = RSAPoints(0)(Index)
      RSAPoint1(1) = RSAPoints(1)(Index)
      RSAPoint1(2) = RSAPoints(2)(Index)

      RSTPoint1(0) = RSTPoints(0)(Index)
      RSTPoint1(1) = RSTPoints(1)(Index)
      RSTPoint1(2) = RSTPoints(2)(Index)

      Dim dif1(3) As Double

      geom.InitVect(dif1, (RSAPoint1(0) - RSTPoint1(0)), (RSAPoint1(1) - RSTPoint1(1)), (RSAPoint1(2) - RSTPoint1(2)))

      ' True when x and y are unchanged within tolerance, whatever happened to z, so an unchanged
      ' vertex also counts as vertically moved.
      If (Math.Abs(dif1(0)) < 0.000001) And (Math.Abs(dif1(1)) < 0.000001) Then VertexVerticallyMoved = True

    End If
  End Function
End Class
