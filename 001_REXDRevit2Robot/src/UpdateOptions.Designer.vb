<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateOptions
    Inherits OptionsBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


    Friend WithEvents CheckBoxReinforcement As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxConnections As System.Windows.Forms.CheckBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateOptions))
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.RadioButtonSelEntire = New System.Windows.Forms.RadioButton()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBoxScope = New System.Windows.Forms.GroupBox()
        Me.RadioButtonSelCurrentRevit = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSelCurrentRobot = New System.Windows.Forms.RadioButton()
        Me.CheckBoxShowModified = New System.Windows.Forms.CheckBox()
        Me.GroupBoxOptional = New System.Windows.Forms.GroupBox()
        Me.CheckBoxConnections = New System.Windows.Forms.CheckBox()
        Me.CheckBoxReinforcement = New System.Windows.Forms.CheckBox()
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
        'LinkLabelAbout
        '
        resources.ApplyResources(Me.LinkLabelAbout, "LinkLabelAbout")
        Me.LinkLabelAbout.Name = "LinkLabelAbout"
        Me.LinkLabelAbout.TabStop = True
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.Name = "cmdCancel"
        '
        'RadioButtonSelEntire
        '
        resources.ApplyResources(Me.RadioButtonSelEntire, "RadioButtonSelEntire")
        Me.RadioButtonSelEntire.Name = "RadioButtonSelEntire"
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.cmdOK, "cmdOK")
        Me.cmdOK.Name = "cmdOK"
        '
        'GroupBoxScope
        '
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrentRevit)
        Me.GroupBoxScope.Controls.Add(Me.RadioButtonSelCurrentRobot)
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
        'RadioButtonSelCurrentRobot
        '
        resources.ApplyResources(Me.RadioButtonSelCurrentRobot, "RadioButtonSelCurrentRobot")
        Me.RadioButtonSelCurrentRobot.Name = "RadioButtonSelCurrentRobot"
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
        'UpdateOptions
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxOptional)
        Me.Controls.Add(Me.CheckBoxShowModified)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxScope)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "UpdateOptions"
        Me.GroupBoxScope.ResumeLayout(False)
        Me.GroupBoxOptional.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents RadioButtonSelEntire As System.Windows.Forms.RadioButton
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxScope As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSelCurrentRobot As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSelCurrentRevit As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBoxShowModified As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxOptional As System.Windows.Forms.GroupBox
End Class
