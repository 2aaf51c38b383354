''' <summary>
''' Dialog for update options that fills its controls from the stored update and common options when
''' it loads, and on OK writes the controls back into both option objects and saves them to params.
''' It hides rather than closes, so the instance and its Cancelled field can still be read after it
''' is dismissed. Cancelled stays True unless OK was pressed.
''' </summary>
Public Class UpdateOptionsSmx
    Public Cancelled As Boolean = True
    ''' <summary>
    ''' Read in SetDefaults during Load, so it must be set before the form is shown to affect the
    ''' reinforcement checkbox.
    ''' </summary>
    Public ResultsEnabled As Boolean = True


    Private Sub UpdateOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DlgUtils.SetREXDlgIcon(Me)
        SetDefaults()

        ' Reset here so dismissing the form without OK counts as a cancel.
        Cancelled = True

    End Sub

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        NewDefaults()
        Me.Hide()
        Cancelled = False
    End Sub


    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
        Cancelled = True
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        DlgUtils.InvokeHelp(2)
    End Sub

    Private Sub SetDefaults()
        With TheUpdateOptions

            ' Both option objects are reloaded from params first, so the controls reflect the
            ' saved values rather than any unsaved edits.
            .FromParams()
            TheCommonOptions.FromParams()


            Dim sel = .Selection

            ' Stored selections the dialog cannot show fall back to EntireProject. For example, a
            ' stored CurrentRevitSelection with its radio disabled becomes EntireProject, and a
            ' stored CurrentRobotSelection becomes EntireProject.
            If Not Me.RadioButtonSelCurrentRevit.Enabled And _
               sel = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                sel = clUpdateOptions.SelectionEnum.EntireProject
            Else
                If sel = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                    sel = clUpdateOptions.SelectionEnum.EntireProject
                End If
            End If

            ' Any value other than CurrentRevitSelection checks the entire-project radio.
            If sel = clUpdateOptions.SelectionEnum.CurrentRevitSelection Then
                Me.RadioButtonSelCurrentRevit.Checked = True
            Else
                Me.RadioButtonSelEntire.Checked = True
            End If

            ' Because this box is kept unchecked and disabled, NewDefaults writes False to
            ' ShowModified.
            Me.CheckBoxShowModified.Checked = False
            Me.CheckBoxShowModified.Enabled = False

        End With

        With TheCommonOptions
            Me.CheckBoxReinforcement.Checked = .Reinforcement
            Me.CheckBoxConnections.Checked = .Connections
        End With


        ' Only the enabled state is changed, so a disabled box still shows the stored value.
        Me.CheckBoxReinforcement.Enabled = Me.ResultsEnabled

    End Sub

    Private Sub NewDefaults()

        With TheUpdateOptions
            ' Only two selection values can be written back: CurrentRevitSelection or
            ' EntireProject.
            If Me.RadioButtonSelCurrentRevit.Checked Then
                .Selection = clUpdateOptions.SelectionEnum.CurrentRevitSelection
            Else
                .Selection = clUpdateOptions.SelectionEnum.EntireProject
            End If

            .ShowModified = Me.CheckBoxShowModified.Checked
        End With

        With TheCommonOptions

            .Reinforcement = Me.CheckBoxReinforcement.Checked

            .Connections = Me.CheckBoxConnections.Checked
        End With


        ' Saved after all fields are assigned, so the params receive the complete new state.
        TheUpdateOptions.ToParams()
        TheCommonOptions.ToParams()

    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        DlgUtils.InvokeAbout(2)
    End Sub

    Private Sub GroupBoxScope_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBoxScope.Enter

    End Sub

    Private Sub GroupBox1_Enter(sender As Object, e As EventArgs) Handles GroupBoxOptional.Enter

    End Sub

    Private Sub RadioButtonSelCurrentCheckedChanged()
        If RadioButtonSelCurrentRevit.Checked Then

        End If
    End Sub

    Private Sub RadioButtonSelCurrentRevit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSelCurrentRevit.CheckedChanged
        RadioButtonSelCurrentCheckedChanged()
    End Sub

    Private Sub RadioButtonSelCurrentRobot_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        RadioButtonSelCurrentCheckedChanged()
    End Sub

    Private Sub RadioButtonSelEntire_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonSelEntire.CheckedChanged
        RadioButtonSelCurrentCheckedChanged()
    End Sub


    Private Sub CheckBoxConnections_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
