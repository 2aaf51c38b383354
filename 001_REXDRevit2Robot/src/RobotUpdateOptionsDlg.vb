' Dialog that shows a RobotUpdateSettings object in its controls and builds a new one from them.
' SetSettings fills the scope radio buttons, the self-weight case choice and the three update
' check boxes. GetSettings reads them back, and SetSelectedInRobot enables or disables the scope
' choice.
Imports Autodesk.REX.Framework

Public Class RobotUpdateOptionsDlg
#Region "Properties"
    ''' <summary>
    ''' Must be set before the help link is clicked, since the handler reads its Engine.
    ''' </summary>
    Public Property REXContext As REXContext
#End Region

#Region "Event Handlers"

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        REXContext.Engine.System.Modules.Help(RobotMainDlg.REX_DRevit2Robot, 0)
    End Sub

#End Region

#Region "Functions"

    Public Sub SetSettings(ByVal settings As RobotUpdateSettings)
        ' If the scope is neither Whole nor Selection, both scope radio buttons end up unchecked.
        RadioButtonSelEntire.Checked = (settings.UpdateScope = RobotUpdateSettings.EUpdateScope.Whole)
        RadioButtonSelCurrent.Checked = (settings.UpdateScope = RobotUpdateSettings.EUpdateScope.Selection)

        RadioButtonDeadCase.Checked = (settings.SelfWeightCase IsNot Nothing)
        RadioButtonNoDeadCase.Checked = (settings.SelfWeightCase Is Nothing)
        ' A Nothing case selects "no self-weight case" and passes Nothing to the combo box.
        ComboBoxCases.SelectedValue = settings.SelfWeightCase

        CheckBoxViews.Checked = settings.UpdateBackgrounds
        CheckBoxConnections.Checked = settings.UpdateConnections
        CheckBoxReinforcement.Checked = settings.UpdateReinforcement
    End Sub

    Public Sub SetSelectedInRobot(ByVal selected As Boolean)
        RadioButtonSelEntire.Enabled = selected
        RadioButtonSelCurrent.Enabled = selected
    End Sub

    Public Function GetSettings() As RobotUpdateSettings

        Dim res As New RobotUpdateSettings
        ' If neither scope button is checked, UpdateScope keeps the default of the new settings
        ' object.
        If RadioButtonSelEntire.Checked Then
            res.UpdateScope = RobotUpdateSettings.EUpdateScope.Whole
        ElseIf RadioButtonSelCurrent.Checked Then
            res.UpdateScope = RobotUpdateSettings.EUpdateScope.Selection
        End If

        If RadioButtonDeadCase.Checked Then
            ' The self-weight case comes from the combo box only when the dead-case option is
            ' chosen.
            res.SelfWeightCase = ComboBoxCases.SelectedValue
        Else
            res.SelfWeightCase = Nothing
        End If

        res.UpdateBackgrounds = CheckBoxViews.Checked
        res.UpdateConnections = CheckBoxConnections.Checked
        res.UpdateReinforcement = CheckBoxReinforcement.Checked

        Return res
    End Function

#End Region

    Private Sub RobotUpdateOptionsDlg_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DlgUtils.SetREXDlgIcon(Me)
    End Sub
End Class
