Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("REX.DRevit2Robot.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BMP_send() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BMP_send", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BMP_send_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BMP_send_on", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BMP_update() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BMP_update", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property BMP_update_on() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BMP_update_on", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LOG_FAMILIES() As String
            Get
                Return ResourceManager.GetString("LOG_FAMILIES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_FAMILY_SYMBOLS() As String
            Get
                Return ResourceManager.GetString("LOG_FAMILY_SYMBOLS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_FLOOR_TYPES() As String
            Get
                Return ResourceManager.GetString("LOG_FLOOR_TYPES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_FOOTINGS() As String
            Get
                Return ResourceManager.GetString("LOG_FOOTINGS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_GRIDS() As String
            Get
                Return ResourceManager.GetString("LOG_GRIDS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_INFO_CHOOSE() As String
            Get
                Return ResourceManager.GetString("LOG_INFO_CHOOSE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_INFO_NO_UPDATE() As String
            Get
                Return ResourceManager.GetString("LOG_INFO_NO_UPDATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_INFO_SELECT() As String
            Get
                Return ResourceManager.GetString("LOG_INFO_SELECT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_INFO_UPDATED() As String
            Get
                Return ResourceManager.GetString("LOG_INFO_UPDATED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_LEVELS() As String
            Get
                Return ResourceManager.GetString("LOG_LEVELS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_MATERIALS() As String
            Get
                Return ResourceManager.GetString("LOG_MATERIALS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_SECTION_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("LOG_SECTION_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_SECTION_UPDATED() As String
            Get
                Return ResourceManager.GetString("LOG_SECTION_UPDATED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LOG_WALL_TYPES() As String
            Get
                Return ResourceManager.GetString("LOG_WALL_TYPES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ActionsAnalyticalModelChange() As String
            Get
                Return ResourceManager.GetString("R2R_ActionsAnalyticalModelChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ActionsInvalidChange() As String
            Get
                Return ResourceManager.GetString("R2R_ActionsInvalidChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ActionsNone() As String
            Get
                Return ResourceManager.GetString("R2R_ActionsNone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ActionsPhysicalModelChange() As String
            Get
                Return ResourceManager.GetString("R2R_ActionsPhysicalModelChange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ADBDatabase() As String
            Get
                Return ResourceManager.GetString("R2R_ADBDatabase", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ADBDatabaseDsc() As String
            Get
                Return ResourceManager.GetString("R2R_ADBDatabaseDsc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ADBHide() As String
            Get
                Return ResourceManager.GetString("R2R_ADBHide", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ADBShow() As String
            Get
                Return ResourceManager.GetString("R2R_ADBShow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_AskContinue() As String
            Get
                Return ResourceManager.GetString("R2R_AskContinue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_AutodeskRevit() As String
            Get
                Return ResourceManager.GetString("R2R_AutodeskRevit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_BarNumber() As String
            Get
                Return ResourceManager.GetString("R2R_BarNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CannotActivateRSAProject() As String
            Get
                Return ResourceManager.GetString("R2R_CannotActivateRSAProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ChangingFloorType() As String
            Get
                Return ResourceManager.GetString("R2R_ChangingFloorType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ChangingWallType() As String
            Get
                Return ResourceManager.GetString("R2R_ChangingWallType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPBeamChanged() As String
            Get
                Return ResourceManager.GetString("R2R_CMPBeamChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPBeamLength() As String
            Get
                Return ResourceManager.GetString("R2R_CMPBeamLength", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPBeamMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPBeamMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPBeamOneEndMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPBeamOneEndMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPBeamVerticalOffset() As String
            Get
                Return ResourceManager.GetString("R2R_CMPBeamVerticalOffset", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumn2Slanted() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumn2Slanted", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumnBottom() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumnBottom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumnBottomAndTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumnBottomAndTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumnChanged() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumnChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumnMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumnMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPColumnTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPColumnTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorChanged() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorMovedHorizontally() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorMovedHorizontally", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorMovedVertically() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorMovedVertically", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorOneEdge() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorOneEdge", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPFloorOneVertex() As String
            Get
                Return ResourceManager.GetString("R2R_CMPFloorOneVertex", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumn2Vertical() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumn2Vertical", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumnBottom() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumnBottom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumnBottomAndTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumnBottomAndTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumnChanged() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumnChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumnMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumnMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPSlantedColumnTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPSlantedColumnTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallBottom() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallBottom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallBottomAndTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallBottomAndTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallChanged() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallMoved() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallMoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallMovedHorizontally() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallMovedHorizontally", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallMovedVertically() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallMovedVertically", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallSides() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallSides", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CMPWallTop() As String
            Get
                Return ResourceManager.GetString("R2R_CMPWallTop", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSChangeRange() As String
            Get
                Return ResourceManager.GetString("R2R_CSChangeRange", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSChangeRangeBelow() As String
            Get
                Return ResourceManager.GetString("R2R_CSChangeRangeBelow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSChangeRangeOver() As String
            Get
                Return ResourceManager.GetString("R2R_CSChangeRangeOver", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuFilter2CellValue() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuFilter2CellValue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuFilter2Selection() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuFilter2Selection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuFilterRemove() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuFilterRemove", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuSelectAll() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuSelectAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuSelectAllWithCellValue() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuSelectAllWithCellValue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSMenuSelectAllWithSameCellValue() As String
            Get
                Return ResourceManager.GetString("R2R_CSMenuSelectAllWithSameCellValue", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_CSTabElements() As String
            Get
                Return ResourceManager.GetString("R2R_CSTabElements", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Degenerated() As String
            Get
                Return ResourceManager.GetString("R2R_Degenerated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_DRevit2RobotReadableLong() As String
            Get
                Return ResourceManager.GetString("R2R_DRevit2RobotReadableLong", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_DRevit2RobotReadableShort() As String
            Get
                Return ResourceManager.GetString("R2R_DRevit2RobotReadableShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Element() As String
            Get
                Return ResourceManager.GetString("R2R_Element", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ErrNoSection() As String
            Get
                Return ResourceManager.GetString("R2R_ErrNoSection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_360_LOGIN_REQUIRED() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_360_LOGIN_REQUIRED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_360_NOT_ENTITLED() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_360_NOT_ENTITLED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_EXPORT_FIRST() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_EXPORT_FIRST", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_NO_ELEMENTS() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_NO_ELEMENTS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_NO_ROBOT() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_NO_ROBOT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_NO_SEL_ELEMENTS() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_NO_SEL_ELEMENTS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_OPEN_STRUCTURE() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_OPEN_STRUCTURE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_PARAM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_PARAM_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_PARAM_ZERO() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_PARAM_ZERO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_PROT() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_PROT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ERROR_STRUCTURE_NOT_ACTIVE() As String
            Get
                Return ResourceManager.GetString("R2R_ERROR_STRUCTURE_NOT_ACTIVE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Error_WhileTransfer() As String
            Get
                Return ResourceManager.GetString("R2R_Error_WhileTransfer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ErrorRMProjectCreatedFromSelection() As String
            Get
                Return ResourceManager.GetString("R2R_ErrorRMProjectCreatedFromSelection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Export() As String
            Get
                Return ResourceManager.GetString("R2R_Export", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ExportFile() As String
            Get
                Return ResourceManager.GetString("R2R_ExportFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ExtOnlyOnRevit() As String
            Get
                Return ResourceManager.GetString("R2R_ExtOnlyOnRevit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ExtOnlyOnRevitOrRobot() As String
            Get
                Return ResourceManager.GetString("R2R_ExtOnlyOnRevitOrRobot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FILE_NOT_SAVED() As String
            Get
                Return ResourceManager.GetString("R2R_FILE_NOT_SAVED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FILE_NOT_SELECTED() As String
            Get
                Return ResourceManager.GetString("R2R_FILE_NOT_SELECTED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FileDefaultName() As String
            Get
                Return ResourceManager.GetString("R2R_FileDefaultName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FileFilterAll() As String
            Get
                Return ResourceManager.GetString("R2R_FileFilterAll", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FileFilterRtd() As String
            Get
                Return ResourceManager.GetString("R2R_FileFilterRtd", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FileFilterSmx() As String
            Get
                Return ResourceManager.GetString("R2R_FileFilterSmx", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FileNotExist() As String
            Get
                Return ResourceManager.GetString("R2R_FileNotExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage01() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage01", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage02() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage02", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage03() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage03", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage04() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage04", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage05() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage05", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FinishedMessage06() As String
            Get
                Return ResourceManager.GetString("R2R_FinishedMessage06", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Floor() As String
            Get
                Return ResourceManager.GetString("R2R_Floor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_FloorType() As String
            Get
                Return ResourceManager.GetString("R2R_FloorType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_GlutMustBeInstalled() As String
            Get
                Return ResourceManager.GetString("R2R_GlutMustBeInstalled", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_GP() As String
            Get
                Return ResourceManager.GetString("R2R_GP", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_GridsAndViewsOnly() As String
            Get
                Return ResourceManager.GetString("R2R_GridsAndViewsOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InfoAnalyzeAsChanged() As String
            Get
                Return ResourceManager.GetString("R2R_InfoAnalyzeAsChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InfoBarUserNumberChanged() As String
            Get
                Return ResourceManager.GetString("R2R_InfoBarUserNumberChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InfoObjUserNumberChanged() As String
            Get
                Return ResourceManager.GetString("R2R_InfoObjUserNumberChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InfoSectionChanged() As String
            Get
                Return ResourceManager.GetString("R2R_InfoSectionChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InfoStructuralUsageChanged() As String
            Get
                Return ResourceManager.GetString("R2R_InfoStructuralUsageChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InstanceRegistered() As String
            Get
                Return ResourceManager.GetString("R2R_InstanceRegistered", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_InstancesRegistered() As String
            Get
                Return ResourceManager.GetString("R2R_InstancesRegistered", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Item() As String
            Get
                Return ResourceManager.GetString("R2R_Item", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_ANGLE() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_ANGLE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_BEAM_COLUMN() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_BEAM_COLUMN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_BEAM_GIRDER() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_BEAM_GIRDER", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_COL_CONCR() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_COL_CONCR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_COL_FIXED() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_COL_FIXED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_COL_PINNED() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_COL_PINNED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_GUSSET_CROSS() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_GUSSET_CROSS", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_GUSSET_FLANGE() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_GUSSET_FLANGE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_GUSSET_SIMPLE() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_GUSSET_SIMPLE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_KNEE_BOLTED() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_KNEE_BOLTED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_KNEE_WELDED() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_KNEE_WELDED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_TUBE() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_TUBE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_JCT_UNKNOWN() As String
            Get
                Return ResourceManager.GetString("R2R_JCT_UNKNOWN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LevelCreated() As String
            Get
                Return ResourceManager.GetString("R2R_LevelCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LOAD_SELECTION() As String
            Get
                Return ResourceManager.GetString("R2R_LOAD_SELECTION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogDTHourMinSecs() As String
            Get
                Return ResourceManager.GetString("R2R_LogDTHourMinSecs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogDTMinSecs() As String
            Get
                Return ResourceManager.GetString("R2R_LogDTMinSecs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogDTSecs() As String
            Get
                Return ResourceManager.GetString("R2R_LogDTSecs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogExeTime() As String
            Get
                Return ResourceManager.GetString("R2R_LogExeTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogFinish() As String
            Get
                Return ResourceManager.GetString("R2R_LogFinish", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogFinished() As String
            Get
                Return ResourceManager.GetString("R2R_LogFinished", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogOperationDelete() As String
            Get
                Return ResourceManager.GetString("R2R_LogOperationDelete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogOperationInsert() As String
            Get
                Return ResourceManager.GetString("R2R_LogOperationInsert", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogOperationUpdate() As String
            Get
                Return ResourceManager.GetString("R2R_LogOperationUpdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogStageExeTime() As String
            Get
                Return ResourceManager.GetString("R2R_LogStageExeTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_LogStart() As String
            Get
                Return ResourceManager.GetString("R2R_LogStart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_MsgConfirmation() As String
            Get
                Return ResourceManager.GetString("R2R_MsgConfirmation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated() As String
            Get
                Return ResourceManager.GetString("R2R_MsgIncomingModelDiffersSignificantlyFromTheUpdated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_MsgPreviousResultsExist() As String
            Get
                Return ResourceManager.GetString("R2R_MsgPreviousResultsExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_MsgResultsRemoved() As String
            Get
                Return ResourceManager.GetString("R2R_MsgResultsRemoved", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_NoLicenseViaFileOnly() As String
            Get
                Return ResourceManager.GetString("R2R_NoLicenseViaFileOnly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_NotFloorNotWall() As String
            Get
                Return ResourceManager.GetString("R2R_NotFloorNotWall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_NotFoundReplaced() As String
            Get
                Return ResourceManager.GetString("R2R_NotFoundReplaced", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_OpenFileTitle() As String
            Get
                Return ResourceManager.GetString("R2R_OpenFileTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Opening() As String
            Get
                Return ResourceManager.GetString("R2R_Opening", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_OpenSMXXFileTitle() As String
            Get
                Return ResourceManager.GetString("R2R_OpenSMXXFileTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_OperationTimedOut() As String
            Get
                Return ResourceManager.GetString("R2R_OperationTimedOut", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_PanelThickness2FloorType() As String
            Get
                Return ResourceManager.GetString("R2R_PanelThickness2FloorType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_PanelThickness2WallType() As String
            Get
                Return ResourceManager.GetString("R2R_PanelThickness2WallType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAreaLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAreaLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAreaSupports() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAreaSupports", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAreaSupportTypes() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAreaSupportTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrGrids() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrGrids", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrLoad() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrLoad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrSec() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrSec", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrStor() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrStor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgAttrViews() As String
            Get
                Return ResourceManager.GetString("R2R_ProgAttrViews", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgBars() As String
            Get
                Return ResourceManager.GetString("R2R_ProgBars", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgBeamSystem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgBeamSystem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCompareElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCompareElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCompareElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCompareElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgConnectionNode() As String
            Get
                Return ResourceManager.GetString("R2R_ProgConnectionNode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgConnections() As String
            Get
                Return ResourceManager.GetString("R2R_ProgConnections", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCorrect() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCorrect", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateConnection() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateConnection", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateConnectionElement() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateConnectionElement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateObj() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateObj", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateObjs() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateObjs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgCreateView() As String
            Get
                Return ResourceManager.GetString("R2R_ProgCreateView", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgDefSupports() As String
            Get
                Return ResourceManager.GetString("R2R_ProgDefSupports", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgDelElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgDelElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgElemsDel() As String
            Get
                Return ResourceManager.GetString("R2R_ProgElemsDel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgEmptyStage() As String
            Get
                Return ResourceManager.GetString("R2R_ProgEmptyStage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgEnd() As String
            Get
                Return ResourceManager.GetString("R2R_ProgEnd", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgExportElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgExportElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgGeneralLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgGeneralLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLevels() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLevels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLineLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLineLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLineSupports() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLineSupports", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLineSupportTypes() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLineSupportTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLoadCases() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLoadCases", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLoadCombinations() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLoadCombinations", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgMerge() As String
            Get
                Return ResourceManager.GetString("R2R_ProgMerge", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgNodes() As String
            Get
                Return ResourceManager.GetString("R2R_ProgNodes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgPanels() As String
            Get
                Return ResourceManager.GetString("R2R_ProgPanels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgPointLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgPointLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgPointSupports() As String
            Get
                Return ResourceManager.GetString("R2R_ProgPointSupports", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgPointSupportTypes() As String
            Get
                Return ResourceManager.GetString("R2R_ProgPointSupportTypes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRC() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRC", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRCElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRCElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgReadElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgReadElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgReadElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgReadElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRedraw() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRedraw", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRegroup() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRegroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResults() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResults", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResults1() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResults1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResultsBars() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResultsBars", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResultsPackage() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResultsPackage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResultsReactions() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResultsReactions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgResultsSurfaces() As String
            Get
                Return ResourceManager.GetString("R2R_ProgResultsSurfaces", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRevit() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRevit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRigidLinks() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRigidLinks", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRMCreateProject() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRMCreateProject", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRMLoad() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRMLoad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRMSuperBar() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRMSuperBar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRobot() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRobot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRRResultsBars() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRRResultsBars", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgRRResultsPanels() As String
            Get
                Return ResourceManager.GetString("R2R_ProgRRResultsPanels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgSharedParameterFile() As String
            Get
                Return ResourceManager.GetString("R2R_ProgSharedParameterFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgStorePrjInfo() As String
            Get
                Return ResourceManager.GetString("R2R_ProgStorePrjInfo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUngroup() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUngroup", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateCreatedElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateCreatedElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateElem() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateElem", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateElems() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateElems", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateFootings() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateFootings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateLoadCases() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateLoadCases", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateLoadCombinations() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateLoadCombinations", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgUpdateLoads() As String
            Get
                Return ResourceManager.GetString("R2R_ProgUpdateLoads", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgWarnConnectionNotTransferred() As String
            Get
                Return ResourceManager.GetString("R2R_ProgWarnConnectionNotTransferred", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgWarnConnectionStandAlone() As String
            Get
                Return ResourceManager.GetString("R2R_ProgWarnConnectionStandAlone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgWarnConnectionTransferError() As String
            Get
                Return ResourceManager.GetString("R2R_ProgWarnConnectionTransferError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ProgWarnConnectionTypeNotSupported() As String
            Get
                Return ResourceManager.GetString("R2R_ProgWarnConnectionTypeNotSupported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RCBeamProjectName() As String
            Get
                Return ResourceManager.GetString("R2R_RCBeamProjectName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RCColumnProjectName() As String
            Get
                Return ResourceManager.GetString("R2R_RCColumnProjectName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RCFootProjectName() As String
            Get
                Return ResourceManager.GetString("R2R_RCFootProjectName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RCSlabProjectName() As String
            Get
                Return ResourceManager.GetString("R2R_RCSlabProjectName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsAnalysisAnalysis() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsAnalysisAnalysis", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsAnalysisModel() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsAnalysisModel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsPackageName() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsPackageName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsPackageVendorDesc() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsPackageVendorDesc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsPackageVendorId() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsPackageVendorId", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsRequiredReinforcementAnalysis() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsRequiredReinforcementAnalysis", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_ResultsRequiredReinforcementModel() As String
            Get
                Return ResourceManager.GetString("R2R_ResultsRequiredReinforcementModel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitClosedUnexpectedly() As String
            Get
                Return ResourceManager.GetString("R2R_RevitClosedUnexpectedly", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitNoActiveDoc() As String
            Get
                Return ResourceManager.GetString("R2R_RevitNoActiveDoc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitNotFound() As String
            Get
                Return ResourceManager.GetString("R2R_RevitNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitNotResponding() As String
            Get
                Return ResourceManager.GetString("R2R_RevitNotResponding", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitNotRun() As String
            Get
                Return ResourceManager.GetString("R2R_RevitNotRun", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RevitResponseTimeout() As String
            Get
                Return ResourceManager.GetString("R2R_RevitResponseTimeout", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RMBarNumber() As String
            Get
                Return ResourceManager.GetString("R2R_RMBarNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RMObjectNumber() As String
            Get
                Return ResourceManager.GetString("R2R_RMObjectNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RobotLabels() As String
            Get
                Return ResourceManager.GetString("R2R_RobotLabels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RRResultsPackageName() As String
            Get
                Return ResourceManager.GetString("R2R_RRResultsPackageName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_RSElemId() As String
            Get
                Return ResourceManager.GetString("R2R_RSElemId", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SaveFileTitle() As String
            Get
                Return ResourceManager.GetString("R2R_SaveFileTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SaveSMXXFileTitle() As String
            Get
                Return ResourceManager.GetString("R2R_SaveSMXXFileTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SectionLabelNotCreated() As String
            Get
                Return ResourceManager.GetString("R2R_SectionLabelNotCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SectionName() As String
            Get
                Return ResourceManager.GetString("R2R_SectionName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SectionsNotUpdated() As String
            Get
                Return ResourceManager.GetString("R2R_SectionsNotUpdated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SectionSubstPrefix() As String
            Get
                Return ResourceManager.GetString("R2R_SectionSubstPrefix", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SEND() As String
            Get
                Return ResourceManager.GetString("R2R_SEND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SEND_SMX() As String
            Get
                Return ResourceManager.GetString("R2R_SEND_SMX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SEND_TO_REVIT() As String
            Get
                Return ResourceManager.GetString("R2R_SEND_TO_REVIT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Send1() As String
            Get
                Return ResourceManager.GetString("R2R_Send1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SendFinished() As String
            Get
                Return ResourceManager.GetString("R2R_SendFinished", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SendOptions() As String
            Get
                Return ResourceManager.GetString("R2R_SendOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SendSmxOptions() As String
            Get
                Return ResourceManager.GetString("R2R_SendSmxOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SendToSmxxFile() As String
            Get
                Return ResourceManager.GetString("R2R_SendToSmxxFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SomeLoadTypesNotSupported() As String
            Get
                Return ResourceManager.GetString("R2R_SomeLoadTypesNotSupported", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_STRUCTURE_NOT_SENT() As String
            Get
                Return ResourceManager.GetString("R2R_STRUCTURE_NOT_SENT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_TITLE() As String
            Get
                Return ResourceManager.GetString("R2R_TITLE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UPDATE() As String
            Get
                Return ResourceManager.GetString("R2R_UPDATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UPDATE_REVIT() As String
            Get
                Return ResourceManager.GetString("R2R_UPDATE_REVIT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UPDATE_SMX() As String
            Get
                Return ResourceManager.GetString("R2R_UPDATE_SMX", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Update1() As String
            Get
                Return ResourceManager.GetString("R2R_Update1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateAfterLoadingFamily() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateAfterLoadingFamily", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateFile() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateFinished() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateFinished", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateFromSmxxFile() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateFromSmxxFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateOptions() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateResultsARDescHelper() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateResultsARDescHelper", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateResultsRRRDescHelper() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateResultsRRRDescHelper", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_UpdateSmxOptions() As String
            Get
                Return ResourceManager.GetString("R2R_UpdateSmxOptions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WaitingForRevit() As String
            Get
                Return ResourceManager.GetString("R2R_WaitingForRevit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_Wall() As String
            Get
                Return ResourceManager.GetString("R2R_Wall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WallType() As String
            Get
                Return ResourceManager.GetString("R2R_WallType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnAnalyticalModelExceeded() As String
            Get
                Return ResourceManager.GetString("R2R_WarnAnalyticalModelExceeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCacheLimitExceeded() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCacheLimitExceeded", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCalcThickness() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCalcThickness", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCreateFloor() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCreateFloor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCreateFloor1() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCreateFloor1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCreateWall() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCreateWall", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnCreateWall1() As String
            Get
                Return ResourceManager.GetString("R2R_WarnCreateWall1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnDegeneratedAnalyticalModel() As String
            Get
                Return ResourceManager.GetString("R2R_WarnDegeneratedAnalyticalModel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnDoubleTee() As String
            Get
                Return ResourceManager.GetString("R2R_WarnDoubleTee", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnElementAMModify() As String
            Get
                Return ResourceManager.GetString("R2R_WarnElementAMModify", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnElementAMSetting() As String
            Get
                Return ResourceManager.GetString("R2R_WarnElementAMSetting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnElementGeneral() As String
            Get
                Return ResourceManager.GetString("R2R_WarnElementGeneral", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnElementOrientation() As String
            Get
                Return ResourceManager.GetString("R2R_WarnElementOrientation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnFloorDefault() As String
            Get
                Return ResourceManager.GetString("R2R_WarnFloorDefault", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnFloorLevel() As String
            Get
                Return ResourceManager.GetString("R2R_WarnFloorLevel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnFloorTypeChanged() As String
            Get
                Return ResourceManager.GetString("R2R_WarnFloorTypeChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnFloorTypeChangedCannotAssign() As String
            Get
                Return ResourceManager.GetString("R2R_WarnFloorTypeChangedCannotAssign", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnFloorTypeChangedNoReplacement() As String
            Get
                Return ResourceManager.GetString("R2R_WarnFloorTypeChangedNoReplacement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnForeignSelectionNoDeletions() As String
            Get
                Return ResourceManager.GetString("R2R_WarnForeignSelectionNoDeletions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnGeneral() As String
            Get
                Return ResourceManager.GetString("R2R_WarnGeneral", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WARNING_NO_PAR_FILE() As String
            Get
                Return ResourceManager.GetString("R2R_WARNING_NO_PAR_FILE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WARNING_NO_UPDATE() As String
            Get
                Return ResourceManager.GetString("R2R_WARNING_NO_UPDATE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WARNING_SECTION() As String
            Get
                Return ResourceManager.GetString("R2R_WARNING_SECTION", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnLoad() As String
            Get
                Return ResourceManager.GetString("R2R_WarnLoad", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnNoModelCurve() As String
            Get
                Return ResourceManager.GetString("R2R_WarnNoModelCurve", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnNotStructuralTemplate() As String
            Get
                Return ResourceManager.GetString("R2R_WarnNotStructuralTemplate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRCBarsNotCreated() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRCBarsNotCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRCProjectdNotCreated() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRCProjectdNotCreated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRCProjectdNotCreated1() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRCProjectdNotCreated1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRegionalSettings() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRegionalSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnResultsNoStructuralToolkit4Revit() As String
            Get
                Return ResourceManager.GetString("R2R_WarnResultsNoStructuralToolkit4Revit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnResultsNotAvailable() As String
            Get
                Return ResourceManager.GetString("R2R_WarnResultsNotAvailable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnResultsNotTransferred() As String
            Get
                Return ResourceManager.GetString("R2R_WarnResultsNotTransferred", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnResultsTransferError() As String
            Get
                Return ResourceManager.GetString("R2R_WarnResultsTransferError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRRResultsNotAvailable() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRRResultsNotAvailable", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRRResultsNotTransferred() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRRResultsNotTransferred", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnRSElemCantCreate() As String
            Get
                Return ResourceManager.GetString("R2R_WarnRSElemCantCreate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSectionChangeFailed() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSectionChangeFailed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSimplifyRect() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSimplifyRect", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSimplifyRectBeam() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSimplifyRectBeam", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSimplifyRound() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSimplifyRound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSimplifySquare() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSimplifySquare", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnSubstWithRect() As String
            Get
                Return ResourceManager.GetString("R2R_WarnSubstWithRect", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnTapered() As String
            Get
                Return ResourceManager.GetString("R2R_WarnTapered", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnUpdateFromOlderFile() As String
            Get
                Return ResourceManager.GetString("R2R_WarnUpdateFromOlderFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnUpdateFromRSACreatedFile() As String
            Get
                Return ResourceManager.GetString("R2R_WarnUpdateFromRSACreatedFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnUpdateToDifferentFile() As String
            Get
                Return ResourceManager.GetString("R2R_WarnUpdateToDifferentFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnUpdateToDifferentFile1() As String
            Get
                Return ResourceManager.GetString("R2R_WarnUpdateToDifferentFile1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnWallDefault() As String
            Get
                Return ResourceManager.GetString("R2R_WarnWallDefault", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnWallTypeChanged() As String
            Get
                Return ResourceManager.GetString("R2R_WarnWallTypeChanged", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnWallTypeChangedCannotAssign() As String
            Get
                Return ResourceManager.GetString("R2R_WarnWallTypeChangedCannotAssign", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_WarnWallTypeChangedNoReplacement() As String
            Get
                Return ResourceManager.GetString("R2R_WarnWallTypeChangedNoReplacement", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_DirectIntegrationFromRevit() As String
            Get
                Return ResourceManager.GetString("R2R_DirectIntegrationFromRevit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property R2R_SomeElementsPinned() As String
            Get
                Return ResourceManager.GetString("R2R_SomeElementsPinned", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property send_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("send_1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property send_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("send_2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property update_1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("update_1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property update_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("update_2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
