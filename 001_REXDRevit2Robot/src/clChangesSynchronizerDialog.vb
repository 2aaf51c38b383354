' Shows a set of change items in a grid split across three tabs by change range, and lets the user
' choose an action for each item. On load, the shared collector's dictionary is copied into
' dChangesCurrent, ranges and actions are assigned, and ToGrid fills the grid. FromGrid reads the
' action combo cells back into dChangesCurrent. OK copies dChangesCurrent back into the collector,
' while Cancel leaves the collector as it was. Switching tabs clears any filter and runs FromGrid
' then ToGrid. The form and grid are handed to CSMenuHandlers, which the filter and action
' routines reach through, together with the public filter fields below. Option Compare Text makes
' every string comparison here case-insensitive.
Option Compare Text
Imports System.ComponentModel

Public Class clChangesSynchronizerDialog
    ''' <summary>
    ''' Set by the first ToGrid call. After that the tab totals are kept and no longer recounted.
    ''' </summary>
    Public TabCountsCalculated As Boolean = False
    ''' <summary>
    ''' Only indices 1 to 3 are used, one per tab. Each counts every item of that range, whether or
    ''' not it is filtered out.
    ''' </summary>
    Public TabCounts(4) As Integer
    ''' <summary>
    ''' Working copy that all edits go to. It is keyed by the same integer that FromGrid reads from
    ''' the ColumnRSTID cell.
    ''' </summary>
    Public dChangesCurrent As New SortedDictionary(Of Integer, clChangeItem)
    Public isFiltered As Boolean
    ''' <summary>
    ''' When isFiltered is True, ToGrid shows only the IDs this collection contains. Contains
    ''' matches on the collection's keys.
    ''' </summary>
    Public cFilterId As New Collection
    ''' <summary>
    ''' Filled by SetFilter2CellParams. An empty name means the chosen cell was not in one of the
    ''' five filterable columns.
    ''' </summary>
    Public FilterColumnName As String = ""
    Public FilterColumnValue As String = ""
    Public SelectColumnName As String = ""
    Public SelectColumnValue As String = ""
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        'vrati se do Menuhandlers
        FromGrid()
        ' Keys that already exist in the collector only get CMPActionProposed, CMPAction and
        ' CMPRange overwritten. Any other field edited here is not written back.
        CopyChanges(dChangesCurrent, Revit2Robot.TheChangesColector.dChanges)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        'vrati se do Menuhandlers
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub ChangesSynchronizer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetREXDlgIcon(Me)
        '----
        CSMenuHandlers.ChangesSynchronizerDialog = Me
        CSMenuHandlers.DataGridView = Me.DataGridView1
        isFiltered = False
        cFilterId.Clear()
        dChangesCurrent.Clear()
        '---- copy to separate collection
        CopyChanges(Revit2Robot.TheChangesColector.dChanges, dChangesCurrent)
        ' Ranges must be assigned before ToGrid, because ToGrid uses CMPRange to put each item on
        ' a tab.
        Revit2Robot.TheChangesColector.AssignRangeTypesToItems(dChangesCurrent.Values)
        Revit2Robot.TheChangesColector.AssignActionsToItems(dChangesCurrent.Values)
        '---- izgled ekrana
        CSMenuHandlers.DataGridView.AllowUserToAddRows = False
        CSMenuHandlers.DataGridView.AllowUserToDeleteRows = False
        CSMenuHandlers.DataGridView.AutoResizeColumnHeadersHeight()
        CSMenuHandlers.DataGridView.RowHeadersWidthSizeMode =
            DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        '---- prenesi do ekrana
        ToGrid()
        '---- sort
        CSMenuHandlers.DataGridView.Columns("ColumnRSTType").SortMode =
            DataGridViewColumnSortMode.Automatic
        ' Sets the initial order. ToGrid later re-applies whatever sort column and direction are
        ' current at that time.
        CSMenuHandlers.DataGridView.Sort(CSMenuHandlers.DataGridView.Columns("ColumnRSTType"),
            ListSortDirection.Ascending)
    End Sub

    ''' <summary>
    ''' Maps a column index to one of five column names; any other column gives "". Used2Select
    ''' picks which name/value pair is written. When the name comes out empty, the old value is left
    ''' in place.
    ''' </summary>
    Private Sub SetFilter2CellParams(RowIndex As Integer, ColumnIndex As Integer, Optional Used2Select As Boolean = False)
        Dim curColName As String = ""
        'kolona
        If ColumnIndex = CSMenuHandlers.DataGridView.Columns.IndexOf(CSMenuHandlers.DataGridView.Columns("ColumnRSAStorey")) Then
            curColName = "ColumnRSAStorey"
        ElseIf ColumnIndex = CSMenuHandlers.DataGridView.Columns.IndexOf(CSMenuHandlers.DataGridView.Columns("ColumnRSTFamily")) Then
            curColName = "ColumnRSTFamily"
        ElseIf ColumnIndex = CSMenuHandlers.DataGridView.Columns.IndexOf(CSMenuHandlers.DataGridView.Columns("ColumnRSTType")) Then
            curColName = "ColumnRSTType"
        ElseIf ColumnIndex = CSMenuHandlers.DataGridView.Columns.IndexOf(CSMenuHandlers.DataGridView.Columns("ColumnCMPType")) Then
            curColName = "ColumnCMPType"
        ElseIf ColumnIndex = CSMenuHandlers.DataGridView.Columns.IndexOf(CSMenuHandlers.DataGridView.Columns("ColumnCMPAction")) Then
            curColName = "ColumnCMPAction"
        End If
        '---- sad rasporedi
        If Used2Select Then
            Me.SelectColumnName = curColName
            ' Only filterable columns record a value. The cell text is stored through ToString, so
            ' numbers are compared as text later.
            If Not Me.SelectColumnName = "" Then
                Me.SelectColumnValue = CSMenuHandlers.DataGridView.Rows(RowIndex).Cells(ColumnIndex).Value.ToString ' celija
            End If
        Else
            Me.FilterColumnName = curColName
            If Not Me.FilterColumnName = "" Then
                Me.FilterColumnValue = CSMenuHandlers.DataGridView.Rows(RowIndex).Cells(ColumnIndex).Value.ToString ' celija
            End If
        End If
    End Sub
    Private Sub DataGridView1_MouseUp(sender As Object, e As MouseEventArgs) Handles DataGridView1.MouseUp
        Dim info As DataGridView.HitTestInfo
        info = Me.DataGridView1.HitTest(e.X, e.Y)
        ' Only right-clicks act. A hit on a cell records both the filter pair and the select pair
        ' from that same cell.
        If e.Button = MouseButtons.Right Then
            If info.Type = DataGridViewHitTestType.Cell Then
                SetFilter2CellParams(info.RowIndex, info.ColumnIndex)
                If Not Me.FilterColumnName = "" Then
                End If
            End If
            Dim nSelected As Integer
            nSelected = CSMenuHandlers.DataGridView.SelectedRows.Count
            If Not nSelected = 0 Then
            End If
            If Not isFiltered Then
            End If
            If Not CSMenuHandlers.DataGridView.Rows.Count = 0 Then '------- grid ima neku liniju----------
                If info.Type = DataGridViewHitTestType.Cell Then
                    ' The select pair is recorded only when the grid has rows, unlike the filter
                    ' pair above.
                    SetFilter2CellParams(info.RowIndex, info.ColumnIndex, True)
                    If Not Me.SelectColumnName = "" Then
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the grid in two passes. The first walks dChangesCurrent in ascending key order,
    ''' counts ranges on the first call, and collects the keys that pass the filter and belong to
    ''' the selected tab. The second adds that many rows and fills them. Tab captions and sort order
    ''' are then refreshed.
    ''' </summary>
    Public Sub ToGrid()
        'tu prenosimo podatke iz dictionary u grid
        'i pravimo tabove
        Dim enumerator As SortedDictionary(Of Integer, clChangeItem).Enumerator
        Dim IDKey As Integer
        Dim ClientRow As Integer 'row in grid
        Dim dataItem As clChangeItem
        enumerator = Me.dChangesCurrent.GetEnumerator
        '------staviti u grid
        Dim bOK As Boolean
        'G1, brojanje
        If Not Me.TabCountsCalculated Then
            Me.TabCounts(1) = 0
            Me.TabCounts(2) = 0
            Me.TabCounts(3) = 0
        End If
        '
        CSMenuHandlers.DataGridView.Rows.Clear()
        Dim IDList As New List(Of Integer) '------- lista to sort
        ClientRow = 0
        Do While enumerator.MoveNext
            IDKey = enumerator.Current.Key
            bOK = True
            ' With a filter on, a key missing from cFilterId is skipped. It is still counted in
            ' TabCounts.
            If bOK AndAlso Me.isFiltered AndAlso Not Me.cFilterId.Contains(IDKey) Then
                bOK = False
            End If
            dataItem = enumerator.Current.Value
            Dim tabIndex As Integer = 0
            ' Example: an item with CMPMediumChange gets tabIndex 2. It is listed only while
            ' TabPage2 is selected. Any range other than big or medium goes to tab 3.
            Select Case dataItem.CMPRange
                Case clChangeItem.CMPRanges.CMPBigChange
                    tabIndex = 1
                Case clChangeItem.CMPRanges.CMPMediumChange
                    tabIndex = 2
                Case Else
                    tabIndex = 3
            End Select
            If Not Me.TabCountsCalculated Then
                Me.TabCounts(tabIndex) += 1
            End If
            '  tabstop
            If bOK Then
                ' Tabs are compared by Name. If the selected tab is none of the three pages, bOK
                ' is left as it is.
                If (Me.TabControl1.SelectedTab.Name = Me.TabPage1.Name And Not tabIndex = 1) Then
                    bOK = False
                ElseIf (Me.TabControl1.SelectedTab.Name = Me.TabPage2.Name And Not tabIndex = 2) Then
                    bOK = False
                ElseIf (Me.TabControl1.SelectedTab.Name = Me.TabPage3.Name And Not tabIndex = 3) Then
                    bOK = False
                End If
            End If
            If bOK Then
                ClientRow += 1
                ' IDList keeps dictionary key order, which becomes the row order before
                ' re-sorting.
                IDList.Add(IDKey)
            End If
        Loop
        ' On the first call, if the current tab has no rows, the selection moves to index 1 when
        ' tab-2 items exist, otherwise to index 2. That change raises SelectedIndexChanged, which
        ' rebuilds the grid, so Exit Sub avoids filling twice. Example: counts 0, 3 and 5 move to
        ' index 1.
        If Not Me.TabCountsCalculated Then
            '---inicijalno, select
            Me.TabCountsCalculated = True
            If IDList.Count = 0 Then
                If Me.TabCounts(2) > 0 Then
                    Me.TabControl1.SelectedIndex = 1
                    Exit Sub
                ElseIf Me.TabCounts(3) > 0 Then
                    Me.TabControl1.SelectedIndex = 2
                    Exit Sub
                End If
            End If
        End If
        '====== sad popuni grid
        If IDList.Count > 0 Then
            ' Adds all rows in one call, then fills them by position in IDList order.
            CSMenuHandlers.DataGridView.Rows.Add(IDList.Count)
            Dim IENum As List(Of Integer).Enumerator = IDList.GetEnumerator
            ClientRow = 0
            Do While IENum.MoveNext
                IDKey = IENum.Current
                dataItem = Me.dChangesCurrent(IDKey)
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSAID").Value = dataItem.RSAId
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSAStorey").Value = dataItem.RSAStorey
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTID").Value = dataItem.RSTId
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTFamily").Value = dataItem.RSTFamily
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTType").Value = dataItem.RSTType
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnCMPType").Value = CMPTypeToString(dataItem.CMPType)
                ' The range value is scaled by 1000, the same way as the epsilons that the
                ' captions label (mm). It is formatted to one decimal and stored as a Double so
                ' that it sorts as a number. Example: 0.01234 gives "12.3" and then 12.3.
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnCMPRangeValue").Value = CDbl(Trim(Format(dataItem.CMPRangeValue * 1000, "0.0")))
                SetActionCombo(CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnCMPAction"), dataItem)
                ' A grey background marks the seven data columns. The action combo column keeps
                ' its default look.
                Dim lightColor As Color = Color.FromArgb(224, 224, 224)
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSAID").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSAStorey").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTID").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTFamily").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnRSTType").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnCMPType").Style.BackColor = lightColor
                CSMenuHandlers.DataGridView.Rows(ClientRow).Cells("ColumnCMPRangeValue").Style.BackColor = lightColor
                ClientRow += 1
            Loop
        End If
        '=======
        Dim rowCount As Integer = CSMenuHandlers.DataGridView.Rows.Count
        '----- popuni tabstops
        Dim igrid, ibezgrid, imalobezgrida As String
        igrid = "" : ibezgrid = "" : imalobezgrida = ""
        ' The caption shows "shown/total" only when a filter hides some rows. Example: 10 items
        ' with 4 visible gives "4/10". Only the selected tab can get this prefix.
        If Me.TabControl1.SelectedTab.Name = Me.TabPage1.Name Then
            If Not Me.TabCounts(1) = rowCount Then
                igrid = Trim(rowCount.ToString) & "/"
            End If
        ElseIf Me.TabControl1.SelectedTab.Name = Me.TabPage2.Name Then
            If Not Me.TabCounts(2) = rowCount Then
                ibezgrid = Trim(rowCount.ToString) & "/"
            End If
        ElseIf Me.TabControl1.SelectedTab.Name = Me.TabPage3.Name Then
            If Not Me.TabCounts(3) = rowCount Then
                imalobezgrida = Trim(rowCount.ToString) & "/"
            End If
        End If
        ' Tab thresholds come from the collector's two epsilons, scaled by 1000 to one decimal.
        ' Tab 1 is above the first, tab 2 lies between them, and tab 3 is below the second.
        Me.TabPage1.Text = My.Resources.R2R_CSChangeRange & " - " & My.Resources.R2R_CSChangeRangeOver & " " & Trim(Format(Revit2Robot.TheChangesColector.RST_AMEpsilon * 1000, "0.0")) & " (mm)" &
            " - " & My.Resources.R2R_CSTabElements & " " & igrid & Trim(Me.TabCounts(1).ToString)
        Me.TabPage2.Text = My.Resources.R2R_CSChangeRange & ": " & Trim(Format(Revit2Robot.TheChangesColector.RST_AMEpsilon * 1000, "0.0")) & " .. " &
            Trim(Format(Revit2Robot.TheChangesColector.RSA_ModelGenerationEpsilon * 1000, "0.0")) & " (mm)" &
            " - " & My.Resources.R2R_CSTabElements & " " & ibezgrid & Trim(Me.TabCounts(2).ToString)
        Me.TabPage3.Text = My.Resources.R2R_CSChangeRange & " - " & My.Resources.R2R_CSChangeRangeBelow & " " & Trim(Format(Revit2Robot.TheChangesColector.RSA_ModelGenerationEpsilon * 1000, "0.0")) & " (mm)" &
            " - " & My.Resources.R2R_CSTabElements & " " & imalobezgrida & Trim(Me.TabCounts(3).ToString)


        ' The rows were just rebuilt, so the current sort column and direction are applied again
        ' to keep the order the user chose.
        Dim theColumn As DataGridViewColumn = CSMenuHandlers.DataGridView.SortedColumn
        If Not theColumn Is Nothing Then
            If CSMenuHandlers.DataGridView.SortOrder = SortOrder.Descending Then
                CSMenuHandlers.DataGridView.Sort(theColumn, ListSortDirection.Descending)
            Else
                CSMenuHandlers.DataGridView.Sort(theColumn, ListSortDirection.Ascending)
            End If
        End If
    End Sub
    ''' <summary>
    ''' For each row, looks up the item by the number in ColumnRSTID and sets its CMPAction from the
    ''' combo text. Val turns non-numeric text into 0. Rows whose ID is not a key are skipped.
    ''' </summary>
    Public Sub FromGrid()
        '------- prenesi podatke u Elements
        'nema editovanja tipa, familije ...
        Dim gridRow As Integer
        Dim IDKey As Integer
        Dim combo As DataGridViewComboBoxCell
        For gridRow = 0 To CSMenuHandlers.DataGridView.RowCount - 1
            IDKey = Val(CSMenuHandlers.DataGridView.Rows(gridRow).Cells("ColumnRSTID").Value)
            If dChangesCurrent.ContainsKey(IDKey) Then
                '-------akcija
                combo = CSMenuHandlers.DataGridView.Rows(gridRow).Cells("ColumnCMPAction")
                ' ActionEnum maps combo text back to the enum. Any text it does not recognise
                ' becomes CMPNone.
                dChangesCurrent(IDKey).CMPAction = ActionEnum(combo.Value)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Merges src into dest. Missing keys are added as clones. Existing keys only get the three
    ''' action and range fields overwritten, and keys found only in dest stay.
    ''' </summary>
    Private Sub CopyChanges(ByRef src As SortedDictionary(Of Integer, clChangeItem), ByRef dest As SortedDictionary(Of Integer, clChangeItem))
        Dim enumTp As SortedDictionary(Of Integer, clChangeItem).Enumerator
        Dim IDKey As Integer
        Dim srcChangeItem As clChangeItem
        enumTp = src.GetEnumerator
        Do While enumTp.MoveNext 'loop po tp
            IDKey = enumTp.Current.Key
            srcChangeItem = enumTp.Current.Value
            If Not dest.ContainsKey(IDKey) Then
                dest.Add(IDKey, srcChangeItem.Clone)
            Else
                dest(IDKey).CMPActionProposed = srcChangeItem.CMPActionProposed
                dest(IDKey).CMPAction = srcChangeItem.CMPAction
                dest(IDKey).CMPRange = srcChangeItem.CMPRange
            End If
        Loop
    End Sub
    '-----
    Public Function ActionString(action As clChangeItem.CMPActions) As String
        ' Turns an action into its resource text. A value not listed below returns "".
        Dim s As String = ""
        Select Case action
            Case clChangeItem.CMPActions.CMPNone
                s = My.Resources.R2R_ActionsNone
            Case clChangeItem.CMPActions.CMPAnalyticalModelChange
                s = My.Resources.R2R_ActionsAnalyticalModelChange
            Case clChangeItem.CMPActions.CMPPhysicalModelChange
                s = My.Resources.R2R_ActionsPhysicalModelChange
            Case clChangeItem.CMPActions.CMPInvalidChange
                s = My.Resources.R2R_ActionsInvalidChange
        End Select
        Return s
    End Function
    Public Function ActionEnum(actionString As String) As clChangeItem.CMPActions
        ' Reverses ActionString, and the comparison ignores case. Unmatched or empty text falls
        ' back to CMPNone. CMPInvalidChange is recognised even though the combo does not offer it.
        Dim action As clChangeItem.CMPActions = clChangeItem.CMPActions.CMPNone
        If actionString = My.Resources.R2R_ActionsAnalyticalModelChange Then
            action = clChangeItem.CMPActions.CMPAnalyticalModelChange
        ElseIf actionString = My.Resources.R2R_ActionsPhysicalModelChange Then
            action = clChangeItem.CMPActions.CMPPhysicalModelChange
        ElseIf actionString = My.Resources.R2R_ActionsInvalidChange Then
            action = clChangeItem.CMPActions.CMPInvalidChange
        End If
        Return action
    End Function
    Private Sub SetActionCombo(combo As DataGridViewComboBoxCell, changeItem As clChangeItem)
        ' popuni combo u celiji
        combo.Items.Clear()
        combo.Items.Add(ActionString(clChangeItem.CMPActions.CMPPhysicalModelChange))
        combo.Items.Add(ActionString(clChangeItem.CMPActions.CMPAnalyticalModelChange))
        combo.Items.Add(ActionString(clChangeItem.CMPActions.CMPNone))
        combo.Value = ActionString(changeItem.CMPAction)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles ButtonFilterRemove.Click
        ' Turns off the filter through the shared menu routine.
        CSMenuFilterRemove()

    End Sub

    Private Sub ButtonFilter_Click(sender As Object, e As EventArgs) Handles ButtonFilter.Click
        ' Filtering to the selection needs at least one selected row.
        If CSMenuHandlers.DataGridView.SelectedRows.Count > 0 Then
            CSMenuFilter2Selection()
        End If
    End Sub

    Private Sub ButtonFilterToCell_Click(sender As Object, e As EventArgs) Handles ButtonFilterToCell.Click
        ' Filtering to a cell value needs exactly one selected cell, and that cell must lie in a
        ' filterable column.
        If CSMenuHandlers.DataGridView.SelectedCells.Count = 1 Then
            SetFilter2CellParams(CSMenuHandlers.DataGridView.SelectedCells(0).RowIndex, CSMenuHandlers.DataGridView.SelectedCells(0).ColumnIndex)
            If Not Me.FilterColumnName = "" Then
                CSMenuFilter2CellValue() ' kolona
            End If
        End If

    End Sub

    Private Sub ButtonPhysicalChange_Click(sender As Object, e As EventArgs) Handles ButtonPhysicalChange.Click
        ' prebacujem u fizički
        Dim selectedAction As clChangeItem.CMPActions = clChangeItem.CMPActions.CMPPhysicalModelChange
        CSMenuSetChangeAction(selectedAction)
    End Sub

    Private Sub ButtonAnalyticalChange_Click(sender As Object, e As EventArgs) Handles ButtonAnalyticalChange.Click
        Dim selectedAction As clChangeItem.CMPActions = clChangeItem.CMPActions.CMPAnalyticalModelChange
        CSMenuSetChangeAction(selectedAction)
    End Sub

    Private Sub ButtonDontAcceptChange_Click(sender As Object, e As EventArgs) Handles ButtonDontAcceptChange.Click
        Dim selectedAction As clChangeItem.CMPActions = clChangeItem.CMPActions.CMPNone
        CSMenuSetChangeAction(selectedAction)
    End Sub
    Private Sub ButtonRSASelection_Click(sender As Object, e As EventArgs) Handles ButtonRSASelection.Click
        'selektuj u Robotu
        Dim selCurrent As RobotOM.RobotSelection
        ' If a selection object comes back, it is replaced with the RSA IDs of the selected rows.
        ' The IDs are joined with spaces, for example "12 15 ".
        selCurrent = Revit2RobotRSAOnly.TheRobotStructure.Selections.Get(CType(-2, RobotOM.IRobotObjectType))
        If Not selCurrent Is Nothing Then
            Dim theRange As Integer
            theRange = CSMenuHandlers.DataGridView.SelectedRows.Count
            Dim theAddress As String
            Dim s As String = ""
            Dim i As Integer
            For i = 0 To theRange - 1
                theAddress = Trim(CSMenuHandlers.DataGridView.SelectedRows.Item(i).Cells("ColumnRSAID").Value)
                s = s & theAddress & " "
            Next i
            selCurrent.FromText(s)
        End If
        ' The Robot application is activated and view 1 redrawn even when no selection was
        ' obtained.
        Revit2RobotRSAOnly.RobotAppActivate()
        CType(Revit2RobotRSAOnly.TheRobotApplication.Project.ViewMngr.GetView(1), RobotOM.IRobotView2).Redraw(0)

    End Sub
    Private Sub LinkLabelHelp_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelHelp.LinkClicked
        InvokeHelp(2)
    End Sub
    Private Sub LinkLabelAbout_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelAbout.LinkClicked
        InvokeAbout(2)
    End Sub

    Private Sub TabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabControl1.SelectedIndexChanged
        TabPageActivation()
    End Sub
    ''' <summary>
    ''' Clears the filter and saves the combo edits of the tab being left before the grid is rebuilt
    ''' for the new tab. Running ToGrid first would lose those edits.
    ''' </summary>
    Private Sub TabPageActivation()
        isFiltered = False
        cFilterId.Clear()
        FromGrid()
        ToGrid()
    End Sub
    ''' <summary>
    ''' Maps each change type to its resource text. Any type not listed returns "".
    ''' </summary>
    Private Function CMPTypeToString(CMPType As clChangeItem.CMPTypes) As String
        Select Case CMPType
            Case clChangeItem.CMPTypes.CMPBeamChanged : Return My.Resources.R2R_CMPBeamChanged
            Case clChangeItem.CMPTypes.CMPBeamLength : Return My.Resources.R2R_CMPBeamLength
            Case clChangeItem.CMPTypes.CMPBeamMoved : Return My.Resources.R2R_CMPBeamMoved
            Case clChangeItem.CMPTypes.CMPBeamOneEndMoved : Return My.Resources.R2R_CMPBeamOneEndMoved
            Case clChangeItem.CMPTypes.CMPBeamVerticalOffset : Return My.Resources.R2R_CMPBeamVerticalOffset
            Case clChangeItem.CMPTypes.CMPColumn2Slanted : Return My.Resources.R2R_CMPColumn2Slanted
            Case clChangeItem.CMPTypes.CMPColumnBottom : Return My.Resources.R2R_CMPColumnBottom
            Case clChangeItem.CMPTypes.CMPColumnBottomAndTop : Return My.Resources.R2R_CMPColumnBottomAndTop
            Case clChangeItem.CMPTypes.CMPColumnChanged : Return My.Resources.R2R_CMPColumnChanged
            Case clChangeItem.CMPTypes.CMPColumnMoved : Return My.Resources.R2R_CMPColumnMoved
            Case clChangeItem.CMPTypes.CMPColumnTop : Return My.Resources.R2R_CMPColumnTop
            Case clChangeItem.CMPTypes.CMPFloorChanged : Return My.Resources.R2R_CMPFloorChanged
            Case clChangeItem.CMPTypes.CMPFloorMoved : Return My.Resources.R2R_CMPFloorMoved
            Case clChangeItem.CMPTypes.CMPFloorMovedHorizontally : Return My.Resources.R2R_CMPFloorMovedHorizontally
            Case clChangeItem.CMPTypes.CMPFloorMovedVertically : Return My.Resources.R2R_CMPFloorMovedVertically
            Case clChangeItem.CMPTypes.CMPFloorOneEdge : Return My.Resources.R2R_CMPFloorOneEdge
            Case clChangeItem.CMPTypes.CMPFloorOneVertex : Return My.Resources.R2R_CMPFloorOneVertex
            Case clChangeItem.CMPTypes.CMPSlantedColumn2Vertical : Return My.Resources.R2R_CMPSlantedColumn2Vertical
            Case clChangeItem.CMPTypes.CMPSlantedColumnBottom : Return My.Resources.R2R_CMPSlantedColumnBottom
            Case clChangeItem.CMPTypes.CMPSlantedColumnBottomAndTop : Return My.Resources.R2R_CMPSlantedColumnBottomAndTop
            Case clChangeItem.CMPTypes.CMPSlantedColumnChanged : Return My.Resources.R2R_CMPSlantedColumnChanged
            Case clChangeItem.CMPTypes.CMPSlantedColumnMoved : Return My.Resources.R2R_CMPSlantedColumnMoved
            Case clChangeItem.CMPTypes.CMPSlantedColumnTop : Return My.Resources.R2R_CMPSlantedColumnTop
            Case clChangeItem.CMPTypes.CMPWallBottom : Return My.Resources.R2R_CMPWallBottom
            Case clChangeItem.CMPTypes.CMPWallBottomAndTop : Return My.Resources.R2R_CMPWallBottomAndTop
            Case clChangeItem.CMPTypes.CMPWallChanged : Return My.Resources.R2R_CMPWallChanged
            Case clChangeItem.CMPTypes.CMPWallMoved : Return My.Resources.R2R_CMPWallMoved
            Case clChangeItem.CMPTypes.CMPWallMovedHorizontally : Return My.Resources.R2R_CMPWallMovedHorizontally
            Case clChangeItem.CMPTypes.CMPWallMovedVertically : Return My.Resources.R2R_CMPWallMovedVertically
            Case clChangeItem.CMPTypes.CMPWallSides : Return My.Resources.R2R_CMPWallSides
            Case clChangeItem.CMPTypes.CMPWallTop : Return My.Resources.R2R_CMPWallTop
        End Select
        Return ""
    End Function

End Class
