' A dialog for choosing between Send and Update modes, where clicking the already selected button
' twice within 250 ms confirms the choice. isSend holds the chosen mode and UpdateControls redraws
' both buttons from it, while isToFile follows the file checkbox. The OK and Cancel handlers only
' hide the form, so the caller reads isSend, isToFile and DialogResult once it is hidden.
Imports Microsoft.VisualBasic
Imports REX.Foundation.Forms

Public Class RevitToRobotCmds
    Inherits REX.DRevit2Robot.OptionsBase

    Public isSend As Boolean = True
    Public isToFile As Boolean = False

    ''' <summary>
    ''' Time of the previous Send or Update click. It starts at DateTime.MinValue, so the first
    ''' click can never count as a double click.
    ''' </summary>
    Private lastClick As DateTime

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Me.Hide()
    End Sub
    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
    End Sub

    Private Sub cmdSend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSend.Click
        If Not Me.isSend Then
            Me.isSend = True
            Me.UpdateControls()
        Else
            ' Clicks 100 ms apart close the dialog with OK; clicks 300 ms apart only restart the
            ' timing.
            If Now.Subtract(Me.lastClick).TotalMilliseconds < 250 Then
                Me.DialogResult = DialogResult.OK
                Me.Hide()
            End If
        End If
        ' Set on every click, including a mode switch, so a fast double click on the inactive
        ' button selects that mode and then confirms it.
        Me.lastClick = Now
    End Sub

    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click
        If Me.isSend Then
            Me.isSend = False
            Me.UpdateControls()
        Else
            If Now.Subtract(Me.lastClick).TotalMilliseconds < 250 Then
                Me.DialogResult = DialogResult.OK
                Me.Hide()
            End If
        End If
        Me.lastClick = Now
    End Sub
    Private Sub InitialUpdateControls()

    End Sub

    ''' <summary>
    ''' The active mode's button gets the _1 image and black text, and the other button gets the _2
    ''' image and gray text.
    ''' </summary>
    Private Sub UpdateControls()
        If Me.isSend Then
            cmdSend.Image = My.Resources.send_1
            cmdSend.ForeColor = System.Drawing.Color.Black
            cmdUpdate.Image = My.Resources.update_2
            cmdUpdate.ForeColor = System.Drawing.Color.Gray
        Else
            cmdSend.Image = My.Resources.send_2
            cmdSend.ForeColor = System.Drawing.Color.Gray
            cmdUpdate.Image = My.Resources.update_1
            cmdUpdate.ForeColor = System.Drawing.Color.Black
        End If

    End Sub

    ''' <summary>
    ''' Draws the buttons for whatever isSend holds before the form is shown.
    ''' </summary>
    Private Sub RevitToRobotCmds_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DlgUtils.SetREXDlgIcon(Me)
        Me.InitialUpdateControls()
        Me.UpdateControls()
    End Sub

    Private Sub CheckBoxUseFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxUseFile.CheckedChanged
        Me.isToFile = Me.CheckBoxUseFile.Checked
        UpdateControls()
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        DlgUtils.InvokeHelp(0)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        DlgUtils.InvokeAbout(0)
    End Sub
End Class
