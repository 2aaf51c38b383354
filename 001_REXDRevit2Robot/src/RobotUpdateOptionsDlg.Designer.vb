<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RobotUpdateOptionsDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RobotUpdateOptionsDlg))
        Me.GroupBoxDeadLoadCase = New System.Windows.Forms.GroupBox()
        Me.ComboBoxCases = New System.Windows.Forms.ComboBox()
        Me.RadioButtonNoDeadCase = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDeadCase = New System.Windows.Forms.RadioButton()
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSelCurrent = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox()
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox()
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox()
        Me.CheckBoxViews = New System.Windows.Forms.CheckBox()
        Me.GroupBoxDeadLoadCase.SuspendLayout()
        Me.GroupBoxScope.SuspendLayout()
        Me.GroupBoxOptional.SuspendLayout()
        Me.SuspendLayout()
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
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrent)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelEntire)
        resources.ApplyResources(Me.GroupBoxScope, "GroupBoxScope")
        Me.GroupBoxScope.Name = "GroupBoxScope"
        Me.GroupBoxScope.TabStop = False
        '
        'RadioButtonSelCurrent
        '
        resources.ApplyResources(Me.RadioButtonSelCurrent, "RadioButtonSelCurrent")
        Me.RadioButtonSelCurrent.Name = "RadioButtonSelCurrent"
        '
        'RadioButtonSelEntire
        '
        resources.ApplyResources(Me.RadioButtonSelEntire, "RadioButtonSelEntire")
        Me.RadioButtonSelEntire.Name = "RadioButtonSelEntire"
        '
        'LinkLabelHelp
        '
        resources.ApplyResources(Me.LinkLabelHelp, "LinkLabelHelp")
        Me.LinkLabelHelp.Name = "LinkLabelHelp"
        Me.LinkLabelHelp.TabStop = True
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
        'RobotUpdateOptionsDlg
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxOptional)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.GroupBoxDeadLoadCase)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.GroupBoxScope)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "RobotUpdateOptionsDlg"
        Me.ShowInTaskbar = False
        Me.GroupBoxDeadLoadCase.ResumeLayout(False)
        Me.GroupBoxScope.ResumeLayout(False)
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBoxDeadLoadCase As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBoxCases As System.Windows.Forms.ComboBox
    Friend WithEvents RadioButtonNoDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDeadCase As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSelCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxViews As System.Windows.Forms.CheckBox
End Class
