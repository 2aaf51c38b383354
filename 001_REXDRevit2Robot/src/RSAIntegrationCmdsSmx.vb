''' <summary>
''' A dialog where the user picks a transfer direction (send or update) and a file or direct mode,
''' and the choices go into shared option objects. On load, InitialUpdateControls reads the stored
''' parameters, forces defaults and sets the radio buttons. Each radio change runs UpdateControls,
''' which sets the options button caption and enables or disables it. OK and Cancel both copy the
''' radio states into TheCommonOptions, save them with ToParams and hide the form. Choosing to
''' update with results forces direct mode. Shift+Delete on any listed control tries to remove
''' embedded SMX data.
''' </summary>
Public Class RSAIntegrationCmdsSmx : Inherits OptionsBase

    Dim lastClick As DateTime
    ''' <summary>
    ''' Stays False unless KeyUpHandler's removal succeeds; being public, it can be read after the
    ''' dialog hides.
    ''' </summary>
    Public SMXRemoved As Boolean = False


    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        ReadControls()
        TheCommonOptions.ToParams()
        ' Only OK writes this flag, so Cancel leaves RES_UpdateWithResults as it was.
        Results.RES_UpdateWithResults = RadioButtonUpdateResults.Checked

        Me.Hide()
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        ' Cancel still reads and saves the direction and mode, so those choices persist either
        ' way.
        ReadControls()
        TheCommonOptions.ToParams()
        Me.Hide()
    End Sub

    Private Sub ReadControls()
        TheCommonOptions.IsTransferDirSend = RadioButtonSend.Checked
        TheCommonOptions.IsFileMode = RadioButtonUseSmxx.Checked
    End Sub

    Private Sub InitialUpdateControls()

        TheCommonOptions.FromParams()
        TheSendOptions.FromParams()
        TheUpdateOptions.FromParams()

        ' These overwrite the values just loaded, so the dialog always opens with Send, the model
        ' subject and direct mode, and the If below always takes its first branch.
        TheCommonOptions.IsTransferDirSend = True
        TheCommonOptions.TransferSubject = clCommonOptions.TransferSubjectEnum.Model
        TheCommonOptions.IsFileMode = False


        If TheCommonOptions.IsTransferDirSend Then
            ' Checking raises CheckedChanged, which refreshes the button texts through
            ' UpdateControls.
            RadioButtonSend.Checked = True

        Else
            RadioButtonUpdate.Checked = True

        End If

        ' Both buttons are set explicitly so the pair stays consistent; each change raises
        ' CheckedChanged and thus UpdateControls.
        RadioButtonUseSmxx.Checked = TheCommonOptions.IsFileMode
        RadioButtonDirect.Checked = Not TheCommonOptions.IsFileMode

    End Sub

    Private Sub UpdateControls()

        ' Only send plus file mode with TheFilter.NoFilter disables the options button; every
        ' other combination leaves it enabled.
        Dim EnableFilter As Boolean = True

        If RadioButtonSend.Checked Then


            If RadioButtonUseSmxx.Checked Then
                ButtonOptions.Text = My.Resources.R2R_SendSmxOptions

                If TheFilter.NoFilter Then EnableFilter = False
            Else
                ButtonOptions.Text = My.Resources.R2R_SendOptions

            End If

            ' The file-mode radio caption follows the chosen direction.
            RadioButtonUseSmxx.Text = My.Resources.R2R_SendToSmxxFile

        Else
            If RadioButtonUseSmxx.Checked Then
                ButtonOptions.Text = My.Resources.R2R_UpdateSmxOptions

            Else
                ButtonOptions.Text = My.Resources.R2R_UpdateOptions

            End If

            RadioButtonUseSmxx.Text = My.Resources.R2R_UpdateFromSmxxFile

        End If


        ButtonOptions.Enabled = EnableFilter
    End Sub

    Private Sub RSAIntegrationCmds_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        DlgUtils.SetREXDlgIcon(Me)

        InitialUpdateControls()
        ' Called directly because setting a radio button that is already checked raises no
        ' CheckedChanged, so the texts would otherwise stay stale.
        UpdateControls()

    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked

        DlgUtils.InvokeHelp(0)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        DlgUtils.InvokeAbout(0)
    End Sub

    Private Sub ButtonOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions.Click

        ' The common options are saved before the current radio states are copied in.
        ' SetSendOptions or SetUpdateOptions then sees the new direction and mode, though they are
        ' not yet written to the parameters.
        TheCommonOptions.ToParams()
        TheCommonOptions.IsTransferDirSend = RadioButtonSend.Checked
        TheCommonOptions.IsFileMode = RadioButtonUseSmxx.Checked

        If RadioButtonSend.Checked Then
            SetSendOptions(True)
        Else
            SetUpdateOptions(True)
        End If

    End Sub

    Private Sub RadioButtonSend_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSend.CheckedChanged

        ' Re-enables the file-mode radio that the update-results handler may have disabled.
        If RadioButtonUseSmxx.Enabled = False Then RadioButtonUseSmxx.Enabled = True


        UpdateControls()

    End Sub

    Private Sub RadioButtonUpdate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonUpdate.CheckedChanged

        If RadioButtonUseSmxx.Enabled = False Then RadioButtonUseSmxx.Enabled = True

        UpdateControls()

    End Sub

    Private Sub RadioButtonUpdateResults_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonUpdateResults.CheckedChanged

        ' Updating with results allows only direct mode: if file mode was checked, direct is
        ' checked first, then file mode is disabled. The Enabled test makes a repeat event do
        ' nothing.
        If RadioButtonUseSmxx.Enabled Then
            If RadioButtonUseSmxx.Checked = True Then
                RadioButtonDirect.Checked = True
            End If

            RadioButtonUseSmxx.Enabled = False
        End If

        UpdateControls()
    End Sub

    Private Sub RadioButtonDirect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonDirect.CheckedChanged
        UpdateControls()

    End Sub

    Private Sub RadioButtonUseSmxx_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonUseSmxx.CheckedChanged
        UpdateControls()

    End Sub


    ''' <summary>
    ''' Each control's KeyUp goes to one handler, so Shift+Delete works whichever control has focus.
    ''' </summary>
    Private Sub RadioButtonSend_KeyUp(sender As Object, e As EventArgs) Handles RadioButtonSend.KeyUp
        KeyUpHandler(sender, e)
    End Sub


    Private Sub RadioButtonUpdate_KeyUp(sender As Object, e As EventArgs) Handles RadioButtonUpdate.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub RadioButtonUpdateResults_KeyUp(sender As Object, e As EventArgs) Handles RadioButtonUpdateResults.KeyUp
        KeyUpHandler(sender, e)
    End Sub


    Private Sub RadioButtonDirect_KeyUp(sender As Object, e As EventArgs) Handles RadioButtonDirect.KeyUp
        KeyUpHandler(sender, e)
    End Sub


    Private Sub RadioButtonUseSmxx_KeyUp(sender As Object, e As EventArgs) Handles RadioButtonUseSmxx.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub cmdOK_KeyUp(sender As Object, e As EventArgs) Handles cmdOK.KeyUp
        KeyUpHandler(sender, e)
    End Sub


    Private Sub cmdCancel_KeyUp(sender As Object, e As EventArgs) Handles cmdCancel.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub ButtonOptions_KeyUp(sender As Object, e As EventArgs) Handles ButtonOptions.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub LinkLabelHelp_KeyUp(sender As Object, e As EventArgs) Handles LinkLabelHelp.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    ''' <summary>
    ''' The EventArgs is cast to KeyEventArgs. Any exception from the cast or the removal is
    ''' swallowed, so a key release never raises an error out of the dialog.
    ''' </summary>
    Private Sub KeyUpHandler(sender As Object, e As EventArgs)
        Try
            Dim ev = DirectCast(e, KeyEventArgs)
            If ev.Shift AndAlso ev.KeyCode = Keys.Delete Then
                ' The form's caption is passed to the removal call.
                SMXRemoved = RevitTransfer.TryRemoveEmbededSMXData(Me.Text)
                If SMXRemoved Then
                    ' The dialog hides only when removal succeeded; otherwise it stays open.
                    Me.Hide()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
