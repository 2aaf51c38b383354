<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RobotMainDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RobotMainDlg))
        Me.GroupDir = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUpdate = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSend = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSendResults = New System.Windows.Forms.RadioButton()
        Me.ButtonOptions = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.GroupBoxFile = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUseSmxx = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDirect = New System.Windows.Forms.RadioButton()
        Me.GroupDir.SuspendLayout()
        Me.GroupBoxFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupDir
        '
        Me.GroupDir.Controls.Add(Me.RadioButtonUpdate)
        Me.GroupDir.Controls.Add(Me.RadioButtonSend)
        Me.GroupDir.Controls.Add(Me.RadioButtonSendResults)
        resources.ApplyResources(Me.GroupDir, "GroupDir")
        Me.GroupDir.Name = "GroupDir"
        Me.GroupDir.TabStop = False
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
        'RadioButtonSendResults
        '
        resources.ApplyResources(Me.RadioButtonSendResults, "RadioButtonSendResults")
        Me.RadioButtonSendResults.Name = "RadioButtonSendResults"
        '
        'ButtonOptions
        '
        Me.ButtonOptions.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        resources.ApplyResources(Me.ButtonOptions, "ButtonOptions")
        Me.ButtonOptions.Name = "ButtonOptions"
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
        Me.cmdOK.Name = "cmdOK"
        '
        'GroupBoxFile
        '
        Me.GroupBoxFile.Controls.Add(Me.RadioButtonUseSmxx)
        Me.GroupBoxFile.Controls.Add(Me.RadioButtonDirect)
        resources.ApplyResources(Me.GroupBoxFile, "GroupBoxFile")
        Me.GroupBoxFile.Name = "GroupBoxFile"
        Me.GroupBoxFile.TabStop = False
        '
        'RadioButtonUseSmxx
        '
        resources.ApplyResources(Me.RadioButtonUseSmxx, "RadioButtonUseSmxx")
        Me.RadioButtonUseSmxx.Name = "RadioButtonUseSmxx"
        Me.RadioButtonUseSmxx.UseVisualStyleBackColor = True
        '
        'RadioButtonDirect
        '
        resources.ApplyResources(Me.RadioButtonDirect, "RadioButtonDirect")
        Me.RadioButtonDirect.Name = "RadioButtonDirect"
        Me.RadioButtonDirect.UseVisualStyleBackColor = True
        '
        'RobotMainDlg
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupBoxFile)
        Me.Controls.Add(Me.ButtonOptions)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.GroupDir)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RobotMainDlg"
        Me.ShowInTaskbar = False
        Me.GroupDir.ResumeLayout(False)
        Me.GroupBoxFile.ResumeLayout(False)
        Me.GroupBoxFile.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupDir As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonSendResults As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonOptions As System.Windows.Forms.Button
    Friend WithEvents RadioButtonUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSend As System.Windows.Forms.RadioButton
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBoxFile As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonUseSmxx As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDirect As System.Windows.Forms.RadioButton
End Class
