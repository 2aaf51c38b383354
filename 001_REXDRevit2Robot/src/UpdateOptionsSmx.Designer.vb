<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UpdateOptionsSmx
    Inherits OptionsBase

    'Dialog overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateOptionsSmx))
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton
        Me.cmdOK = New System.Windows.Forms.Button
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox
        Me.RadioButtonSelCurrentRevit = New System.Windows.Forms.RadioButton
        Me.CheckBoxShowModified = New System.Windows.Forms.CheckBox
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox
        Me.GroupBoxScope.SuspendLayout()
        Me.GroupBoxOptional.SuspendLayout()
        Me.SuspendLayout()
        '
        'LinkLabelHelp
        '
        resources.ApplyResources(Me.LinkLabelHelp, "LinkLabelHelp")
        Me.LinkLabelHelp.Name = "LinkLabelHelp"
        Me.LinkLabelHelp.TabStop = True
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.Default
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Name = "cmdCancel"
        '
        'RadioButtonSelEntire
        '
        resources.ApplyResources(Me.RadioButtonSelEntire, "RadioButtonSelEntire")
        Me.RadioButtonSelEntire.Name = "RadioButtonSelEntire"
        '
        'cmdOK
        '
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Name = "cmdOK"
        '
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrentRevit)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelEntire)
        resources.ApplyResources(Me.GroupBoxScope, "GroupBoxScope")
        Me.GroupBoxScope.Name = "GroupBoxScope"
        Me.GroupBoxScope.TabStop = False
        '
        'RadioButtonSelCurrentRevit
        '
        resources.ApplyResources(Me.RadioButtonSelCurrentRevit, "RadioButtonSelCurrentRevit")
        Me.RadioButtonSelCurrentRevit.Name = "RadioButtonSelCurrentRevit"
        '
        'CheckBoxShowModified
        '
        resources.ApplyResources(Me.CheckBoxShowModified, "CheckBoxShowModified")
        Me.CheckBoxShowModified.Name = "CheckBoxShowModified"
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
        'UpdateOptionsSmx
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxOptional)
        Me.Controls.Add(Me.CheckBoxShowModified)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxScope)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "UpdateOptionsSmx"
        Me.ShowInTaskbar = False
        Me.GroupBoxScope.ResumeLayout(False)
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSelCurrentRevit As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxShowModified As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
End Class
