' Lets the user pick a transfer direction (send, update, or update with results) and a file mode,
' and keeps TheCommonOptions in step with those choices. On load, the stored options are read with
' FromParams. The direction, subject and file mode are then forced to send, model and off, and the
' controls are set from them. The radio handlers keep the three direction buttons exclusive and
' refresh the options button caption. OK and Cancel both write the common options back with
' ToParams and hide the form.
Partial Public Class RSAIntegrationCmds

    Private lastClick As DateTime

    Public Sub New()

        InitializeComponent()

    End Sub

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        TheCommonOptions.ToParams()
        ' Only OK records the update-with-results choice, so Cancel leaves the earlier value in
        ' Results.
        Results.RES_UpdateWithResults = RadioButtonUpdateResults.Checked
        Me.Hide()

    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        TheCommonOptions.ToParams()
        Me.Hide()

    End Sub

    Private Sub InitialUpdateControls()

        TheCommonOptions.FromParams()

        TheSendOptions.FromParams()
        TheUpdateOptions.FromParams()

        ' These assignments override the values just read, so the dialog always opens in send mode
        ' for the model with file mode off.
        TheCommonOptions.IsTransferDirSend = True
        TheCommonOptions.TransferSubject = clCommonOptions.TransferSubjectEnum.Model
        TheCommonOptions.IsFileMode = False

        If TheCommonOptions.IsTransferDirSend Then
            ' Setting Checked raises the CheckedChanged handler, which clears the other direction
            ' buttons and sets the options button caption.
            RadioButtonSend.Checked = True
        Else
            RadioButtonUpdate.Checked = True
        End If

        ' The checkbox handler runs only if this changes the checkbox state; it then copies the
        ' value back and refreshes the caption.
        CheckBoxUseFile.Checked = TheCommonOptions.IsFileMode

    End Sub

    Private Sub UpdateControls()

        If RadioButtonSend.Checked Then
            ' The caption depends only on the send button, so both update choices show the update
            ' options caption.
            ButtonOptions.Text = My.Resources.R2R_SendOptions
        Else
            ButtonOptions.Text = My.Resources.R2R_UpdateOptions
        End If

    End Sub

    Private Sub RSAIntegrationCmds_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DlgUtils.SetREXDlgIcon(Me)
        LinkLabelAbout.Visible = False
        InitialUpdateControls()
        UpdateControls()
    End Sub

    Private Sub CheckBoxUseFile_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxUseFile.CheckedChanged
        TheCommonOptions.IsFileMode = CheckBoxUseFile.Checked
        UpdateControls()
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        DlgUtils.InvokeHelp(0)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        DlgUtils.InvokeAbout(0)
    End Sub

    Private Sub ButtonOptions_Click(sender As Object, e As EventArgs) Handles ButtonOptions.Click
        ' Saving first puts the current common options in the stored params before SetSendOptions
        ' or SetUpdateOptions runs.
        TheCommonOptions.ToParams()
        If RadioButtonSend.Checked Then
            Revit2Robot.SetSendOptions(False)
        Else
            Revit2Robot.SetUpdateOptions(False)
        End If

        ' Taking these again from the controls makes TheCommonOptions match the dialog after the
        ' call returns.
        TheCommonOptions.IsTransferDirSend = RadioButtonSend.Checked
        TheCommonOptions.IsFileMode = CheckBoxUseFile.Checked
    End Sub

    Private Sub RadioButtonSend_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonSend.CheckedChanged
        ' Only the button that becomes checked clears the others; the unchecking events of the
        ' cleared buttons just refresh the caption.
        If (RadioButtonSend.Checked) Then
            RadioButtonUpdate.Checked = False
            RadioButtonUpdateResults.Checked = False
            TheCommonOptions.IsTransferDirSend = True
        End If
        UpdateControls()
    End Sub

    Private Sub RadioButtonUpdate_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonUpdate.CheckedChanged
        If (RadioButtonUpdate.Checked) Then
            RadioButtonSend.Checked = False
            RadioButtonUpdateResults.Checked = False
            TheCommonOptions.IsTransferDirSend = False
        End If
        UpdateControls()
    End Sub

    Private Sub RadioButtonUpdateResults_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonUpdateResults.CheckedChanged
        ' Update with results is an update direction, so it sets IsTransferDirSend to False just
        ' as the update button does.
        If (RadioButtonUpdateResults.Checked) Then
            RadioButtonSend.Checked = False
            RadioButtonUpdate.Checked = False
            TheCommonOptions.IsTransferDirSend = False
        End If
        UpdateControls()
    End Sub

End Class
