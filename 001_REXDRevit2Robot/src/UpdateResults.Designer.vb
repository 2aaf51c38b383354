<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateResults
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing Then
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateResults))
		Me.GroupBoxAnalysisResults = New System.Windows.Forms.GroupBox
		Me.LabelAnalysisResultsAnalysis = New System.Windows.Forms.Label
		Me.TextBoxAnalysisResultsAnalysis = New System.Windows.Forms.TextBox
		Me.LabelAnalysisResultsDescription = New System.Windows.Forms.Label
		Me.TextBoxAnalysisResultsDescription = New System.Windows.Forms.TextBox
		Me.LabelAnalysisResultsModel = New System.Windows.Forms.Label
		Me.TextBoxAnalysisResultsModel = New System.Windows.Forms.TextBox
		Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel
		Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.CheckBoxAnalysisResults = New System.Windows.Forms.CheckBox
		Me.CheckBoxRequiredReinforcement = New System.Windows.Forms.CheckBox
		Me.GroupBoxRequiredReinforcement = New System.Windows.Forms.GroupBox
		Me.LabelRequiredReinforcementAnalysis = New System.Windows.Forms.Label
		Me.TextBoxRequiredReinforcementAnalysis = New System.Windows.Forms.TextBox
		Me.LabelRequiredReinforcementDescription = New System.Windows.Forms.Label
		Me.TextBoxRequiredReinforcementDescription = New System.Windows.Forms.TextBox
		Me.LabelRequiredReinforcementModel = New System.Windows.Forms.Label
		Me.TextBoxRequiredReinforcementModel = New System.Windows.Forms.TextBox
		Me.GroupBoxAnalysisResults.SuspendLayout()
		Me.GroupBoxRequiredReinforcement.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupBoxAnalysisResults
		'
		Me.GroupBoxAnalysisResults.Controls.Add(Me.LabelAnalysisResultsAnalysis)
		Me.GroupBoxAnalysisResults.Controls.Add(Me.TextBoxAnalysisResultsAnalysis)
		Me.GroupBoxAnalysisResults.Controls.Add(Me.LabelAnalysisResultsDescription)
		Me.GroupBoxAnalysisResults.Controls.Add(Me.TextBoxAnalysisResultsDescription)
		Me.GroupBoxAnalysisResults.Controls.Add(Me.LabelAnalysisResultsModel)
		Me.GroupBoxAnalysisResults.Controls.Add(Me.TextBoxAnalysisResultsModel)
		resources.ApplyResources(Me.GroupBoxAnalysisResults, "GroupBoxAnalysisResults")
		Me.GroupBoxAnalysisResults.Name = "GroupBoxAnalysisResults"
		Me.GroupBoxAnalysisResults.TabStop = False
		'
		'LabelAnalysisResultsAnalysis
		'
		resources.ApplyResources(Me.LabelAnalysisResultsAnalysis, "LabelAnalysisResultsAnalysis")
		Me.LabelAnalysisResultsAnalysis.Name = "LabelAnalysisResultsAnalysis"
		'
		'TextBoxAnalysisResultsAnalysis
		'
		resources.ApplyResources(Me.TextBoxAnalysisResultsAnalysis, "TextBoxAnalysisResultsAnalysis")
		Me.TextBoxAnalysisResultsAnalysis.Name = "TextBoxAnalysisResultsAnalysis"
		'
		'LabelAnalysisResultsDescription
		'
		resources.ApplyResources(Me.LabelAnalysisResultsDescription, "LabelAnalysisResultsDescription")
		Me.LabelAnalysisResultsDescription.Name = "LabelAnalysisResultsDescription"
		'
		'TextBoxAnalysisResultsDescription
		'
		Me.TextBoxAnalysisResultsDescription.ForeColor = System.Drawing.SystemColors.GrayText
		resources.ApplyResources(Me.TextBoxAnalysisResultsDescription, "TextBoxAnalysisResultsDescription")
		Me.TextBoxAnalysisResultsDescription.Name = "TextBoxAnalysisResultsDescription"
		'
		'LabelAnalysisResultsModel
		'
		resources.ApplyResources(Me.LabelAnalysisResultsModel, "LabelAnalysisResultsModel")
		Me.LabelAnalysisResultsModel.Name = "LabelAnalysisResultsModel"
		'
		'TextBoxAnalysisResultsModel
		'
		resources.ApplyResources(Me.TextBoxAnalysisResultsModel, "TextBoxAnalysisResultsModel")
		Me.TextBoxAnalysisResultsModel.Name = "TextBoxAnalysisResultsModel"
		'
		'LinkLabelAbout
		'
		resources.ApplyResources(Me.LinkLabelAbout, "LinkLabelAbout")
		Me.LinkLabelAbout.Name = "LinkLabelAbout"
		Me.LinkLabelAbout.TabStop = True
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
		'cmdOK
		'
		resources.ApplyResources(Me.cmdOK, "cmdOK")
		Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.cmdOK.Name = "cmdOK"
		'
		'CheckBoxAnalysisResults
		'
		resources.ApplyResources(Me.CheckBoxAnalysisResults, "CheckBoxAnalysisResults")
		Me.CheckBoxAnalysisResults.Name = "CheckBoxAnalysisResults"
		'
		'CheckBoxRequiredReinforcement
		'
		resources.ApplyResources(Me.CheckBoxRequiredReinforcement, "CheckBoxRequiredReinforcement")
		Me.CheckBoxRequiredReinforcement.Name = "CheckBoxRequiredReinforcement"
		'
		'GroupBoxRequiredReinforcement
		'
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.LabelRequiredReinforcementAnalysis)
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.TextBoxRequiredReinforcementAnalysis)
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.LabelRequiredReinforcementDescription)
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.TextBoxRequiredReinforcementDescription)
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.LabelRequiredReinforcementModel)
		Me.GroupBoxRequiredReinforcement.Controls.Add(Me.TextBoxRequiredReinforcementModel)
		resources.ApplyResources(Me.GroupBoxRequiredReinforcement, "GroupBoxRequiredReinforcement")
		Me.GroupBoxRequiredReinforcement.Name = "GroupBoxRequiredReinforcement"
		Me.GroupBoxRequiredReinforcement.TabStop = False
		'
		'LabelRequiredReinforcementAnalysis
		'
		resources.ApplyResources(Me.LabelRequiredReinforcementAnalysis, "LabelRequiredReinforcementAnalysis")
		Me.LabelRequiredReinforcementAnalysis.Name = "LabelRequiredReinforcementAnalysis"
		'
		'TextBoxRequiredReinforcementAnalysis
		'
		resources.ApplyResources(Me.TextBoxRequiredReinforcementAnalysis, "TextBoxRequiredReinforcementAnalysis")
		Me.TextBoxRequiredReinforcementAnalysis.Name = "TextBoxRequiredReinforcementAnalysis"
		'
		'LabelRequiredReinforcementDescription
		'
		resources.ApplyResources(Me.LabelRequiredReinforcementDescription, "LabelRequiredReinforcementDescription")
		Me.LabelRequiredReinforcementDescription.Name = "LabelRequiredReinforcementDescription"
		'
		'TextBoxRequiredReinforcementDescription
		'
		Me.TextBoxRequiredReinforcementDescription.ForeColor = System.Drawing.SystemColors.GrayText
		resources.ApplyResources(Me.TextBoxRequiredReinforcementDescription, "TextBoxRequiredReinforcementDescription")
		Me.TextBoxRequiredReinforcementDescription.Name = "TextBoxRequiredReinforcementDescription"
		'
		'LabelRequiredReinforcementModel
		'
		resources.ApplyResources(Me.LabelRequiredReinforcementModel, "LabelRequiredReinforcementModel")
		Me.LabelRequiredReinforcementModel.Name = "LabelRequiredReinforcementModel"
		'
		'TextBoxRequiredReinforcementModel
		'
		resources.ApplyResources(Me.TextBoxRequiredReinforcementModel, "TextBoxRequiredReinforcementModel")
		Me.TextBoxRequiredReinforcementModel.Name = "TextBoxRequiredReinforcementModel"
		'
		'UpdateResults
		'
		resources.ApplyResources(Me, "$this")
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.cmdCancel
		Me.Controls.Add(Me.CheckBoxRequiredReinforcement)
		Me.Controls.Add(Me.GroupBoxRequiredReinforcement)
		Me.Controls.Add(Me.CheckBoxAnalysisResults)
		Me.Controls.Add(Me.GroupBoxAnalysisResults)
		Me.Controls.Add(Me.LinkLabelAbout)
		Me.Controls.Add(Me.LinkLabelHelp)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Name = "UpdateResults"
		Me.ShowInTaskbar = False
		Me.GroupBoxAnalysisResults.ResumeLayout(False)
		Me.GroupBoxAnalysisResults.PerformLayout()
		Me.GroupBoxRequiredReinforcement.ResumeLayout(False)
		Me.GroupBoxRequiredReinforcement.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents GroupBoxAnalysisResults As System.Windows.Forms.GroupBox
	Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
	Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents TextBoxAnalysisResultsModel As System.Windows.Forms.TextBox
	Friend WithEvents CheckBoxAnalysisResults As System.Windows.Forms.CheckBox
	Friend WithEvents LabelAnalysisResultsDescription As System.Windows.Forms.Label
	Friend WithEvents TextBoxAnalysisResultsDescription As System.Windows.Forms.TextBox
	Friend WithEvents LabelAnalysisResultsModel As System.Windows.Forms.Label
	Friend WithEvents CheckBoxRequiredReinforcement As System.Windows.Forms.CheckBox
	Friend WithEvents GroupBoxRequiredReinforcement As System.Windows.Forms.GroupBox
	Friend WithEvents LabelRequiredReinforcementDescription As System.Windows.Forms.Label
	Friend WithEvents TextBoxRequiredReinforcementDescription As System.Windows.Forms.TextBox
	Friend WithEvents LabelRequiredReinforcementModel As System.Windows.Forms.Label
	Friend WithEvents TextBoxRequiredReinforcementModel As System.Windows.Forms.TextBox
    Friend WithEvents LabelAnalysisResultsAnalysis As Label
    Friend WithEvents TextBoxAnalysisResultsAnalysis As TextBox
    Friend WithEvents LabelRequiredReinforcementAnalysis As Label
    Friend WithEvents TextBoxRequiredReinforcementAnalysis As TextBox
#End Region
End Class
