' Dialog that shows and collects send options: whole or selected scope, plus whether reinforcement
' and connections are included. A caller fills the controls with SetSettings, may disable the
' scope choice with SetSelectedInRobot, and reads the user's choices back as a new
' RobotSendSettings from GetSettings.
Imports Autodesk.REX.Framework
Imports REX.Foundation.Forms


Partial Public Class RobotSendOptionsDlg

    Public Property REXContext As REXContext

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        ' REXContext must be assigned before the link is clicked, since help is opened through its
        ' engine.
        REXContext.Engine.System.Modules.Help(RobotMainDlg.REX_DRevit2Robot, 0L)
    End Sub

    Public Sub SetSettings(ByVal settings As RobotSendSettings)
        RadioButtonSelEntire.Checked = settings.SendScope = RobotSendSettings.ESendScope.Whole
        RadioButtonSelCurrentRobot.Checked = settings.SendScope = RobotSendSettings.ESendScope.Selection
        CheckBoxReinforcement.Checked = settings.SendReinforcement
        CheckBoxConnections.Checked = settings.SendConnections
    End Sub

    Public Sub SetSelectedInRobot(ByVal selected As Boolean)
        ' Both scope buttons are enabled or disabled together.
        RadioButtonSelEntire.Enabled = selected
        RadioButtonSelCurrentRobot.Enabled = selected
    End Sub

    Public Function GetSettings() As RobotSendSettings
        Dim settings As New RobotSendSettings
        If RadioButtonSelEntire.Checked Then
            settings.SendScope = RobotSendSettings.ESendScope.Whole
        ElseIf RadioButtonSelCurrentRobot.Checked Then
            settings.SendScope = RobotSendSettings.ESendScope.Selection
        End If
        settings.SendConnections = CheckBoxConnections.Checked
        settings.SendReinforcement = CheckBoxReinforcement.Checked
        Return settings
    End Function

    Private Sub RobotSendOptionsDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        DlgUtils.SetREXDlgIcon(Me)
    End Sub
End Class
