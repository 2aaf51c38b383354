Option Compare Text

Imports Autodesk.Revit.DB

''' <summary>
''' Storeys on both sides: model levels are registered with StoreysAdd (elevations kept in metres),
''' analysis storeys are read by StoreysRMObjectsInfo. An analysis storey spans from the level below it
''' (or the base level) up to its own level, which carries its name.
''' </summary>
Partial Friend Module Storeys

    ''' <summary>
    ''' Names of the analysis storey tops in vRMStoreyLevels; entry 0, the base level, has none.
    ''' </summary>
    Private vRMStoreyName() As String

    ''' <summary>
    ''' Levels closer than this, in metres, are the same level.
    ''' </summary>
    Private Const STOREY_EPS As Double = 0.001

    Private Function LevelFlag(ByVal level As ElementId, ByVal flag As BuiltInParameter) As Integer
        LevelFlag = 1
        On Error Resume Next
        Dim par As Parameter = TheRevitParameters.GetParameterByEnum(TheRevitDocument.GetElement(level), flag)
        If par IsNot Nothing Then LevelFlag = par.AsInteger()
    End Function

    ''' <summary>
    ''' Registers every level of the document as a storey.
    ''' </summary>
    Sub FindRevitLevelElements()
        For Each element As Element In RevitUtl.GetAllElements(TheRevitDocument, New List(Of Type) From {GetType(Level)})
            Dim lvl As Level = CType(element, Level)
            StoreysAdd(lvl.Name, lvl.Id, lvl.ProjectElevation, False)
        Next
    End Sub

    ''' <summary>
    ''' The plan view types new levels get views of; the first of each kind is kept.
    ''' </summary>
    Sub StoreyRegisterViewFamilyType(ByVal viewFamilyType As ViewFamilyType)
        If viewFamilyType.ViewFamily = ViewFamily.FloorPlan Then
            If StoreyFloorPlan Is Nothing Then StoreyFloorPlan = viewFamilyType
        ElseIf viewFamilyType.ViewFamily = ViewFamily.StructuralPlan Then
            If StoreyStructuralPlan Is Nothing Then StoreyStructuralPlan = viewFamilyType
        End If
    End Sub

    ''' <summary>
    ''' Creates a level at the elevation (metres, model frame) unless a registered level is
    ''' already there, with a floor plan and a structural plan when those view types are known.
    ''' A name already in use keeps the name the host gives.
    ''' </summary>
    Sub StoreysAddToRevitLevels(ByVal name As String, ByVal elevationMeters As Double, ByVal creationDocument As Autodesk.Revit.Creation.Document)
        For i As Integer = 0 To nStorey - 1
            If Math.Abs(vStoreyLevel(i) - elevationMeters) < STOREY_EPS Then Exit Sub
        Next
        Dim newLevel As Level
        Try
            newLevel = Level.Create(TheRevitDocument, elevationMeters / FEET2METERS)
        Catch ex As Exception
            TheLogger.Log(REX.Common.REXLogger.Level.lvERROR, My.Resources.R2R_LevelCreated, ex)
            Exit Sub
        End Try
        If Trim(name) <> "" Then
            Try
                newLevel.Name = name
            Catch ex As Exception
            End Try
        End If
        For Each viewType As ViewFamilyType In New ViewFamilyType() {StoreyFloorPlan, StoreyStructuralPlan}
            If viewType IsNot Nothing Then
                Try
                    ViewPlan.Create(TheRevitDocument, viewType.Id, newLevel.Id)
                Catch ex As Exception
                End Try
            End If
        Next
        StoreysAdd(newLevel.Name, newLevel.Id, newLevel.ProjectElevation, True)
        TheLog.Add(My.Resources.R2R_LevelCreated & ": " & newLevel.Name, newLevel.Id.Value, False, False, True)
    End Sub

    ''' <summary>
    ''' The registered level at or just below the point (feet), or Nothing when none is below.
    ''' </summary>
    Function FindStorey4Point(ByVal point As XYZ) As Level
        Dim found As Level = Nothing
        Dim elevation As Double = point.Z * FEET2METERS
        For i As Integer = 0 To nStorey - 1
            If vStoreyLevel(i) > elevation + STOREY_EPS Then Exit For
            Dim lvl As Level = TryCast(TheRevitDocument.GetElement(vStoreyId(i)), Level)
            If lvl IsNot Nothing Then found = lvl
        Next
        Return found
    End Function

    ''' <summary>
    ''' The same for a point given as an array of coordinates.
    ''' </summary>
    Function FindStorey4Point(ByVal point As Object) As Level
        Return FindStorey4Point(New XYZ(point(0), point(1), point(2)))
    End Function

    ''' <summary>
    ''' The lowest structural storey at or above the elevation (metres), -1 when none.
    ''' </summary>
    Function StoreysGetHigherStructureStorey(ByVal elevationMeters As Double) As Integer
        For i As Integer = 0 To nStorey - 1
            If StoreysGetIsStructural(i) AndAlso vStoreyLevel(i) >= elevationMeters - STOREY_EPS Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The highest structural storey at or below the elevation (metres), -1 when none.
    ''' </summary>
    Function StoreysGetLowerStructureStorey(ByVal elevationMeters As Double) As Integer
        For i As Integer = nStorey - 1 To 0 Step -1
            If StoreysGetIsStructural(i) AndAlso vStoreyLevel(i) <= elevationMeters + STOREY_EPS Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Sends the building storeys: the lowest becomes the analysis base level and each one above it
    ''' the top of an analysis storey of the same name. Storeys already there are replaced.
    ''' </summary>
    Sub StoreysDefine()
        If Revit2RobotRSAOnly.TheRobotStructure Is Nothing OrElse Not RobotCOMVersion.RM_IsCOMWithStoreys() Then Exit Sub
        Dim mngr As RobotOM.RobotStoreyMngr = Revit2RobotRSAOnly.TheRobotStructure.Storeys
        If mngr Is Nothing Then Exit Sub
        mngr.DeleteAll()
        Dim baseSet As Boolean = False
        For i As Integer = 0 To nStorey - 1
            If StoreysGetIsBuilding(i) Then
                Dim elevation As Double = clTransform.Instance.OffsetElevationRST2RSAmeters(vStoreyLevel(i))
                If Not baseSet Then
                    mngr.BaseLevel = elevation
                    baseSet = True
                Else
                    mngr.Create2(vStoreyName(i), elevation)
                End If
                vStoreyRMIndex(i) = mngr.Count
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the analysis storeys: entry 0 is the base level and entry i the top of storey i, in
    ''' analysis metres.
    ''' </summary>
    Sub StoreysRMObjectsInfo()
        nRMStoreyLevels = 0
        If Revit2RobotRSAOnly.TheRobotStructure Is Nothing Then Exit Sub
        Dim mngr As RobotOM.RobotStoreyMngr = Revit2RobotRSAOnly.TheRobotStructure.Storeys
        If mngr Is Nothing OrElse mngr.Count = 0 Then Exit Sub
        ReDim vRMStoreyLevels(mngr.Count), vRMStoreyName(mngr.Count)
        vRMStoreyLevels(0) = mngr.BaseLevel
        vRMStoreyName(0) = ""
        For i As Integer = 1 To mngr.Count
            Dim storey As RobotOM.RobotStorey = mngr.Get(i)
            vRMStoreyLevels(i) = storey.Level + storey.Height
            vRMStoreyName(i) = storey.Name
        Next
        nRMStoreyLevels = mngr.Count + 1
    End Sub

    ''' <summary>
    ''' The name of the analysis storey holding the bar or panel of that number (by its lowest
    ''' point), or "" outside every storey.
    ''' </summary>
    Function StoreysGetRMStoreyName4Object(ByVal number As Integer) As String
        Dim index As Integer = RMStoreyIndex4Object(number)
        If index > 0 Then Return vRMStoreyName(index)
        Return ""
    End Function

    ''' <summary>
    ''' Remembers the analysis storey of the bar or panel an updated element comes from.
    ''' </summary>
    Sub StoreysCollectUpdateInfo(ByVal robotObject As Object, ByVal element As Element)
        If dElemStorey Is Nothing Then dElemStorey = New Dictionary(Of Integer, KeyValuePair(Of Integer, String))
        Dim index As Integer = RMStoreyIndex4Object(robotObject.Number)
        If index > 0 Then dElemStorey(CInt(element.Id.Value)) = New KeyValuePair(Of Integer, String)(index, vRMStoreyName(index))
    End Sub

    ''' <summary>
    ''' Gives every analysis storey that holds an updated element a model level at its bottom and at
    ''' its top, named like the analysis storey; levels already there are kept.
    ''' </summary>
    Sub StoreysSynchronizeWithRevitLevels(ByVal creationDocument As Autodesk.Revit.Creation.Document)
        If dElemStorey Is Nothing OrElse nRMStoreyLevels = 0 Then Exit Sub
        Dim indices As New SortedSet(Of Integer)
        For Each pair As KeyValuePair(Of Integer, String) In dElemStorey.Values
            indices.Add(pair.Key)
        Next
        For Each index As Integer In indices
            StoreysAddToRevitLevels(vRMStoreyName(index - 1), clTransform.Instance.OffsetElevationRSA2RSTmeters(vRMStoreyLevels(index - 1)), creationDocument)
            StoreysAddToRevitLevels(vRMStoreyName(index), clTransform.Instance.OffsetElevationRSA2RSTmeters(vRMStoreyLevels(index)), creationDocument)
        Next
    End Sub

    Sub StoreysEnd()
        nStorey = 0
        nRMStoreyLevels = 0
        dStoreyLevelElevations = Nothing
        dElemStorey = Nothing
        StoreyFloorPlan = Nothing
        StoreyStructuralPlan = Nothing
    End Sub

    ''' <summary>
    ''' The analysis storey (1 to n) whose span holds the lowest point of the bar or panel, -1 when
    ''' there is none or the object is not found.
    ''' </summary>
    Private Function RMStoreyIndex4Object(ByVal number As Integer) As Integer
        RMStoreyIndex4Object = -1
        If nRMStoreyLevels < 2 Then Exit Function
        Dim z As Double
        If Not RobotObjectBottom(number, z) Then Exit Function
        For i As Integer = 1 To nRMStoreyLevels - 1
            If z >= vRMStoreyLevels(i - 1) - STOREY_EPS AndAlso z < vRMStoreyLevels(i) - STOREY_EPS Then Return i
        Next
    End Function

    ''' <summary>
    ''' Lowest Z (analysis metres) of a bar's end nodes or of a panel's contour.
    ''' </summary>
    Private Function RobotObjectBottom(ByVal number As Integer, ByRef z As Double) As Boolean
        Dim found As Boolean = False
        On Error GoTo LExit
        If m_BarServ.Exist(number) Then
            Dim bar As RobotOM.RobotBar = m_BarServ.Get(number)
            z = Math.Min(m_NodServ.Get(bar.StartNode).Z, m_NodServ.Get(bar.EndNode).Z)
            found = True
        ElseIf m_ObjServ.Exist(number) Then
            Dim obj As RobotOM.RobotObjObject = m_ObjServ.Get(number)
            Dim contour As RobotOM.RobotGeoContour = obj.Main.Geometry
            For i As Integer = 1 To contour.Segments.Count
                Dim pz As Double = contour.Segments.Get(i).P1.Z
                If Not found OrElse pz < z Then z = pz
                found = True
            Next
        End If
LExit:
        Return found
    End Function

End Module
