' A dialog that picks the transfer direction (send, send with results, or update) and whether to
' work directly or through an exchange file, and edits the send and update settings through
' sub-dialogs. SetSettings loads a RobotTransferSettings into the fields and radio buttons, and
' GetSettings builds a new one from the same fields. The radio-button handlers enable or disable
' the exchange-file option and call UpdateControls, which relabels the controls and enables the
' options button. When OK is clicked in file mode, a file dialog fills SmxxFileName before the
' form closes. Shift+Delete on any of nine controls calls RobotTransfer.TryRemoveEmbededSMXData
' with the form's text.
Option Explicit On
Option Strict On
Option Infer Off

Imports Autodesk.REX.Framework
Imports REX.Foundation

Partial Public Class RobotMainDlg
    ''' <summary>
    ''' Module key passed to the engine's help call, with context 0.
    ''' </summary>
    Public Shared Property REX_DRevit2Robot As String = "DRevit2Robot"

    Public Property REXContext As Autodesk.REX.Framework.REXContext
    Private _m_AppContext As Autodesk.REX.Framework.REXContext

    ''' <summary>
    ''' Working settings, replaced whole by SetSettings or by an options dialog closed with OK.
    ''' GetSettings passes them on unchanged.
    ''' </summary>
    Private sendSettings As RobotSendSettings = New RobotSendSettings()
    Private updateSettings As RobotUpdateSettings = New RobotUpdateSettings()


    ''' <summary>
    ''' Stays Nothing until SetSettings or a confirmed file dialog sets it. In direct mode
    ''' cmdOK_Click leaves it alone, so GetSettings returns whatever SetSettings supplied.
    ''' </summary>
    Private Property SmxxFileName As String = Nothing

    Private _SelectedInRobot As Boolean
    ''' <summary>
    ''' The setter reruns UpdateControls because, in file mode, the options button is enabled only
    ''' when this is True.
    ''' </summary>
    Public Property SelectedInRobot() As Boolean
        Get
            Return _SelectedInRobot
        End Get
        Set(ByVal value As Boolean)
            _SelectedInRobot = value
            UpdateControls()
        End Set
    End Property

    Private _AltKeyDownOnOK As Boolean = False
    ''' <summary>
    ''' Written only by cmdOK_Click in file mode, from the Alt key state at the moment OK is
    ''' clicked. Otherwise it keeps its last value.
    ''' </summary>
    Public Property AltKeyDownOnOK() As Boolean
        Get
            Return _AltKeyDownOnOK
        End Get
        Set(ByVal value As Boolean)
            _AltKeyDownOnOK = value
        End Set
    End Property

    ''' <summary>
    ''' Update opens the update options, while both Send and SendWithResults open the send options.
    ''' Settings change only on OK, so Cancel keeps the previous ones.
    ''' </summary>
    Private Sub ButtonOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOptions.Click
        If Me.RadioButtonUpdate.Checked Then
            Dim updateOptionsDlg As RobotUpdateOptionsDlg = New RobotUpdateOptionsDlg()
            updateOptionsDlg.REXContext = Me.REXContext
            updateOptionsDlg.SetSettings(updateSettings)
            updateOptionsDlg.SetSelectedInRobot(SelectedInRobot)
            ' In file mode the optional and dead-load-case groups are shown but greyed out. The
            ' send dialog disables only its optional group.
            If (Me.RadioButtonUseSmxx.Checked) Then
                updateOptionsDlg.GroupBoxOptional.Enabled = False
                updateOptionsDlg.GroupBoxDeadLoadCase.Enabled = False
            End If

            If updateOptionsDlg.ShowDialog() = DialogResult.OK Then
                updateSettings = updateOptionsDlg.GetSettings()
            End If
        Else
            Dim sendOptionsDlg As RobotSendOptionsDlg = New RobotSendOptionsDlg()
            sendOptionsDlg.REXContext = Me.REXContext
            sendOptionsDlg.SetSettings(sendSettings)
            sendOptionsDlg.SetSelectedInRobot(SelectedInRobot)

            If Me.RadioButtonUseSmxx.Checked Then
                sendOptionsDlg.GroupBoxOptional.Enabled = False
            End If

            If sendOptionsDlg.ShowDialog = DialogResult.OK Then
                sendSettings = sendOptionsDlg.GetSettings()
            End If
        End If
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        REXContext.Engine.System.Modules.Help(REX_DRevit2Robot, 0L)
    End Sub

    ''' <summary>
    ''' Re-enables the file option in case SendResults disabled it.
    ''' </summary>
    Private Sub RadioButtonSend_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonSend.CheckedChanged
        If Not RadioButtonUseSmxx.Enabled Then
            RadioButtonUseSmxx.Enabled = True
        End If

        UpdateControls()
    End Sub


    Private Sub RadioButtonSendResults_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonSendResults.CheckedChanged
        ' If the file option was active, the transfer first moves to Direct and only then is the
        ' file option disabled, so it is never left both checked and disabled.
        If RadioButtonUseSmxx.Enabled Then
            If RadioButtonUseSmxx.Checked Then
                RadioButtonDirect.Checked = True
            End If

            RadioButtonUseSmxx.Enabled = False
        End If

        UpdateControls()
    End Sub

    Private Sub RadioButtonUpdate_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButtonUpdate.CheckedChanged
        If Not RadioButtonUseSmxx.Enabled Then
            RadioButtonUseSmxx.Enabled = True
        End If

        UpdateControls()
    End Sub

    ''' <summary>
    ''' The button's enabled state depends only on file mode and SelectedInRobot. Example: Update,
    ''' file mode, SelectedInRobot False gives the label R2R_UpdateSmxOptions and a disabled button.
    ''' Send and SendWithResults share the second branch.
    ''' </summary>
    Private Sub UpdateControls()
        Dim ENABLED As Boolean = True
        RadioButtonDirect.Text = My.Resources.R2R_DirectIntegrationFromRevit
        If Me.RadioButtonUpdate.Checked Then
            If (RadioButtonUseSmxx.Checked) Then
                ButtonOptions.Text = My.Resources.R2R_UpdateSmxOptions
                If (Not SelectedInRobot) Then ENABLED = False
            Else
                ButtonOptions.Text = My.Resources.R2R_UpdateOptions
            End If
            RadioButtonUseSmxx.Text = My.Resources.R2R_UpdateFromSmxxFile
        Else
            If (RadioButtonUseSmxx.Checked) Then
                ButtonOptions.Text = My.Resources.R2R_SendSmxOptions
                If (Not SelectedInRobot) Then ENABLED = False
            Else
                ButtonOptions.Text = My.Resources.R2R_SendOptions
            End If
            RadioButtonUseSmxx.Text = My.Resources.R2R_SendToSmxxFile
        End If
        ButtonOptions.Enabled = ENABLED
    End Sub

    ''' <summary>
    ''' The direction buttons are set before the file buttons. The exchange-file option is
    ''' preselected on every call, unless sending with results has disabled it: Direct is then checked.
    ''' </summary>
    Public Sub SetSettings(ByVal transferSettings As RobotTransferSettings)
        Me.sendSettings = transferSettings.SendSettings
        Me.updateSettings = transferSettings.UpdateSettings
        ' Each assignment can raise CheckedChanged, so the enabling of the file option and
        ' UpdateControls run in the middle of this method.
        Me.RadioButtonSend.Checked = transferSettings.Direction = RobotTransferSettings.EDirection.Send
        Me.RadioButtonSendResults.Checked = transferSettings.Direction = RobotTransferSettings.EDirection.SendWithResults
        Me.RadioButtonUpdate.Checked = transferSettings.Direction = RobotTransferSettings.EDirection.Update
        Me.RadioButtonUseSmxx.Checked = Me.RadioButtonUseSmxx.Enabled
        Me.RadioButtonDirect.Checked = Not Me.RadioButtonUseSmxx.Enabled

        ' Assigned last, so a file name chosen earlier in this dialog is replaced by the incoming
        ' one.
        Me.SmxxFileName = transferSettings.SmxxFileName
    End Sub

    Public Function GetSettings() As RobotTransferSettings
        Dim transferSettings As New RobotTransferSettings()
        transferSettings.SendSettings = Me.sendSettings
        transferSettings.UpdateSettings = Me.updateSettings
        ' If no direction button is checked, Direction keeps the default of a new
        ' RobotTransferSettings.
        If RadioButtonSend.Checked Then
            transferSettings.Direction = RobotTransferSettings.EDirection.Send
        ElseIf RadioButtonSendResults.Checked Then
            transferSettings.Direction = RobotTransferSettings.EDirection.SendWithResults
        ElseIf RadioButtonUpdate.Checked Then
            transferSettings.Direction = RobotTransferSettings.EDirection.Update
        End If
        transferSettings.SmxxFileName = Me.SmxxFileName
        Return transferSettings
    End Function


    ''' <summary>
    ''' Closes the dialog with OK, except when the file dialog is cancelled: this dialog then stays
    ''' open. cmdOK carries no DialogResult itself, as Mono closes a modal form once one is set.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' In direct mode no file is asked for, and the dialog closes at once.
        If Me.RadioButtonUseSmxx.Checked Then
            ' Alt state is read here, at click time. The same flag is kept in AltKeyDownOnOK for
            ' callers after the dialog closes.
            AltKeyDownOnOK = My.Computer.Keyboard.AltKeyDown
            Dim ext As String = "smxx"
            If AltKeyDownOnOK Then 'Enabled only SMX option for invoke in Sofistik
                ext = "smx"
            End If
            Dim title As String = My.Resources.R2R_FileFilterSmx
            Dim fdlg As FileDialog
            ' Update reads an existing file, so it uses an Open dialog. Both send directions write
            ' one, so they use a Save dialog with an overwrite prompt.
            If RadioButtonUpdate.Checked Then
                fdlg = New OpenFileDialog()
                fdlg.Title = My.Resources.R2R_OpenSMXXFileTitle
            Else
                fdlg = New SaveFileDialog()
                CType(fdlg, SaveFileDialog).OverwritePrompt = True
                fdlg.Title = My.Resources.R2R_SaveSMXXFileTitle
            End If
            fdlg.RestoreDirectory = True
            fdlg.ShowHelp = True
            fdlg.ValidateNames = True
            fdlg.DefaultExt = ext
            fdlg.AddExtension = True
            ' Example: with Alt held, ext is "smx" and the filter reads "<R2R_FileFilterSmx>
            ' (*.smx)|*.smx|<R2R_FileFilterAll> (*.*)|*.*". AddExtension appends .smx to a name
            ' typed without one.
            fdlg.Filter = String.Format("{0} (*.{1})|*.{1}|{2} (*.*)|*.*", title, ext, My.Resources.R2R_FileFilterAll)
            If fdlg.ShowDialog() = DialogResult.OK Then
                SmxxFileName = fdlg.FileName
            Else
                Return
            End If
        End If
        ' Reached in direct mode, or after a file has been chosen.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Both the radio being unchecked and the one being checked raise this event. UpdateControls
    ''' reads only the current Checked values, so the last call settles the labels.
    ''' </summary>
    Private Sub RadioButtonDirect_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonDirect.CheckedChanged
        UpdateControls()
    End Sub

    Private Sub RadioButtonUseSmxx_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonUseSmxx.CheckedChanged
        UpdateControls()
    End Sub

    Private Sub RobotMainDlg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sets the standard dialog icon once the form loads.
        DlgUtils.SetREXDlgIcon(Me)
    End Sub

    ''' <summary>
    ''' Each of these nine KeyUp handlers only forwards to KeyUpHandler.
    ''' </summary>
    Private Sub RadioButtonSend_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonSend.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub RadioButtonUpdate_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonUpdate.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub RadioButtonSendResults_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonSendResults.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub RadioButtonDirect_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonDirect.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub RadioButtonUseSmxx_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonUseSmxx.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub cmdOK_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub cmdCancel_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub ButtonOptions_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOptions.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    Private Sub LinkLabelHelp_KeyUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkLabelHelp.KeyUp
        KeyUpHandler(sender, e)
    End Sub

    ''' <summary>
    ''' Only Shift+Delete acts, and the form's caption is passed as the argument. A failed cast or
    ''' any exception from TryRemoveEmbededSMXData is caught and dropped, so the dialog state stays
    ''' unchanged and nothing is reported.
    ''' </summary>
    Private Sub KeyUpHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim args As System.Windows.Forms.KeyEventArgs = DirectCast(e, System.Windows.Forms.KeyEventArgs)
            If args.Shift AndAlso args.KeyCode = System.Windows.Forms.Keys.Delete Then
                RobotTransfer.TryRemoveEmbededSMXData(Text)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
