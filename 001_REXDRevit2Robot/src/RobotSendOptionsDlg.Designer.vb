<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class RobotSendOptionsDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RobotSendOptionsDlg))
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox()
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox()
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSelCurrentRobot = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.GroupBoxOptional.SuspendLayout()
        Me.GroupBoxScope.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxOptional
        '
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxConnections)
        Me.GroupBoxOptional.Controls.Add(Me.CheckBoxReinforcement)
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
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrentRobot)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelEntire)
        resources.ApplyResources(Me.GroupBoxScope, "GroupBoxScope")
        Me.GroupBoxScope.Name = "GroupBoxScope"
        Me.GroupBoxScope.TabStop = False
        '
        'RadioButtonSelCurrentRobot
        '
        resources.ApplyResources(Me.RadioButtonSelCurrentRobot, "RadioButtonSelCurrentRobot")
        Me.RadioButtonSelCurrentRobot.Name = "RadioButtonSelCurrentRobot"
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
        'RobotSendOptionsDlg
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxOptional)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxScope)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "RobotSendOptionsDlg"
        Me.ShowInTaskbar = False
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.GroupBoxScope.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSelCurrentRobot As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
End Class
