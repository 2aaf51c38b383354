''' <summary>
''' Holds the options for sending a Revit model and keeps them in one of two stores, chosen by
''' UseRevitParams. One store is the project parameters, written through SetParam and read through
''' the Get...Param calls. The other is the Shared fields below, which every instance shares.
''' FromParams and ToParams move values between the fields and the active store, and FromJournal and
''' ToJournal do the same against the journal, acting only in parameter mode. FromJournal ends with
''' ToParams, so replayed values also land in the parameters.
''' </summary>
Public Class clSendOptions
    Inherits clOptions

    Public Correction As Boolean
    Public Selection As clSendOptions.SelectionEnum
    Public Materials As clSendOptions.MaterialsEnum
    Public Releases As clSendOptions.ReleasesEnum
    Public ReleasesConvert As Boolean
    ''' <summary>
    ''' Revit build, name and version number are stored only in parameter mode, taken from the
    ''' running application by ToParams and ToJournal. In shared mode, FromParams leaves these three
    ''' fields unchanged.
    ''' </summary>
    Public RevitBuild As String
    Public RevitName As String
    Public RevitNumber As String
    Public AnalyticalOffsets As Boolean
    Public Views As Boolean
    Public DeadLoadCase As Integer
    ''' <summary>
    ''' This option is stored as its integer value: Simplified is 0, Mixed 1 and Detailed 2.
    ''' </summary>
    Public CurtainWalls As clSendOptions.CurtainWallsEnum

    Public Enum CurtainWallsEnum
        Simplified
        Mixed
        Detailed
    End Enum

    Public Enum MaterialsEnum
        MaterialsDefault
        MaterialsCreate
        MaterialsMatch
    End Enum

    Public Enum ReleasesEnum
        ReleasesUseRevit
        ''' <summary>
        ''' Value 1 has no name, and because CType does not check the range, a stored 1 is read back
        ''' as an unnamed ReleasesEnum value.
        ''' </summary>
        ReleasesDontUse = 2
    End Enum

    ''' <summary>
    ''' Stored as 0 for EntireProject and 1 for CurrentSelection.
    ''' </summary>
    Public Enum SelectionEnum
        EntireProject
        CurrentSelection
    End Enum

    Public Const MyName = "SendOptions"
    Public Const RevitBuildParamName = "SOptRevitBuild"
    Public Const RevitNameParamName = "SOptRevitName"
    Public Const RevitNumberParamName = "SOptRevitNumber"

    Public Const CorrectionParamName = "SOptCorrection"
    Public Const SelectionParamName = "SOptSelection"
    Public Const MaterialsParamName = "SOptMaterials"
    Public Const ReleasesParamName = "SOptReleases"
    Public Const ReleasesConvertParamName = "SOptReleasesCnv"

    Public Const OffsetsParamName = "SOptOffsets"
    Public Const ViewsParamName = "SOptViews"
    Public Const DeadLoadCaseParamName = "SOptDeadLoadCase"
    Public Const CurtainWallsParamName = "SOptCurtainWalls"

    ''' <summary>
    ''' These fields are declared without a type, so they hold boxed Objects that FromParams
    ''' converts back to the field types. Their initial values match the defaults used when a
    ''' parameter or journal entry is absent, so both modes start from the same settings.
    ''' </summary>
    Private Shared SharedCorrection = False
    Private Shared SharedSelection = SelectionEnum.EntireProject
    Private Shared SharedMaterials = MaterialsEnum.MaterialsCreate
    Private Shared SharedReleases = ReleasesEnum.ReleasesDontUse
    Private Shared SharedReleasesConvert = True

    Private Shared SharedAnalyticalOffsets = False
    Private Shared SharedViews = False
    Private Shared SharedDeadLoadCase = 1
    Private Shared SharedCurtainWalls = CurtainWallsEnum.Simplified

    Public Sub FromParams()
        If UseRevitParams Then
            RevitBuild = GetTextParam(RevitBuildParamName, "")
            RevitName = GetTextParam(RevitNameParamName, "")
            RevitNumber = GetTextParam(RevitNumberParamName, "")
            Correction = GetBoolParam(CorrectionParamName, False)
            ' Enum options are stored as integers and cast back without a range check, so any
            ' stored integer is accepted.
            Selection = CType(GetIntegerParam(SelectionParamName, SelectionEnum.EntireProject), SelectionEnum)
            Materials = CType(GetIntegerParam(MaterialsParamName, MaterialsEnum.MaterialsCreate), MaterialsEnum)
            Releases = CType(GetIntegerParam(ReleasesParamName, ReleasesEnum.ReleasesDontUse), ReleasesEnum)
            ReleasesConvert = GetBoolParam(ReleasesConvertParamName, True)

            AnalyticalOffsets = GetBoolParam(OffsetsParamName, False)
            Views = GetBoolParam(ViewsParamName, False)
            DeadLoadCase = GetIntegerParam(DeadLoadCaseParamName, 1)
            CurtainWalls = CType(GetIntegerParam(CurtainWallsParamName, CurtainWallsEnum.Simplified), CurtainWallsEnum)
        Else
            ' In shared mode, values come from the last ToParams call of any instance, or from the
            ' initial defaults.
            Correction = CType(SharedCorrection, Boolean)
            Selection = CType(SharedSelection, SelectionEnum)
            Materials = CType(SharedMaterials, MaterialsEnum)
            Releases = CType(SharedReleases, ReleasesEnum)
            ReleasesConvert = SharedReleasesConvert

            AnalyticalOffsets = CType(SharedAnalyticalOffsets, Boolean)
            Views = CType(SharedViews, Boolean)
            DeadLoadCase = CType(SharedDeadLoadCase, Integer)
            CurtainWalls = CType(SharedCurtainWalls, CurtainWallsEnum)
        End If
    End Sub

    Public Sub ToParams()
        If UseRevitParams Then
            ' This runs before any value is written. The three version parameters record the
            ' running application, not values read earlier.
            ProjectInfo.SetSendOptionsInProjectInfoInstanceBindings()
            SetParam(RevitBuildParamName, RevitUtl.TheRevitApplication.VersionBuild)
            SetParam(RevitNameParamName, RevitUtl.TheRevitApplication.VersionName)
            SetParam(RevitNumberParamName, RevitUtl.TheRevitApplication.VersionNumber)
            SetParam(CorrectionParamName, Correction)
            SetParam(SelectionParamName, CInt(Selection))
            SetParam(MaterialsParamName, CInt(Materials))
            SetParam(ReleasesParamName, CInt(Releases))
            SetParam(ReleasesConvertParamName, ReleasesConvert)
            SetParam(OffsetsParamName, AnalyticalOffsets)
            SetParam(ViewsParamName, Views)
            SetParam(DeadLoadCaseParamName, DeadLoadCase)
            SetParam(CurtainWallsParamName, CType(CurtainWalls, Integer))
        Else
            ' Shared mode keeps no Revit version data.
            SharedCorrection = Correction
            SharedSelection = Selection
            SharedMaterials = Materials
            SharedReleases = Releases
            SharedReleasesConvert = ReleasesConvert
            SharedAnalyticalOffsets = AnalyticalOffsets
            SharedViews = Views
            SharedDeadLoadCase = DeadLoadCase
            SharedCurtainWalls = CurtainWalls
        End If
    End Sub

    Public Sub FromJournal()
        If UseRevitParams Then
            ' The journal supplies no version fields, so the ToParams call below stamps the
            ' running application's version instead.
            Correction = GetBoolFromJournal(MyName, CorrectionParamName, False)
            Selection = CType(GetIntegerFromJournal(MyName, SelectionParamName, SelectionEnum.EntireProject), SelectionEnum)
            Materials = CType(GetIntegerFromJournal(MyName, MaterialsParamName, MaterialsEnum.MaterialsCreate), MaterialsEnum)
            Releases = CType(GetIntegerFromJournal(MyName, ReleasesParamName, ReleasesEnum.ReleasesDontUse), ReleasesEnum)
            ReleasesConvert = GetBoolFromJournal(MyName, ReleasesConvertParamName, True)
            AnalyticalOffsets = GetBoolFromJournal(MyName, OffsetsParamName, False)
            Views = GetBoolFromJournal(MyName, ViewsParamName, False)
            DeadLoadCase = GetIntegerFromJournal(MyName, DeadLoadCaseParamName, 1)
            CurtainWalls = CType(GetIntegerFromJournal(MyName, CurtainWallsParamName, CurtainWallsEnum.Simplified), CurtainWallsEnum)
            ' Writes the replayed values straight into the project parameters.
            ToParams()
        End If
    End Sub

    Public Sub ToJournal()
        If UseRevitParams Then
            ' Uses the same bindings call and field set as ToParams, but each value is written to
            ' the journal under the MyName key.
            ProjectInfo.SetSendOptionsInProjectInfoInstanceBindings()
            SetJournal(MyName, RevitBuildParamName, RevitUtl.TheRevitApplication.VersionBuild)
            SetJournal(MyName, RevitNameParamName, RevitUtl.TheRevitApplication.VersionName)
            SetJournal(MyName, RevitNumberParamName, RevitUtl.TheRevitApplication.VersionNumber)
            SetJournal(MyName, CorrectionParamName, Correction)
            SetJournal(MyName, SelectionParamName, CInt(Selection))
            SetJournal(MyName, MaterialsParamName, CInt(Materials))
            SetJournal(MyName, ReleasesParamName, CInt(Releases))
            SetJournal(MyName, ReleasesConvertParamName, ReleasesConvert)
            SetJournal(MyName, OffsetsParamName, AnalyticalOffsets)
            SetJournal(MyName, ViewsParamName, Views)
            SetJournal(MyName, DeadLoadCaseParamName, DeadLoadCase)
            SetJournal(MyName, CurtainWallsParamName, CInt(CurtainWalls))
        End If
    End Sub


End Class
