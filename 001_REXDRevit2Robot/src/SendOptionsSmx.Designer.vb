<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SendOptionsSmx
    Inherits OptionsBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxDeadLoadCase As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBoxCases As System.Windows.Forms.ComboBox
    Friend WithEvents RadioButtonNoDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxViews As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SendOptionsSmx))
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSelCurrent = New System.Windows.Forms.RadioButton()
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox()
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox()
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox()
        Me.CheckBoxViews = New System.Windows.Forms.CheckBox()
        Me.GroupBoxDeadLoadCase = New System.Windows.Forms.GroupBox()
        Me.ComboBoxCases = New System.Windows.Forms.ComboBox()
        Me.RadioButtonNoDeadCase = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDeadCase = New System.Windows.Forms.RadioButton()
        Me.GroupBoxScope.SuspendLayout()
        Me.GroupBoxOptional.SuspendLayout()
        Me.GroupBoxDeadLoadCase.SuspendLayout()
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
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrent)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelEntire)
        resources.ApplyResources(Me.GroupBoxScope, "GroupBoxScope")
        Me.GroupBoxScope.Name = "GroupBoxScope"
        Me.GroupBoxScope.TabStop = False
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Name = "cmdCancel"
        '
        'cmdOK
        '
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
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
        'GroupBoxOptional
        '
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxConnections)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxReinforcement)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxViews)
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
        'SendOptionsSmx
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxDeadLoadCase)
        Me.Controls.Add(Me.GroupBoxOptional)
        Me.Controls.Add(Me.GroupBoxScope)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "SendOptionsSmx"
        Me.ShowInTaskbar = False
        Me.GroupBoxScope.ResumeLayout(False)
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.GroupBoxDeadLoadCase.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
