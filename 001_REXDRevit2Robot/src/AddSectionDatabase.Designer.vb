<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AddSectionDatabase
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ListBoxUnknownSections As System.Windows.Forms.ListBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdApply As System.Windows.Forms.Button
    Friend WithEvents cmdMoveDown As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdMoveBottom As System.Windows.Forms.Button
    Friend WithEvents cmdDel As System.Windows.Forms.Button
    Friend WithEvents cmdMoveUp As System.Windows.Forms.Button
    Friend WithEvents cmdMoveTop As System.Windows.Forms.Button
    Friend WithEvents cmdExpand As System.Windows.Forms.Button
    Friend WithEvents ComboBoxDBAvailable As System.Windows.Forms.ComboBox
    Friend WithEvents TextBoxDBAvailable As System.Windows.Forms.TextBox
    Friend WithEvents cmdUndo As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents LinkLabelHelp As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelAbout As System.Windows.Forms.LinkLabel
    Friend WithEvents DataGridViewDBActive As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewDBActiveBackup As DataGridView
    Friend WithEvents ColumnDBName As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDBDesc As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDBNameBackup As DataGridViewTextBoxColumn
    Friend WithEvents ColumnDBDescBackup As DataGridViewTextBoxColumn

    <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddSectionDatabase))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmdExpand = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ListBoxUnknownSections = New System.Windows.Forms.ListBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdApply = New System.Windows.Forms.Button()
        Me.cmdMoveDown = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.TextBoxDBAvailable = New System.Windows.Forms.TextBox()
        Me.ComboBoxDBAvailable = New System.Windows.Forms.ComboBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.DataGridViewDBActive = New System.Windows.Forms.DataGridView()
        Me.ColumnDBName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDBDesc = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmdUndo = New System.Windows.Forms.Button()
        Me.cmdMoveUp = New System.Windows.Forms.Button()
        Me.cmdMoveTop = New System.Windows.Forms.Button()
        Me.cmdDel = New System.Windows.Forms.Button()
        Me.cmdMoveBottom = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.LinkLabelHelp = New System.Windows.Forms.LinkLabel()
        Me.LinkLabelAbout = New System.Windows.Forms.LinkLabel()
        Me.DataGridViewDBActiveBackup = New System.Windows.Forms.DataGridView()
        Me.ColumnDBNameBackup = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDBDescBackup = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.DataGridViewDBActive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewDBActiveBackup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmdExpand)
        Me.GroupBox1.Controls.Add(Me.Label1)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'cmdExpand
        '
        resources.ApplyResources(Me.cmdExpand, "cmdExpand")
        Me.cmdExpand.Name = "cmdExpand"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'ListBoxUnknownSections
        '
        resources.ApplyResources(Me.ListBoxUnknownSections, "ListBoxUnknownSections")
        Me.ListBoxUnknownSections.Name = "ListBoxUnknownSections"
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.cmdCancel, "cmdCancel")
        Me.cmdCancel.Name = "cmdCancel"
        '
        'cmdApply
        '
        Me.cmdApply.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.cmdApply, "cmdApply")
        Me.cmdApply.Name = "cmdApply"
        '
        'cmdMoveDown
        '
        resources.ApplyResources(Me.cmdMoveDown, "cmdMoveDown")
        Me.cmdMoveDown.Name = "cmdMoveDown"
        Me.ToolTip1.SetToolTip(Me.cmdMoveDown, resources.GetString("cmdMoveDown.ToolTip"))
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ListBoxUnknownSections)
        resources.ApplyResources(Me.GroupBox2, "GroupBox2")
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.TabStop = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cmdAdd)
        Me.GroupBox3.Controls.Add(Me.TextBoxDBAvailable)
        Me.GroupBox3.Controls.Add(Me.ComboBoxDBAvailable)
        resources.ApplyResources(Me.GroupBox3, "GroupBox3")
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.TabStop = False
        '
        'cmdAdd
        '
        resources.ApplyResources(Me.cmdAdd, "cmdAdd")
        Me.cmdAdd.Name = "cmdAdd"
        '
        'TextBoxDBAvailable
        '
        resources.ApplyResources(Me.TextBoxDBAvailable, "TextBoxDBAvailable")
        Me.TextBoxDBAvailable.Name = "TextBoxDBAvailable"
        Me.TextBoxDBAvailable.ReadOnly = True
        '
        'ComboBoxDBAvailable
        '
        Me.ComboBoxDBAvailable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxDBAvailable.DropDownWidth = 250
        resources.ApplyResources(Me.ComboBoxDBAvailable, "ComboBoxDBAvailable")
        Me.ComboBoxDBAvailable.Name = "ComboBoxDBAvailable"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.DataGridViewDBActive)
        Me.GroupBox4.Controls.Add(Me.cmdUndo)
        Me.GroupBox4.Controls.Add(Me.cmdMoveUp)
        Me.GroupBox4.Controls.Add(Me.cmdMoveTop)
        Me.GroupBox4.Controls.Add(Me.cmdDel)
        Me.GroupBox4.Controls.Add(Me.cmdMoveBottom)
        Me.GroupBox4.Controls.Add(Me.cmdMoveDown)
        resources.ApplyResources(Me.GroupBox4, "GroupBox4")
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.TabStop = False
        '
        'DataGridViewDBActive
        '
        Me.DataGridViewDBActive.AllowUserToAddRows = False
        Me.DataGridViewDBActive.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewDBActive.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewDBActive.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewDBActive.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnDBName, Me.ColumnDBDesc})
        resources.ApplyResources(Me.DataGridViewDBActive, "DataGridViewDBActive")
        Me.DataGridViewDBActive.MultiSelect = False
        Me.DataGridViewDBActive.Name = "DataGridViewDBActive"
        Me.DataGridViewDBActive.ReadOnly = True
        Me.DataGridViewDBActive.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToDisplayedHeaders
        Me.DataGridViewDBActive.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ColumnDBName
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.ColumnDBName.DefaultCellStyle = DataGridViewCellStyle4
        resources.ApplyResources(Me.ColumnDBName, "ColumnDBName")
        Me.ColumnDBName.Name = "ColumnDBName"
        Me.ColumnDBName.ReadOnly = True
        Me.ColumnDBName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'ColumnDBDesc
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.ColumnDBDesc.DefaultCellStyle = DataGridViewCellStyle1
        resources.ApplyResources(Me.ColumnDBDesc, "ColumnDBDesc")
        Me.ColumnDBDesc.Name = "ColumnDBDesc"
        Me.ColumnDBDesc.ReadOnly = True
        Me.ColumnDBDesc.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'cmdUndo
        '
        resources.ApplyResources(Me.cmdUndo, "cmdUndo")
        Me.cmdUndo.Name = "cmdUndo"
        Me.ToolTip1.SetToolTip(Me.cmdUndo, resources.GetString("cmdUndo.ToolTip"))
        '
        'cmdMoveUp
        '
        resources.ApplyResources(Me.cmdMoveUp, "cmdMoveUp")
        Me.cmdMoveUp.Name = "cmdMoveUp"
        Me.ToolTip1.SetToolTip(Me.cmdMoveUp, resources.GetString("cmdMoveUp.ToolTip"))
        '
        'cmdMoveTop
        '
        resources.ApplyResources(Me.cmdMoveTop, "cmdMoveTop")
        Me.cmdMoveTop.Name = "cmdMoveTop"
        Me.ToolTip1.SetToolTip(Me.cmdMoveTop, resources.GetString("cmdMoveTop.ToolTip"))
        '
        'cmdDel
        '
        resources.ApplyResources(Me.cmdDel, "cmdDel")
        Me.cmdDel.Name = "cmdDel"
        Me.ToolTip1.SetToolTip(Me.cmdDel, resources.GetString("cmdDel.ToolTip"))
        '
        'cmdMoveBottom
        '
        resources.ApplyResources(Me.cmdMoveBottom, "cmdMoveBottom")
        Me.cmdMoveBottom.Name = "cmdMoveBottom"
        Me.ToolTip1.SetToolTip(Me.cmdMoveBottom, resources.GetString("cmdMoveBottom.ToolTip"))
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
        'DataGridViewDBActiveBackup
        '
        Me.DataGridViewDBActiveBackup.AllowUserToAddRows = False
        Me.DataGridViewDBActiveBackup.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewDBActiveBackup.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewDBActiveBackup.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewDBActiveBackup.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnDBNameBackup, Me.ColumnDBDescBackup})
        resources.ApplyResources(Me.DataGridViewDBActiveBackup, "DataGridViewDBActiveBackup")
        Me.DataGridViewDBActiveBackup.MultiSelect = False
        Me.DataGridViewDBActiveBackup.Name = "DataGridViewDBActiveBackup"
        Me.DataGridViewDBActiveBackup.ReadOnly = True
        Me.DataGridViewDBActiveBackup.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ColumnDBNameBackup
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.ColumnDBNameBackup.DefaultCellStyle = DataGridViewCellStyle6
        resources.ApplyResources(Me.ColumnDBNameBackup, "ColumnDBNameBackup")
        Me.ColumnDBNameBackup.Name = "ColumnDBNameBackup"
        Me.ColumnDBNameBackup.ReadOnly = True
        '
        'ColumnDBDescBackup
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.ColumnDBDescBackup.DefaultCellStyle = DataGridViewCellStyle2
        resources.ApplyResources(Me.ColumnDBDescBackup, "ColumnDBDescBackup")
        Me.ColumnDBDescBackup.Name = "ColumnDBDescBackup"
        Me.ColumnDBDescBackup.ReadOnly = True
        '
        'AddSectionDatabase
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.DataGridViewDBActiveBackup)
        Me.Controls.Add(Me.LinkLabelAbout)
        Me.Controls.Add(Me.LinkLabelHelp)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdApply)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AddSectionDatabase"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.DataGridViewDBActive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridViewDBActiveBackup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
