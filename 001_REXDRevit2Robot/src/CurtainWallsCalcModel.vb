Option Compare Text
Option Explicit On

Imports Autodesk.Revit
Imports RobotOM

Partial Module CurtainWalls

    ''' <summary>
    ''' Gives the panel the calculation model label of that name, creating the label with its
    ''' default data when the project has none.
    ''' </summary>
    Public Sub AssignCurtainWallCalcModel(ByVal RobotObj As RobotObjObject, ByVal LabelName As String)
        If Not m_LabServ.IsAvailable(IRobotLabelType.I_LT_PANEL_CALC_MODEL, LabelName) Then
            m_LabServ.Store(m_LabServ.Create(IRobotLabelType.I_LT_PANEL_CALC_MODEL, LabelName))
        End If
        RobotObj.Main.Attribs.SetLabel(IRobotLabelType.I_LT_PANEL_CALC_MODEL, LabelName)
    End Sub

    ''' <summary>
    ''' The mullion's type name, or RevitDefaultCurtainWallMullionName when it has none.
    ''' </summary>
    Public Function GetMullionProfileName(ByVal Mullion As DB.Mullion) As String
        Dim Name As String = ""
        If Mullion.Symbol IsNot Nothing Then Name = Trim(Mullion.Symbol.Name)
        If Name = "" Then Name = RevitDefaultCurtainWallMullionName
        Return Name
    End Function

End Module
