<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SendOptions
    Inherits OptionsBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents CheckBoxCorrection As System.Windows.Forms.CheckBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxMaterials As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonMaterialsCreate As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonMaterialsDefault As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonMaterialsMatch As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxReleases As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonReleasesUse As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonReleasesDontUse As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
    Friend WithEvents CheckBoxOffsets As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxDeadLoadCase As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBoxCases As System.Windows.Forms.ComboBox
    Friend WithEvents RadioButtonNoDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonCurtainWallMixed As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCurtainWallSimplified As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonCurtainWallDetailed As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxViews As CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SendOptions))
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSelCurrent = New System.Windows.Forms.RadioButton()
        Me.CheckBoxCorrection = New System.Windows.Forms.CheckBox()
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox()
        Me.GroupBoxMaterials = New System.Windows.Forms.GroupBox()
        Me.RadioButtonMaterialsCreate = New System.Windows.Forms.RadioButton()
        Me.RadioButtonMaterialsDefault = New System.Windows.Forms.RadioButton()
        Me.RadioButtonMaterialsMatch = New System.Windows.Forms.RadioButton()
        Me.GroupBoxReleases = New System.Windows.Forms.GroupBox()
        Me.RadioButtonReleasesUse = New System.Windows.Forms.RadioButton()
        Me.RadioButtonReleasesDontUse = New System.Windows.Forms.RadioButton()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.CheckBoxOffsets = New System.Windows.Forms.CheckBox()
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox()
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox()
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox()
        Me.CheckBoxViews = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBoxDeadLoadCase = New System.Windows.Forms.GroupBox()
        Me.ComboBoxCases = New System.Windows.Forms.ComboBox()
        Me.RadioButtonNoDeadCase = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDeadCase = New System.Windows.Forms.RadioButton()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonCurtainWallDetailed = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCurtainWallMixed = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCurtainWallSimplified = New System.Windows.Forms.RadioButton()
        Me.GroupBoxScope.SuspendLayout()
        Me.GroupBoxMaterials.SuspendLayout()
        Me.GroupBoxReleases.SuspendLayout()
        Me.GroupBoxOptional.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBoxDeadLoadCase.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'RadioButtonSelEntire
        '
        resources.ApplyResources(Me.RadioButtonSelEntire, "RadioButtonSelEntire")
        Me.RadioButtonSelEntire.Name = "RadioButtonSelEntire"
        '
        'RadioButtonSelCurrent
        '
        resources.ApplyResources(Me.RadioButtonSelCurrent, "RadioButtonSelCurrent")
        Me.RadioButtonSelCurrent.Name = "RadioButtonSelCurrent"
        '
        'CheckBoxCorrection
        '
        resources.ApplyResources(Me.CheckBoxCorrection, "CheckBoxCorrection")
        Me.CheckBoxCorrection.Name = "CheckBoxCorrection"
        '
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrent)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelEntire)
        Me.GroupBoxScope.Controls.Add(Me.CheckBoxCorrection)
        resources.ApplyResources(Me.GroupBoxScope, "GroupBoxScope")
        Me.GroupBoxScope.Name = "GroupBoxScope"
        Me.GroupBoxScope.TabStop = False
        '
        'GroupBoxMaterials
        '
        Me.GroupBoxMaterials.Controls.Add(Me.RadioButtonMaterialsCreate)
        Me.GroupBoxMaterials.Controls.Add(Me.RadioButtonMaterialsDefault)
        Me.GroupBoxMaterials.Controls.Add(Me.RadioButtonMaterialsMatch)
        resources.ApplyResources(Me.GroupBoxMaterials, "GroupBoxMaterials")
        Me.GroupBoxMaterials.Name = "GroupBoxMaterials"
        Me.GroupBoxMaterials.TabStop = False
        '
        'RadioButtonMaterialsCreate
        '
        resources.ApplyResources(Me.RadioButtonMaterialsCreate, "RadioButtonMaterialsCreate")
        Me.RadioButtonMaterialsCreate.Name = "RadioButtonMaterialsCreate"
        '
        'RadioButtonMaterialsDefault
        '
        resources.ApplyResources(Me.RadioButtonMaterialsDefault, "RadioButtonMaterialsDefault")
        Me.RadioButtonMaterialsDefault.Name = "RadioButtonMaterialsDefault"
        '
        'RadioButtonMaterialsMatch
        '
        resources.ApplyResources(Me.RadioButtonMaterialsMatch, "RadioButtonMaterialsMatch")
        Me.RadioButtonMaterialsMatch.Name = "RadioButtonMaterialsMatch"
        '
        'GroupBoxReleases
        '
        Me.GroupBoxReleases.Controls.Add(Me.RadioButtonReleasesUse)
        Me.GroupBoxReleases.Controls.Add(Me.RadioButtonReleasesDontUse)
        resources.ApplyResources(Me.GroupBoxReleases, "GroupBoxReleases")
        Me.GroupBoxReleases.Name = "GroupBoxReleases"
        Me.GroupBoxReleases.TabStop = False
        '
        'RadioButtonReleasesUse
        '
        resources.ApplyResources(Me.RadioButtonReleasesUse, "RadioButtonReleasesUse")
        Me.RadioButtonReleasesUse.Name = "RadioButtonReleasesUse"
        '
        'RadioButtonReleasesDontUse
        '
        resources.ApplyResources(Me.RadioButtonReleasesDontUse, "RadioButtonReleasesDontUse")
        Me.RadioButtonReleasesDontUse.Name = "RadioButtonReleasesDontUse"
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.Name = "cmdCancel"
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.Name = "cmdOK"
        '
        'LinkLabelHelp
        '
        resources.ApplyResources(Me.LinkLabelHelp, "LinkLabelHelp")
        Me.LinkLabelHelp.Name = "LinkLabelHelp"
        Me.LinkLabelHelp.TabStop = True
        '
        'LinkLabelAbout
        '
        resources.ApplyResources(Me.LinkLabelAbout, "LinkLabelAbout")
        Me.LinkLabelAbout.Name = "LinkLabelAbout"
        Me.LinkLabelAbout.TabStop = True
        '
        'CheckBoxOffsets
        '
        resources.ApplyResources(Me.CheckBoxOffsets, "CheckBoxOffsets")
        Me.CheckBoxOffsets.Name = "CheckBoxOffsets"
        '
        'GroupBoxOptional
        '
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxConnections)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxReinforcement)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxViews)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxOffsets)
        resources.ApplyResources(Me.GroupBoxOptional, "GroupBoxOptional")
        Me.GroupBoxOptional.Name = "GroupBoxOptional"
        Me.GroupBoxOptional.TabStop = False
        '
        'CheckBoxConnections
        '
        resources.ApplyResources(Me.CheckBoxConnections, "CheckBoxConnections")
        Me.CheckBoxConnections.Name = "CheckBoxConnections"
        '
        'CheckBoxReinforcement
        '
        resources.ApplyResources(Me.CheckBoxReinforcement, "CheckBoxReinforcement")
        Me.CheckBoxReinforcement.Name = "CheckBoxReinforcement"
        '
        'CheckBoxViews
        '
        resources.ApplyResources(Me.CheckBoxViews, "CheckBoxViews")
        Me.CheckBoxViews.Name = "CheckBoxViews"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBoxDeadLoadCase)
        Me.TabPage1.Controls.Add(Me.GroupBoxScope)
        Me.TabPage1.Controls.Add(Me.GroupBoxReleases)
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBoxDeadLoadCase
        '
        Me.GroupBoxDeadLoadCase.Controls.Add(Me.ComboBoxCases)
        Me.GroupBoxDeadLoadCase.Controls.Add(Me.RadioButtonNoDeadCase)
        Me.GroupBoxDeadLoadCase.Controls.Add(Me.RadioButtonDeadCase)
        resources.ApplyResources(Me.GroupBoxDeadLoadCase, "GroupBoxDeadLoadCase")
        Me.GroupBoxDeadLoadCase.Name = "GroupBoxDeadLoadCase"
        Me.GroupBoxDeadLoadCase.TabStop = False
        '
        'ComboBoxCases
        '
        Me.ComboBoxCases.FormattingEnabled = True
        resources.ApplyResources(Me.ComboBoxCases, "ComboBoxCases")
        Me.ComboBoxCases.Name = "ComboBoxCases"
        '
        'RadioButtonNoDeadCase
        '
        resources.ApplyResources(Me.RadioButtonNoDeadCase, "RadioButtonNoDeadCase")
        Me.RadioButtonNoDeadCase.Name = "RadioButtonNoDeadCase"
        '
        'RadioButtonDeadCase
        '
        resources.ApplyResources(Me.RadioButtonDeadCase, "RadioButtonDeadCase")
        Me.RadioButtonDeadCase.Name = "RadioButtonDeadCase"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Controls.Add(Me.GroupBoxMaterials)
        Me.TabPage2.Controls.Add(Me.GroupBoxOptional)
        resources.ApplyResources(Me.TabPage2, "TabPage2")
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioButtonCurtainWallDetailed)
        Me.GroupBox1.Controls.Add(Me.RadioButtonCurtainWallMixed)
        Me.GroupBox1.Controls.Add(Me.RadioButtonCurtainWallSimplified)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'RadioButtonCurtainWallDetailed
        '
        resources.ApplyResources(Me.RadioButtonCurtainWallDetailed, "RadioButtonCurtainWallDetailed")
        Me.RadioButtonCurtainWallDetailed.Name = "RadioButtonCurtainWallDetailed"
        '
        'RadioButtonCurtainWallMixed
        '
        resources.ApplyResources(Me.RadioButtonCurtainWallMixed, "RadioButtonCurtainWallMixed")
        Me.RadioButtonCurtainWallMixed.Name = "RadioButtonCurtainWallMixed"
        '
        'RadioButtonCurtainWallSimplified
        '
        resources.ApplyResources(Me.RadioButtonCurtainWallSimplified, "RadioButtonCurtainWallSimplified")
        Me.RadioButtonCurtainWallSimplified.Name = "RadioButtonCurtainWallSimplified"
        '
        'SendOptions
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "SendOptions"
        Me.GroupBoxScope.ResumeLayout(False)
        Me.GroupBoxMaterials.ResumeLayout(False)
        Me.GroupBoxReleases.ResumeLayout(False)
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBoxDeadLoadCase.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
