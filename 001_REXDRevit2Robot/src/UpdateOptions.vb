' Dialog for choosing the scope and optional content of an update. When the form loads, its
' controls are filled from the shared update and common option objects, and those objects are
' written back only when OK is pressed. SetDefaults reads both objects from their stored
' parameters and maps them onto radio buttons and check boxes. NewDefaults does the reverse and
' persists the objects with ToParams. OK and Cancel both hide the form rather than close it, and
' Cancel writes nothing back.
Option Explicit On
Option Strict On

Public Class UpdateOptions
    Inherits REX.DRevit2Robot.OptionsBase

    ''' <summary>
    ''' Set by the caller before the form loads; SetDefaults copies it into the reinforcement check
    ''' box's Enabled state, so with the default True the box stays editable.
    ''' </summary>
    Public ResultsEnabled As Boolean = True


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub


    Private Sub UpdateOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DlgUtils.SetREXDlgIcon(Me)

        LinkLabelAbout.Visible = False

        'init ui
        Call SetDefaults()

    End Sub

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Call NewDefaults()

        Hide()

    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Hide()

    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked

        Call DlgUtils.InvokeHelp(DlgUtils.eHelp.UpdateOptions)

    End Sub

    ''' <summary>
    ''' Refreshes both option objects from their stored parameters before any control is set from
    ''' them.
    ''' </summary>
    Private Sub SetDefaults()

        TheUpdateOptions.FromParams()
        TheCommonOptions.FromParams()

        Dim sel As clUpdateOptions.SelectionEnum = TheUpdateOptions.Selection

        ' A saved selection that points at a disabled radio button is downgraded to EntireProject,
        ' so the dialog never opens with a disabled choice checked; the buttons' Enabled states
        ' must therefore be set before Load runs. Not binds tighter than And, so each test is
        ' (button disabled) And (saved value matches).
        If Not RadioButtonSelCurrentRevit.Enabled And sel = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
            sel = clUpdateOptions.SelectionEnum.EntireProject
        ElseIf Not RadioButtonSelCurrentRobot.Enabled And sel = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
            sel = clUpdateOptions.SelectionEnum.EntireProject
        End If

        ' Any value other than the two current-selection choices checks the entire-project button.
        If sel = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
            RadioButtonSelCurrentRevit.Checked = True
        ElseIf sel = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
            RadioButtonSelCurrentRobot.Checked = True
        Else
            RadioButtonSelEntire.Checked = True
        End If


        CheckBoxShowModified.Checked = TheUpdateOptions.ShowModified

        CheckBoxReinforcement.Checked = TheCommonOptions.Reinforcement
        CheckBoxConnections.Checked = TheCommonOptions.Connections
        CheckBoxReinforcement.Enabled = Me.ResultsEnabled


    End Sub

    Private Sub NewDefaults()

        ' If neither current-selection button is checked, the scope is stored as EntireProject.
        If RadioButtonSelCurrentRobot.Checked Then
            TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection
        ElseIf RadioButtonSelCurrentRevit.Checked Then
            TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection
        Else
            TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.EntireProject
        End If


        TheUpdateOptions.ShowModified = CheckBoxShowModified.Checked
        TheCommonOptions.Reinforcement = CheckBoxReinforcement.Checked
        TheCommonOptions.Connections = CheckBoxConnections.Checked

        ' Persists only after every field has been assigned from the controls, so the stored
        ' parameters receive the complete new state.
        TheUpdateOptions.ToParams()
        TheCommonOptions.ToParams()


    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked

        Call DlgUtils.InvokeAbout(DlgUtils.eHelp.UpdateOptions)

    End Sub

    Private Sub GroupBoxScope_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBoxScope.Enter

    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBoxOptional.Enter

    End Sub

    Private Sub RadioButtonSelCurrentCheckedChanged()
        If RadioButtonSelCurrentRevit.Checked Then

        End If

    End Sub

    Private Sub RadioButtonSelCurrentRevit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSelCurrentRevit.CheckedChanged
        Call RadioButtonSelCurrentCheckedChanged()
    End Sub

    Private Sub RadioButtonSelCurrentRobot_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSelCurrentRobot.CheckedChanged
        Call RadioButtonSelCurrentCheckedChanged()
    End Sub

    Private Sub RadioButtonSelEntire_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSelEntire.CheckedChanged
        Call RadioButtonSelCurrentCheckedChanged()
    End Sub

    Private Sub CheckBoxConnections_CheckedChanged(sender As Object, e As EventArgs)

    End Sub
End Class
