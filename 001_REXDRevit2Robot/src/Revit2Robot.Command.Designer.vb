Partial Public Class RSAIntegrationCmds
    Inherits OptionsBase

#Region " Designer Code "

    ' NOTE: The following procedure is required by the Windows Form Designer 
    ' It can be modified using the Windows Form Designer. 
    ' Do not modify it using the code editor.

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)

    End Sub

    ' Required by the Windows Form Designer

    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Friend WithEvents cmdOK As System.Windows.Forms.Button

    Friend WithEvents CheckBoxUseFile As System.Windows.Forms.CheckBox
    Friend WithEvents LinkLabelHelp As LinkLabel
    Friend WithEvents LinkLabelAbout As LinkLabel
    Friend WithEvents GroupDir As GroupBox
    Friend WithEvents RadioButtonUpdate As RadioButton
    Friend WithEvents RadioButtonSend As RadioButton
    Friend WithEvents ButtonOptions As Button
    Friend WithEvents RadioButtonUpdateResults As RadioButton
    Friend WithEvents GroupBoxFile As GroupBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RSAIntegrationCmds))
        Me.CheckBoxUseFile = New System.Windows.Forms.CheckBox()
        Me.GroupBoxFile = New System.Windows.Forms.GroupBox()
        Me.ButtonOptions = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.GroupDir = New System.Windows.Forms.GroupBox()
        Me.RadioButtonUpdateResults = New System.Windows.Forms.RadioButton()
        Me.RadioButtonUpdate = New System.Windows.Forms.RadioButton()
        Me.RadioButtonSend = New System.Windows.Forms.RadioButton()
        Me.GroupBoxFile.SuspendLayout()
        Me.GroupDir.SuspendLayout()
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
        'LinkLabelAbout
        '
        resources.ApplyResources(Me.LinkLabelAbout, "LinkLabelAbout")
        Me.LinkLabelAbout.Name = "LinkLabelAbout"
        Me.LinkLabelAbout.TabStop = True
        '
        'GroupDir
        '
        Me.GroupDir.Controls.Add(Me.RadioButtonUpdateResults)
        Me.GroupDir.Controls.Add(Me.ButtonOptions)
        resources.ApplyResources(Me.GroupDir, "GroupDir")
        Me.GroupDir.Name = "GroupDir"
        Me.GroupDir.TabStop = False
        '
        'RadioButtonUpdateResults
        '
        resources.ApplyResources(Me.RadioButtonUpdateResults, "RadioButtonUpdateResults")
        Me.RadioButtonUpdateResults.Name = "RadioButtonUpdateResults"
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
        'RSAIntegrationCmds
        '
        Me.AcceptButton = Me.cmdOK
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cmdCancel
        Me.Controls.Add(Me.RadioButtonUpdate)
        Me.Controls.Add(Me.RadioButtonSend)
        Me.Controls.Add(Me.GroupDir)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBoxFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "RSAIntegrationCmds"
        Me.GroupBoxFile.ResumeLayout(False)
        Me.GroupDir.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
