' Lets the user choose whether analysis results and required reinforcement are sent, and stores
' those choices in TransferSettings.SendSettings. On load, SetDefaults fills both send flags,
' checkboxes and proposed model and analysis names, and UpdateControls enables each group box only
' while its checkbox is checked. Each description box shows helper text until it is first focused.
' A per-box flag and the box's foreground color track this, and OK uses the color to blank any
' helper text still shown. The caller must set TransferSettings and the enable flags before the
' form loads, then read Cancelled once it hides.
Option Compare Text

Imports REX.Foundation.Forms.DlgUtils

Public Class UpdateResults

    ' ############################################################
    ' ### public
    ' ############################################################

    Public Cancelled As Boolean = True
    ''' <summary>
    ''' When an enable flag is False, its checkbox is disabled and unchecked, and its send flag
    ''' stays False through OK.
    ''' </summary>
    Public AnalysisResultsEnabled As Boolean = True
    Public RequiredReinforcementEnabled As Boolean = True
    ''' <summary>
    ''' Must be set before Load, because SetDefaults and the Cancel handler dereference it without a
    ''' check.
    ''' </summary>
    Public TransferSettings As RobotTransferSettings = Nothing

    ' ############################################################
    ' ### private
    ' ############################################################

    Private firstEntry2ARDescription As Boolean = True
    Private firstEntry2RRRDescription As Boolean = True
    ''' <summary>
    ''' Shared helper color for both description boxes, taken from the analysis-results box's
    ''' starting color.
    ''' </summary>
    Private sDescriptionHelperColor As Color

    Private Sub UpdateResults_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        'Icon
        SetREXDlgIcon(Me)

        LinkLabelAbout.Visible = False
        Call SetDefaults()
        'default text for Description is helper text                    
        sDescriptionHelperColor = TextBoxAnalysisResultsDescription.ForeColor
        firstEntry2ARDescription = True
        TextBoxAnalysisResultsDescription.Text = My.Resources.R2R_UpdateResultsARDescHelper
        firstEntry2RRRDescription = True
        TextBoxRequiredReinforcementDescription.Text = My.Resources.R2R_UpdateResultsRRRDescHelper

        'Cancelled
        Cancelled = True
    End Sub

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' Copies the checkbox choices first. A description box whose color still differs from its
        ' model box is showing helper text, so it is emptied instead of being passed on as a
        ' description.
        Call NewDefaults()
        'check textbox description content
        If TextBoxAnalysisResultsDescription.ForeColor <> TextBoxAnalysisResultsModel.ForeColor Then
            TextBoxAnalysisResultsDescription.Text = ""
        End If
        If TextBoxRequiredReinforcementDescription.ForeColor <> TextBoxRequiredReinforcementModel.ForeColor Then
            TextBoxRequiredReinforcementDescription.Text = ""
        End If

        Hide()
        Cancelled = False
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Both send flags are forced off whatever the checkboxes show, so cancelled settings
        ' request nothing.
        TransferSettings.SendSettings.SendAnalysisResults = False
        TransferSettings.SendSettings.SendRequiredReinforcement = False
        Hide()
        Cancelled = True
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        InvokeHelp(2)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        InvokeAbout(2)
    End Sub

    Private Sub SetDefaults()
        ' Any earlier send setting is overwritten by the enable flag. For example,
        ' AnalysisResultsEnabled = True sets SendAnalysisResults to True, so the checkbox below
        ' starts checked.
        TransferSettings.SendSettings.SendAnalysisResults = AnalysisResultsEnabled
        TransferSettings.SendSettings.SendRequiredReinforcement = RequiredReinforcementEnabled

        CheckBoxAnalysisResults.Enabled = AnalysisResultsEnabled
        CheckBoxRequiredReinforcement.Enabled = RequiredReinforcementEnabled

        If AnalysisResultsEnabled Then
            CheckBoxAnalysisResults.Checked = TransferSettings.SendSettings.SendAnalysisResults

            TextBoxAnalysisResultsModel.Text = ResultsNoRevit.RES_ProposeAnalysisPackageModelName()
            TextBoxAnalysisResultsAnalysis.Text = ResultsNoRevit.RES_ProposeAnalysisPackageAnalysisName()
        Else
            CheckBoxAnalysisResults.Checked = False
        End If
        If RequiredReinforcementEnabled Then
            CheckBoxRequiredReinforcement.Checked = TransferSettings.SendSettings.SendRequiredReinforcement
            TextBoxRequiredReinforcementModel.Text = ResultsNoRevit.RES_ProposeRequiredReinfPackageModelName()
            TextBoxRequiredReinforcementAnalysis.Text = ResultsNoRevit.RES_ProposeRequiredReinfPackageAnalysisName()
        Else
            CheckBoxRequiredReinforcement.Checked = False
        End If

        'update
        UpdateControls()

    End Sub

    ''' <summary>
    ''' Only enabled kinds take the checkbox state. A disabled kind keeps the False written by
    ''' SetDefaults.
    ''' </summary>
    Private Sub NewDefaults()
        If AnalysisResultsEnabled Then
            TransferSettings.SendSettings.SendAnalysisResults = CheckBoxAnalysisResults.Checked
        End If
        If RequiredReinforcementEnabled Then
            TransferSettings.SendSettings.SendRequiredReinforcement = CheckBoxRequiredReinforcement.Checked
        End If
    End Sub

    ''' <summary>
    ''' Called directly from SetDefaults as well as from the CheckedChanged handlers. Setting
    ''' Checked raises no event when the value is unchanged, so without this call the group boxes
    ''' could start out of step with their checkboxes.
    ''' </summary>
    Private Sub UpdateControls()
        GroupBoxAnalysisResults.Enabled = CheckBoxAnalysisResults.Checked
        GroupBoxRequiredReinforcement.Enabled = CheckBoxRequiredReinforcement.Checked
    End Sub
    Private Sub CheckBoxAnalysisResults_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxAnalysisResults.CheckedChanged
        UpdateControls()
    End Sub

    Private Sub CheckBoxRequiredReinforcement_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRequiredReinforcement.CheckedChanged
        UpdateControls()
    End Sub


    ''' <summary>
    ''' The box is cleared only on the first focus after helper text is shown, so typed text
    ''' survives later focus changes.
    ''' </summary>
    Private Sub TextBoxAnalysisResultsDescription_GotFocus(sender As Object, e As EventArgs) Handles TextBoxAnalysisResultsDescription.GotFocus
        If firstEntry2ARDescription Then
            'remove Helper Text for Description
            firstEntry2ARDescription = False
            TextBoxAnalysisResultsDescription.Clear()
        End If
    End Sub

    ''' <summary>
    ''' An emptied box gets its helper text back. The flag is set before the text, so the
    ''' TextChanged raised by the assignment does not recolor it, and the color is then reset to the
    ''' helper color.
    ''' </summary>
    Private Sub TextBoxAnalysisResultsDescription_LostFocus(sender As Object, e As EventArgs) Handles TextBoxAnalysisResultsDescription.LostFocus
        If TextBoxAnalysisResultsDescription.Text = "" Then
            firstEntry2ARDescription = True
            'add Helper Text for Description    
            TextBoxAnalysisResultsDescription.Text = My.Resources.R2R_UpdateResultsARDescHelper
            TextBoxAnalysisResultsDescription.ForeColor = sDescriptionHelperColor
        End If
    End Sub

    ''' <summary>
    ''' After the flag is cleared, any change, including the Clear in GotFocus, switches the box to
    ''' the model box's color. That color is what OK reads as user text.
    ''' </summary>
    Private Sub TextBoxAnalysisResultsDescription_TextChanged(sender As Object, e As EventArgs) Handles TextBoxAnalysisResultsDescription.TextChanged
        If firstEntry2ARDescription = False Then
            If TextBoxAnalysisResultsDescription.ForeColor <> TextBoxAnalysisResultsModel.ForeColor Then
                TextBoxAnalysisResultsDescription.ForeColor = TextBoxAnalysisResultsModel.ForeColor
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same first-focus clearing as for the analysis-results description, using its own flag.
    ''' </summary>
    Private Sub TextBoxRequiredReinforcementDescription_GotFocus(sender As Object, e As EventArgs) Handles TextBoxRequiredReinforcementDescription.GotFocus
        If firstEntry2RRRDescription Then
            firstEntry2RRRDescription = False
            TextBoxRequiredReinforcementDescription.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Restores the required-reinforcement helper text and shared helper color when left empty.
    ''' </summary>
    Private Sub TextBoxRequiredReinforcementDescription_LostFocus(sender As Object, e As EventArgs) Handles TextBoxRequiredReinforcementDescription.LostFocus
        If TextBoxRequiredReinforcementDescription.Text = "" Then
            firstEntry2RRRDescription = True
            'add Helper Text for Description    
            TextBoxRequiredReinforcementDescription.Text = My.Resources.R2R_UpdateResultsRRRDescHelper
            TextBoxRequiredReinforcementDescription.ForeColor = sDescriptionHelperColor
        End If
    End Sub

    ''' <summary>
    ''' Marks user text with the model box's color, which OK relies on.
    ''' </summary>
    Private Sub TextBoxRequiredReinforcementDescription_TextChanged(sender As Object, e As EventArgs) Handles TextBoxRequiredReinforcementDescription.TextChanged
        If firstEntry2RRRDescription = False Then
            If TextBoxRequiredReinforcementDescription.ForeColor <> TextBoxRequiredReinforcementModel.ForeColor Then
                TextBoxRequiredReinforcementDescription.ForeColor = TextBoxRequiredReinforcementModel.ForeColor
            End If
        End If
    End Sub


End Class
