''' <summary>
''' A dialog for editing the ordered list of active section databases in
''' TheRobotProjectPreferences.SectionsActive, adding entries picked from a combo box that
''' RobotSectionsDB fills. Each edit changes SectionsActive at once; FillActiveDatabases then
''' rebuilds the grid from that list, and SetSelectedGridRow picks a row and enables or disables the
''' edit buttons through MarkSelectedGridRow. On load, a second grid, DataGridViewDBActiveBackup, is
''' filled with the starting list, and Undo rebuilds SectionsActive from it. Apply and Cancel both
''' only hide the form, so SectionsActive keeps whatever edits were made.
''' </summary>
Public Class AddSectionDatabase
    ''' <summary>
    ''' Starts False, so the ExpandCollapse call during load takes the expanding branch and the form
    ''' opens at full width.
    ''' </summary>
    Public Expanded As Boolean = False
    ''' <summary>
    ''' Full form width, captured at load before any collapse and put back each time the form
    ''' expands.
    ''' </summary>
    Public OriginalWidth As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub cmdApply_Click(sender As Object, e As EventArgs) Handles cmdApply.Click

        Me.Hide()

    End Sub

    ''' <summary>
    ''' Cancel does not call RevertActiveDatabases, so edits already made stay in SectionsActive.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click

        Me.Hide()

    End Sub

    Private Sub cmdMoveTop_Click(sender As Object, e As EventArgs) Handles cmdMoveTop.Click

        Dim selRow As Integer

        selRow = GetSelectedGridRow()
        If selRow < 0 Then
            Exit Sub
        End If

        ' The row header holds the 1-based active-list index used by the RobotSectionsDB calls.
        ' The selection is only redrawn when the call reports a change.
        If RobotSectionsDB.SectionsDB_MoveTop(CInt(DataGridViewDBActive.Rows(selRow).HeaderCell.Value)) Then
            FillActiveDatabases(DataGridViewDBActive)
            ' The entry just moved is now the first row, so row 0 is selected.
            SetSelectedGridRow(0)
        End If

    End Sub

    Private Sub cmdMoveUp_Click(sender As Object, e As EventArgs) Handles cmdMoveUp.Click

        Dim selRow As Integer

        selRow = GetSelectedGridRow()
        If selRow < 0 Then
            Exit Sub
        End If

        If RobotSectionsDB.SectionsDB_MoveUp(CInt(DataGridViewDBActive.Rows(selRow).HeaderCell.Value)) Then
            FillActiveDatabases(DataGridViewDBActive)
            ' The selection follows the moved entry; if selRow were 0 the result is -1, which
            ' clears the selection and disables the buttons.
            SetSelectedGridRow(selRow - 1)
        End If

    End Sub

    Private Sub cmdMoveDown_Click(sender As Object, e As EventArgs) Handles cmdMoveDown.Click

        Dim selRow As Integer

        selRow = GetSelectedGridRow()
        If selRow < 0 Then
            Exit Sub
        End If

        If RobotSectionsDB.SectionsDB_MoveDown(CInt(DataGridViewDBActive.Rows(selRow).HeaderCell.Value)) Then
            FillActiveDatabases(DataGridViewDBActive)
            ' The selection follows the moved entry one row down.
            SetSelectedGridRow(selRow + 1)
        End If

    End Sub

    Private Sub cmdMoveBottom_Click(sender As Object, e As EventArgs) Handles cmdMoveBottom.Click

        Dim selRow As Integer

        selRow = GetSelectedGridRow()
        If selRow < 0 Then
            Exit Sub
        End If

        If RobotSectionsDB.SectionsDB_MoveBottom(CInt(DataGridViewDBActive.Rows(selRow).HeaderCell.Value)) Then
            FillActiveDatabases(DataGridViewDBActive)
            SetSelectedGridRow(DataGridViewDBActive.Rows.Count - 1)
        End If

    End Sub

    Private Sub cmdDel_Click(sender As Object, e As EventArgs) Handles cmdDel.Click

        Dim selRow As Integer

        selRow = GetSelectedGridRow()
        If selRow < 0 Then
            Exit Sub
        End If

        ' With an empty active list there is nothing to remove.
        If TheRobotProjectPreferences.SectionsActive.Count > 0 Then
            ' The row header holds the 1-based active-list index, which stays valid even when
            ' FillActiveDatabases skips an entry.
            TheRobotProjectPreferences.SectionsActive.Remove(CInt(DataGridViewDBActive.Rows(selRow).HeaderCell.Value))
            FillActiveDatabases(DataGridViewDBActive)
            ' Selects the same row position, or the one above when the last row was deleted: with
            ' 3 rows, deleting row 2 leaves 2 rows and selects row 1; deleting the only row
            ' selects -1, which disables the buttons.
            SetSelectedGridRow(DataGridViewDBActive.Rows.Count - 1)
            If selRow < DataGridViewDBActive.Rows.Count Then
                SetSelectedGridRow(selRow)
            Else
                SetSelectedGridRow(selRow - 1)
            End If
        End If

    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click

        Dim dbName As String
        Dim ndxDBActive As Integer
        Dim selRow As Integer

        dbName = ComboBoxDBAvailable.Text
        ' Find returns a 1-based index, and anything at or below 0 counts as not found; a name
        ' already active is not added again.
        ndxDBActive = TheRobotProjectPreferences.SectionsActive.Find(dbName)
        If ndxDBActive <= 0 Or TheRobotProjectPreferences.SectionsActive.Count = 0 Then
            TheRobotProjectPreferences.SectionsActive.Add(dbName)
            ndxDBActive = TheRobotProjectPreferences.SectionsActive.Find(dbName)
            ' A new entry is moved to the top unless it already sits at index 1, so after the
            ' refill it is at row 0.
            If ndxDBActive > 1 Then
                RobotSectionsDB.SectionsDB_MoveTop(ndxDBActive)
            End If
            FillActiveDatabases(DataGridViewDBActive)
            selRow = 0
            SetSelectedGridRow(selRow)
        End If

    End Sub

    Private Sub cmdExpand_Click(sender As Object, e As EventArgs) Handles cmdExpand.Click

        ExpandCollapse()

    End Sub

    Private Sub ComboBoxDBAvailable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxDBAvailable.SelectedIndexChanged

        Dim ndxDB As Integer
        Dim robSectionDB As RobotOM.RobotSectionDatabase
        Dim dbDscShort As String

        ' Only a name found in SectionsFound updates the text box; it shows FullName, plus
        ' Description in parentheses when the COM version supports descriptions.
        ndxDB = TheRobotProjectPreferences.SectionsFound.Find(ComboBoxDBAvailable.Text)
        If ndxDB > 0 Then
            dbDscShort = ""
            robSectionDB = TheRobotProjectPreferences.SectionsFound.GetDatabase(ndxDB)
            dbDscShort = robSectionDB.FullName
            If RobotCOMVersion.RM_IsCOMWithDatabaseDescription Then
                dbDscShort = dbDscShort & " (" & robSectionDB.Description & ")"
            End If
            TextBoxDBAvailable.Text = dbDscShort
        End If

    End Sub

    Private Sub AddSectionDatabase_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        DlgUtils.SetREXDlgIcon(Me)
        ' Width must be saved before ExpandCollapse, because the expanding branch restores
        ' OriginalWidth.
        BackupOriginalSize()
        ExpandCollapse()
        FillAvailableDatabases()
        FillActiveDatabases(DataGridViewDBActive)
        ' The backup grid is filled only here, so it keeps the list as it was when the dialog
        ' opened, for Undo.
        FillActiveDatabases(DataGridViewDBActiveBackup, True)
        SetSelectedGridRow(0)
        Me.TopMost = True

    End Sub

    ''' <summary>
    ''' Entries are removed from the last index down so the lower indices stay valid during removal;
    ''' names are then re-added in backup row order. Entries that GetDatabase could not resolve at
    ''' load have no backup row, so they are not restored.
    ''' </summary>
    Private Sub RevertActiveDatabases()

        Dim ndx As Integer
        Dim dbName As String

        For ndx = TheRobotProjectPreferences.SectionsActive.Count To 1 Step -1
            TheRobotProjectPreferences.SectionsActive.Remove(ndx)
        Next

        For ndx = 0 To DataGridViewDBActiveBackup.Rows.Count - 1
            dbName = CStr(DataGridViewDBActiveBackup.Rows(ndx).Cells("ColumnDBNameBackup").Value)
            TheRobotProjectPreferences.SectionsActive.Add(dbName)
        Next

    End Sub

    Private Sub BackupOriginalSize()

        OriginalWidth = Me.Width

    End Sub

    Private Sub RestoreOriginalSize()

        Me.Width = OriginalWidth

    End Sub

    ''' <summary>
    ''' The collapsed width is GroupBox2.Left plus the gap between cmdMoveUp and cmdMoveDown; for
    ''' example, Left 400, cmdMoveUp at 10 with width 30, and cmdMoveDown at 45 give 400 + 45 - 40 =
    ''' 405.
    ''' </summary>
    Private Sub ExpandCollapse()

        If (Expanded) Then

            GroupBox2.Visible = False
            Me.Width = GroupBox2.Left + cmdMoveDown.Left -
                       (cmdMoveUp.Left + cmdMoveUp.Width)
            cmdExpand.Text = My.Resources.R2R_ADBShow + " >>"
            Expanded = False

        Else

            GroupBox2.Visible = True
            RestoreOriginalSize()
            cmdExpand.Text = My.Resources.R2R_ADBHide + " <<"
            Expanded = True

        End If

    End Sub

    Private Sub FillAvailableDatabases()

        RobotSectionsDB.SectionsDB_FillAvailableDBList(ComboBoxDBAvailable)
        ' Setting the index raises SelectedIndexChanged, which fills TextBoxDBAvailable for the
        ' first entry.
        ComboBoxDBAvailable.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Rebuilds a grid from SectionsActive, writing to the Backup-named columns when isBackup is
    ''' True and to the normal columns otherwise.
    ''' </summary>
    Private Sub FillActiveDatabases(ByRef grid As DataGridView, Optional isBackup As Boolean = False)

        Dim ndx As Integer
        Dim ndxout As Integer
        Dim numDB As Integer
        Dim robSectionDB As RobotOM.RobotSectionDatabase
        Dim dbDscShort As String

        numDB = TheRobotProjectPreferences.SectionsActive.Count

        If Not isBackup Then
            grid.Columns("ColumnDBName").HeaderText = My.Resources.R2R_ADBDatabase
            grid.Columns("ColumnDBDesc").HeaderText = My.Resources.R2R_ADBDatabaseDsc
        Else
            grid.Columns("ColumnDBNameBackup").HeaderText = My.Resources.R2R_ADBDatabase
            grid.Columns("ColumnDBDescBackup").HeaderText = My.Resources.R2R_ADBDatabaseDsc
        End If
        grid.Rows.Clear()
        For ndx = 1 To numDB
            robSectionDB = TheRobotProjectPreferences.SectionsActive.GetDatabase(ndx)
            dbDscShort = ""
            ' Entries whose GetDatabase returns Nothing get no row, so row positions and list
            ' indices can differ.
            If Not robSectionDB Is Nothing Then
                dbDscShort = dbDscShort & robSectionDB.FullName
                If RobotCOMVersion.RM_IsCOMWithDatabaseDescription Then
                    dbDscShort = dbDscShort & " (" & robSectionDB.Description & ")"
                End If
                ndxout = grid.Rows.Add()
                ' The header keeps the 1-based list index as text; if entry 2 is missing, rows 0
                ' and 1 carry headers "1" and "3", and the move and delete handlers use this
                ' header.
                grid.Rows(ndxout).HeaderCell.Value = Trim(Str(ndx))
                If Not isBackup Then
                    grid.Rows(ndxout).Cells("ColumnDBName").Value = robSectionDB.Name
                    grid.Rows(ndxout).Cells("ColumnDBDesc").Value = dbDscShort
                Else
                    grid.Rows(ndxout).Cells("ColumnDBNameBackup").Value = robSectionDB.Name
                    grid.Rows(ndxout).Cells("ColumnDBDescBackup").Value = dbDscShort
                End If

            End If
        Next
        ' The first row is selected after every refill; ReadOnly and FullRowSelect are set again
        ' on each call.
        If grid.Rows.Count > 0 Then
            grid.Rows(0).Selected = True
        End If
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect


    End Sub

    ''' <summary>
    ''' Returns -1 unless exactly one row is selected.
    ''' </summary>
    Private Function GetSelectedGridRow() As Integer

        Dim ndx As Integer
        Dim selRow As Integer

        selRow = -1
        If DataGridViewDBActive.SelectedRows.Count() = 1 Then
            ndx = 0
            selRow = DataGridViewDBActive.SelectedRows(ndx).Index
        End If

        GetSelectedGridRow = selRow

    End Function

    Private Sub SetSelectedGridRow(ByVal row As Integer)

        Dim grid As DataGridView
        Dim numRows As Integer


        grid = DataGridViewDBActive
        numRows = grid.Rows.Count
        ' Clearing first means a row outside 0 to numRows-1 leaves nothing selected; the button
        ' state is still updated from the requested row.
        grid.ClearSelection()
        If row >= 0 And row < numRows Then
            grid.CurrentCell = Nothing
            grid.Rows(row).Selected = True
        End If
        MarkSelectedGridRow(row)

    End Sub

    Private Sub MarkSelectedGridRow(ByVal row As Integer)

        ' All five edit buttons are switched together; being on the first or last row does not
        ' disable the move buttons.
        If DataGridViewDBActive.Rows.Count <= 0 Or row < 0 Then
            cmdDel.Enabled = False
            cmdMoveBottom.Enabled = False
            cmdMoveUp.Enabled = False
            cmdMoveDown.Enabled = False
            cmdMoveTop.Enabled = False
        Else
            cmdDel.Enabled = True
            cmdMoveBottom.Enabled = True
            cmdMoveUp.Enabled = True
            cmdMoveDown.Enabled = True
            cmdMoveTop.Enabled = True
        End If

    End Sub

    Private Sub cmdUndo_Click(sender As Object, e As EventArgs) Handles cmdUndo.Click

        RevertActiveDatabases()
        FillActiveDatabases(DataGridViewDBActive)
        ' FillActiveDatabases has already selected row 0; reading it back makes the button state
        ' match.
        SetSelectedGridRow(GetSelectedGridRow())

    End Sub

    Private Sub LinkLabelHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked

        DlgUtils.InvokeHelp(1)

    End Sub

    Private Sub LinkLabelAbout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked

        DlgUtils.InvokeAbout(1)

    End Sub

    ''' <summary>
    ''' Selection changes raise RowStateChanged, so the buttons also follow rows the user clicks.
    ''' </summary>
    Private Sub DataGridViewDBActive_RowStateChanged(sender As Object, e As DataGridViewRowStateChangedEventArgs) Handles DataGridViewDBActive.RowStateChanged

        MarkSelectedGridRow(GetSelectedGridRow())

    End Sub

End Class
