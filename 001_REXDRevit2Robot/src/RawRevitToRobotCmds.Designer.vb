Imports System.Windows.Forms
Partial Public Class RawRevitToRobotCmds
    Inherits OptionsBase
#Region "Windows Form Designer generated code "
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents CheckBoxUseFile As System.Windows.Forms.CheckBox
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSend As System.Windows.Forms.RadioButton
    Friend WithEvents cmdUnPAP As System.Windows.Forms.Button
    Friend WithEvents GroupBoxFile As GroupBox
#End Region
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RawRevitToRobotCmds))
        Me.CheckBoxUseFile = New System.Windows.Forms.CheckBox()
        Me.GroupBoxFile = New System.Windows.Forms.GroupBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUpdate = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSend = New System.Windows.Forms.RadioButton()
        Me.cmdUnPAP = New System.Windows.Forms.Button()
        Me.GroupBoxFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'CheckBoxUseFile
        '
        resources.ApplyResources(Me.CheckBoxUseFile, "CheckBoxUseFile")
        Me.CheckBoxUseFile.Name = "CheckBoxUseFile"
        '
        'GroupBoxFile
        '
        Me.GroupBoxFile.Controls.Add(Me.CheckBoxUseFile)
        resources.ApplyResources(Me.GroupBoxFile, "GroupBoxFile")
        Me.GroupBoxFile.Name = "GroupBoxFile"
        Me.GroupBoxFile.TabStop = False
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
        'GroupBox1
        '
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'RadioButtonUpdate
        '
        resources.ApplyResources(Me.RadioButtonUpdate, "RadioButtonUpdate")
        Me.RadioButtonUpdate.Name = "RadioButtonUpdate"
        '
        'RadioButtonSend
        '
        resources.ApplyResources(Me.RadioButtonSend, "RadioButtonSend")
        Me.RadioButtonSend.Name = "RadioButtonSend"
        '
        'cmdUnPAP
        '
        resources.ApplyResources(Me.cmdUnPAP, "cmdUnPAP")
        Me.cmdUnPAP.Name = "cmdUnPAP"
        Me.cmdUnPAP.TabStop = False
        Me.cmdUnPAP.UseVisualStyleBackColor = True
        '
        'RawRevitToRobotCmds
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.cmdUnPAP)
        Me.Controls.Add(Me.RadioButtonUpdate)
        Me.Controls.Add(Me.RadioButtonSend)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "RawRevitToRobotCmds"
        Me.GroupBoxFile.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
