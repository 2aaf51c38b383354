''' <summary>
''' A dialog that copies the stored send and common options into its controls on load and, when OK
''' is pressed, writes the control states back and stores them. Both OK and Cancel hide the form
''' instead of closing it, so the caller can still read Cancelled afterwards. The dead load case is
''' stored one-based, with zero meaning none, and is mapped to and from the zero-based combo index.
''' </summary>
Public Class SendOptionsSmx
    Inherits OptionsBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Ends True unless OK was pressed, because it is reset to True on every Load.
    ''' </summary>
    Public Cancelled As Boolean = True

    Private Sub SendOptions_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        SetREXDlgIcon(Me)

        LinkLabelAbout.Visible = False

        LoadsFillCasesCombo(ComboBoxCases)
        ' Triples the drop-down height so that more load cases are visible at once.
        ComboBoxCases.DropDownHeight = ComboBoxCases.DropDownHeight * 3

        SetDefaults()

        ' Every load starts as cancelled, so leaving the dialog any way other than OK reports
        ' cancellation.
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

    Private Sub SetDefaults()
        ' Both option objects are refreshed from stored parameters before their values are mapped
        ' onto the controls.
        TheSendOptions.FromParams()
        TheCommonOptions.FromParams()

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

        ' distribute optional
        CheckBoxViews.Checked = TheSendOptions.Views
        CheckBoxReinforcement.Checked = TheCommonOptions.Reinforcement
        CheckBoxConnections.Checked = TheCommonOptions.Connections

        ' dead load cases
        If ComboBoxCases.Items.Count <= 0 Then
            TheSendOptions.DeadLoadCase = 0
            RadioButtonDeadCase.Enabled = False
        End If
        If TheSendOptions.DeadLoadCase > 0 Then
            ' The stored value is one-based, so 3 selects index 2; a value beyond the list falls
            ' back to the first item.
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
    End Sub

    Private Sub NewDefaults()
        ' Correction, Releases, AnalyticalOffsets and CurtainWalls are fixed values here, whatever
        ' the controls show.
        TheSendOptions.Correction = False ' default is false 

        ' selection
        If RadioButtonSelCurrent.Enabled Then
            If RadioButtonSelCurrent.Checked Then
                TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection
            Else
                TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject
            End If
        End If

        ' distribute optional
        TheSendOptions.Releases = REX.DRevit2Robot.clSendOptions.ReleasesEnum.ReleasesUseRevit
        TheSendOptions.AnalyticalOffsets = False
        TheSendOptions.Views = CheckBoxViews.Checked
        TheCommonOptions.Reinforcement = CheckBoxReinforcement.Checked
        TheCommonOptions.Connections = CheckBoxConnections.Checked

        ' dead load cases
        If RadioButtonDeadCase.Enabled Then
            If RadioButtonDeadCase.Checked Then
                ' Converts back to one-based; if nothing is selected, the index -1 gives 0, which
                ' means no dead case.
                TheSendOptions.DeadLoadCase = ComboBoxCases.SelectedIndex + 1
            Else
                TheSendOptions.DeadLoadCase = 0
            End If
        End If

        TheSendOptions.CurtainWalls = clSendOptions.CurtainWallsEnum.Simplified
        ' Stored only after every field has been set.
        TheSendOptions.ToParams()
        TheCommonOptions.ToParams()
    End Sub

    Private Sub LinkLabelHelp_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        InvokeHelp(1)
    End Sub

    Private Sub LinkLabelAbout_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        InvokeAbout(1)
    End Sub

    Private Sub ComboBoxCases_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCases.SelectedIndexChanged
        ' Picking a load case implies using it as the dead load case.
        RadioButtonDeadCase.Checked = True
        RadioButtonNoDeadCase.Checked = False
    End Sub
End Class
