' Keeps a table of building levels as parallel arrays indexed by storey, held in ascending
' elevation order in meters. StoreysInit resets the count and the shared maps. StoreysAdd inserts
' a level at its sorted place, and each StoreysGet function reads one column at an index,
' returning a default when the index is out of range. StoreysCount also drops the
' element-to-storey map, so StoreysInit must run again before that map is used. Option Compare
' Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.Creation
Imports REX.Geometry.Revit
Imports REX.Geometry.Structure
Imports RobotOM
Imports REX.DRevit2Robot.Revit2RobotCommon
Imports REX.DRevit2Robot.Revit2RobotConstants
Imports REX.DRevit2Robot.Revit2RobotConversion

Partial Friend Module Storeys
    ''' <summary>
    ''' Each of these arrays holds nStorey valid entries and is resized and shifted together with
    ''' the others, so one index names the same storey in every array.
    ''' </summary>
    Private vStoreyLevel() As Double
    Private vStoreyName() As String
    Private vStoreyId() As ElementId
    Private vStoreyRMIndex() As Integer
    Private vStoreyBuilding() As Integer
    Private vStoreyStructural() As Integer
    Private nStorey As Integer
    Private dStoreyLevelElevations As Scripting.Dictionary

    Private vRMStoreyLevels() As Double, nRMStoreyLevels As Integer

    Public StoreyFloorPlan As ViewFamilyType
    Public StoreyStructuralPlan As ViewFamilyType

    Private dElemStorey As Dictionary(Of Integer, KeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Revit reports lengths in feet, and elevations are stored here in meters.
    ''' </summary>
    Private Const FEET2METERS As Double = 0.3048

    '
    '   INITIALIZATION
    '
    Sub StoreysInit()
        nStorey = 0
        nRMStoreyLevels = 0
        ' A late-bound COM dictionary, created fresh on each init.
        dStoreyLevelElevations = CreateObject("Scripting.Dictionary")
        dElemStorey = New Dictionary(Of Integer, KeyValuePair(Of Integer, String))
        StoreyFloorPlan = Nothing
        StoreyStructuralPlan = Nothing
    End Sub

    '
    ' END_Method: StoreysCount
    '
    Function StoreysCount() As Integer
        Dim res As Integer = nStorey
        ' Releases the element-to-storey map as a side effect of counting; it stays Nothing until
        ' StoreysInit runs again.
        dElemStorey = Nothing
        StoreysCount = res
    End Function

    '
    ' END_Method: StoreysGetName
    '
    Function StoreysGetName(index As Integer) As String
        Dim res As String = ""
        If index >= 0 And index < nStorey Then
            res = vStoreyName(index)
        End If
        StoreysGetName = res
    End Function
    '
    ' END_Method: StoreysGetLevel
    '
    Function StoreysGetLevel(index As Integer) As Double
        Dim res As Double = 0
        If index >= 0 And index < nStorey Then
            res = vStoreyLevel(index)
        End If
        StoreysGetLevel = res
    End Function
    '
    ' END_Method: StoreysGetId
    '
    Function StoreysGetId(index As Integer) As ElementId
        Dim res As ElementId
        If index >= 0 And index < nStorey Then
            res = vStoreyId(index)
        Else
            ' An out-of-range index yields an id of value 0 rather than Nothing.
            res = New ElementId(0L)
        End If
        StoreysGetId = res

    End Function

    '
    ' END_Method: StoreysGetIsBuilding
    '
    Function StoreysGetIsBuilding(index As Integer) As Boolean
        Dim res As Boolean = False
        If index >= 0 And index < nStorey Then
            ' The flag is stored as an Integer, so any nonzero value reads as True.
            If vStoreyBuilding(index) Then
                res = True
            End If
        End If
        StoreysGetIsBuilding = res
    End Function

    '
    ' END_Method: StoreysGetIsStructural
    '
    Function StoreysGetIsStructural(index As Integer) As Boolean
        Dim res As Boolean = False
        If index >= 0 And index < nStorey Then
            If vStoreyStructural(index) Then
                res = True
            End If
        End If
        StoreysGetIsStructural = res
    End Function

    '
    ' BEGIN_Method: StoreysAdd
    '
    Sub StoreysAdd(ByVal name As String, ByVal level As ElementId, ByVal elevationFeet As Double, Optional ByVal add2statistics As Boolean = True)
        ' A level is registered once. Entries stay sorted by elevation, so an index range covers
        ' the storeys between two elevations.
        For i As Integer = 0 To nStorey - 1
            ' Duplicates are matched by id value, so re-adding a known level changes nothing,
            ' including the statistics count.
            If vStoreyId(i).Value = level.Value Then Exit Sub
        Next
        Dim elevation As Double = elevationFeet * FEET2METERS
        Dim pos As Integer = nStorey
        ' The scan steps back only past strictly higher elevations, so a level at the same height
        ' as an existing one goes after it. For example, with 0, 3 and 6 m stored, adding 3 m
        ' stops at pos 2, between the old 3 m and the 6 m entry.
        While pos > 0 AndAlso vStoreyLevel(pos - 1) > elevation
            pos -= 1
        End While
        nStorey += 1
        ' Grows every array by one slot before entries are shifted up from the end toward pos.
        ReDim Preserve vStoreyLevel(nStorey - 1), vStoreyName(nStorey - 1), vStoreyId(nStorey - 1), vStoreyRMIndex(nStorey - 1), vStoreyBuilding(nStorey - 1), vStoreyStructural(nStorey - 1)
        For i As Integer = nStorey - 1 To pos + 1 Step -1
            vStoreyLevel(i) = vStoreyLevel(i - 1) : vStoreyName(i) = vStoreyName(i - 1) : vStoreyId(i) = vStoreyId(i - 1)
            vStoreyRMIndex(i) = vStoreyRMIndex(i - 1) : vStoreyBuilding(i) = vStoreyBuilding(i - 1) : vStoreyStructural(i) = vStoreyStructural(i - 1)
        Next
        vStoreyLevel(pos) = elevation
        vStoreyName(pos) = name
        vStoreyId(pos) = level
        ' A value of -1 marks that no index has been assigned to this storey yet.
        vStoreyRMIndex(pos) = -1
        ' A level without the flags counts as a structural building storey.
        vStoreyBuilding(pos) = LevelFlag(level, BuiltInParameter.LEVEL_IS_BUILDING_STORY)
        vStoreyStructural(pos) = LevelFlag(level, BuiltInParameter.LEVEL_IS_STRUCTURAL)
        ' The count rises only for newly inserted levels, and only when statistics are requested
        ' and the statistics object exists.
        If add2statistics AndAlso TheRevitStatistics IsNot Nothing Then TheRevitStatistics.nLevels += 1
    End Sub

End Module
