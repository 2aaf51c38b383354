<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RSAIntegrationCmdsSmx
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
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupDir As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButtonUpdate As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSend As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonOptions As System.Windows.Forms.Button
    Friend WithEvents RadioButtonUpdateResults As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonUseSmxx As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonDirect As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxFile As System.Windows.Forms.GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RSAIntegrationCmdsSmx))
        Me.GroupBoxFile = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUseSmxx = New System.Windows.Forms.RadioButton()
        Me.RadioButtonDirect = New System.Windows.Forms.RadioButton()
        Me.ButtonOptions = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.GroupDir = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUpdate = New System.Windows.Forms.RadioButton()
        Me.RadioButtonUpdateResults = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSend = New System.Windows.Forms.RadioButton()
        Me.GroupBoxFile.SuspendLayout()
        Me.GroupDir.SuspendLayout()
        Me.SuspendLayout()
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
        'ButtonOptions
        '
        Me.ButtonOptions.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        resources.ApplyResources(Me.ButtonOptions, "ButtonOptions")
        Me.ButtonOptions.Name = "ButtonOptions"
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
        'GroupDir
        '
        Me.GroupDir.Controls.Add(Me.RadioButtonUpdate)
        Me.GroupDir.Controls.Add(Me.RadioButtonUpdateResults)
        Me.GroupDir.Controls.Add(Me.RadioButtonSend)
        resources.ApplyResources(Me.GroupDir, "GroupDir")
        Me.GroupDir.Name = "GroupDir"
        Me.GroupDir.TabStop = False
        '
        'RadioButtonUpdate
        '
        resources.ApplyResources(Me.RadioButtonUpdate, "RadioButtonUpdate")
        Me.RadioButtonUpdate.Name = "RadioButtonUpdate"
        '
        'RadioButtonUpdateResults
        '
        resources.ApplyResources(Me.RadioButtonUpdateResults, "RadioButtonUpdateResults")
        Me.RadioButtonUpdateResults.Name = "RadioButtonUpdateResults"
        '
        'RadioButtonSend
        '
        resources.ApplyResources(Me.RadioButtonSend, "RadioButtonSend")
        Me.RadioButtonSend.Name = "RadioButtonSend"
        '
        'RSAIntegrationCmdsSmx
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.GroupDir)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.ButtonOptions)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "RSAIntegrationCmdsSmx"
        Me.ShowInTaskbar = False
        Me.GroupBoxFile.ResumeLayout(False)
        Me.GroupBoxFile.PerformLayout()
        Me.GroupDir.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
