''' <summary>
''' A modal options form loads the stored send settings and common settings into its check boxes,
''' radio buttons and load-case list. On OK it copies the control states back into the same option
''' objects and stores them with ToParams, while Cancel writes nothing. Both buttons only hide the
''' form, so the caller reads Cancelled afterwards to learn whether settings were applied. The dead
''' load case is held as a one-based number, where zero means none, and is mapped to and from the
''' zero-based combo index.
''' </summary>
Public Class SendOptions

#Region "Represent"

    ''' <summary>
    ''' Starts True, so any way of leaving the form other than OK counts as cancelled; only
    ''' CmdApply_Click sets it to False.
    ''' </summary>
    Public Cancelled As Boolean = True

#End Region

#Region "Event Handlers"
    Private Sub SendOptions_Load(ByVal eventSender As System.Object, _
            ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        DlgUtils.SetREXDlgIcon(Me)

        LinkLabelAbout.Visible = False

        Loads.LoadsFillCasesCombo(ComboBoxCases)
        ' Tripling the drop-down height lets more load cases show before the list needs scrolling.
        ComboBoxCases.DropDownHeight *= 3

        ' Must run after the combo is filled, because SetDefaults checks the item count and sets
        ' the selected index.
        SetDefaults()

        Cancelled = True

    End Sub

    Private Sub CmdApply_Click(ByVal eventSender As System.Object, _
                ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        'Apply changes
        NewDefaults()

        ' Hiding rather than closing keeps the form and its Cancelled field readable by the caller
        ' once the modal call returns.
        Me.Hide()
        Cancelled = False
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, _
                ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Hide()
        Cancelled = True
    End Sub

#End Region

#Region "Implement"

    ''' <summary>
    ''' Reloads both option objects from their parameters and mirrors each value into its control.
    ''' Each radio button is tested on its own, so a stored value matching none of a group's listed
    ''' members leaves that whole group unchecked.
    ''' </summary>
    Private Sub SetDefaults()
        TheSendOptions.FromParams()
        TheCommonOptions.FromParams()

        CheckBoxCorrection.Checked = TheSendOptions.Correction

        If TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then
            RadioButtonSelCurrent.Checked = True
        Else
            RadioButtonSelCurrent.Checked = False
        End If

        If TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
            RadioButtonSelEntire.Checked = True
        Else
            RadioButtonSelEntire.Checked = False
        End If

        If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsCreate Then
            RadioButtonMaterialsCreate.Checked = True
        Else
            RadioButtonMaterialsCreate.Checked = False
        End If

        If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsDefault Then
            RadioButtonMaterialsDefault.Checked = True
        Else
            RadioButtonMaterialsDefault.Checked = False
        End If

        If TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsMatch Then
            RadioButtonMaterialsMatch.Checked = True
        Else
            RadioButtonMaterialsMatch.Checked = False
        End If

        If TheSendOptions.Releases = clSendOptions.ReleasesEnum.ReleasesUseRevit Then
            RadioButtonReleasesUse.Checked = True
        Else
            RadioButtonReleasesUse.Checked = False
        End If

        If TheSendOptions.Releases = clSendOptions.ReleasesEnum.ReleasesDontUse Then
            RadioButtonReleasesDontUse.Checked = True
        Else
            RadioButtonReleasesDontUse.Checked = False
        End If


        CheckBoxOffsets.Checked = TheSendOptions.AnalyticalOffsets
        CheckBoxViews.Checked = TheSendOptions.Views
        CheckBoxReinforcement.Checked = TheCommonOptions.Reinforcement
        CheckBoxConnections.Checked = TheCommonOptions.Connections

        ' With an empty list there is nothing to pick, so the dead case is forced to zero and its
        ' radio button is disabled. NewDefaults then skips DeadLoadCase, because that button is
        ' disabled.
        If ComboBoxCases.Items.Count <= 0 Then
            TheSendOptions.DeadLoadCase = 0
            RadioButtonDeadCase.Enabled = False
        End If

        ' Stored case 3 selects index 2. A case past the end of the list, for example 7 with 5
        ' items, falls back to index 0 but still marks the dead case as chosen.
        If TheSendOptions.DeadLoadCase > 0 Then
            If TheSendOptions.DeadLoadCase <= ComboBoxCases.Items.Count Then
                ComboBoxCases.SelectedIndex = TheSendOptions.DeadLoadCase - 1
            Else
                ComboBoxCases.SelectedIndex = 0
            End If
            RadioButtonDeadCase.Checked = True
            RadioButtonNoDeadCase.Checked = False
        Else
            RadioButtonNoDeadCase.Checked = True
            RadioButtonDeadCase.Checked = False
        End If


        If TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Detailed Then
            RadioButtonCurtainWallDetailed.Checked = True
        Else
            RadioButtonCurtainWallDetailed.Checked = False
        End If

        If TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Simplified Then
            RadioButtonCurtainWallSimplified.Checked = True
        Else
            RadioButtonCurtainWallSimplified.Checked = False
        End If

        If TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Mixed Then
            RadioButtonCurtainWallMixed.Checked = True
        Else
            RadioButtonCurtainWallMixed.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Several groups are written back only when their control is enabled, so a disabled control
    ''' keeps the value loaded by SetDefaults.
    ''' </summary>
    Private Sub NewDefaults()
        If CheckBoxCorrection.Enabled = True Then TheSendOptions.Correction = CheckBoxCorrection.Checked

        ' Only CurrentSelection is tested; every other state is stored as EntireProject.
        If RadioButtonSelCurrent.Enabled = True Then
            If RadioButtonSelCurrent.Checked Then
                TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection
            Else
                TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject
            End If
        End If

        ' MaterialsMatch is the fallback when neither Create nor Default is checked.
        If RadioButtonMaterialsCreate.Enabled = True Then
            If RadioButtonMaterialsCreate.Checked Then
                TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsCreate
            ElseIf RadioButtonMaterialsDefault.Checked Then
                TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsDefault
            Else
                TheSendOptions.Materials = clSendOptions.MaterialsEnum.MaterialsMatch
            End If
        End If

        If RadioButtonReleasesUse.Enabled = True Then
            If RadioButtonReleasesUse.Checked Then
                TheSendOptions.Releases = clSendOptions.ReleasesEnum.ReleasesUseRevit
            Else
                TheSendOptions.Releases = clSendOptions.ReleasesEnum.ReleasesDontUse
            End If
        End If

        TheSendOptions.AnalyticalOffsets = CheckBoxOffsets.Checked
        TheSendOptions.Views = CheckBoxViews.Checked
        TheCommonOptions.Reinforcement = CheckBoxReinforcement.Checked
        TheCommonOptions.Connections = CheckBoxConnections.Checked

        If RadioButtonDeadCase.Enabled = True Then
            If RadioButtonDeadCase.Checked = True Then
                ' Index 0 stores case 1. If no item is selected the index is -1, which stores 0,
                ' the same as no dead case.
                TheSendOptions.DeadLoadCase = ComboBoxCases.SelectedIndex + 1
            Else
                TheSendOptions.DeadLoadCase = 0
            End If
        End If

        ' This group has no Enabled check, and Simplified is stored whenever neither Mixed nor
        ' Detailed is checked.
        If RadioButtonCurtainWallMixed.Checked = True Then
            TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Mixed
        ElseIf RadioButtonCurtainWallDetailed.Checked = True Then
            TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Detailed
        Else
            TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Simplified
        End If

        ' Persisting both objects last means the next FromParams call in SetDefaults reads the
        ' values just chosen.
        TheSendOptions.ToParams()
        TheCommonOptions.ToParams()
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        DlgUtils.InvokeHelp(1)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        DlgUtils.InvokeAbout(1)
    End Sub

    ''' <summary>
    ''' Picking a case implies using a dead load case, so the radio pair switches to it. This
    ''' handler also fires when SetDefaults assigns SelectedIndex.
    ''' </summary>
    Private Sub ComboBoxCases_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCases.SelectedIndexChanged
        RadioButtonDeadCase.Checked = True
        RadioButtonNoDeadCase.Checked = False
    End Sub

#End Region

End Class
