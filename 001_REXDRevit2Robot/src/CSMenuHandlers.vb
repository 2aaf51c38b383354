' Rebuilds the changes grid's row filter and selection from right-click menu actions.
' ChangesSynchronizerDialog and DataGridView must both be assigned before any handler runs,
' because every handler reads them directly. The filter handlers share one sequence: FromGrid
' saves the grid into the dialog, isFiltered and cFilterId are set, and ToGrid redraws. Option
' Compare Text makes the string comparisons against the filter and select values case-insensitive.
Option Compare Text
Imports System.Windows.Forms
Imports REX.Feather.Forms
Imports REX.API_R_RST


Public Module CSMenuHandlers
    Public ChangesSynchronizerDialog As clChangesSynchronizerDialog
    Public DataGridView As DataGridView

    Public Sub CSMenuSelectAll()
        DataGridView.SelectAll()
    End Sub
    ''' <summary>
    ''' Keeps only the selected rows by collecting their RST IDs; FromGrid runs first so edits made
    ''' in the grid are not lost when ToGrid redraws it.
    ''' </summary>
    Public Sub CSMenuFilter2Selection()
        ChangesSynchronizerDialog.FromGrid()
        Dim NumberOfRows As Integer = DataGridView.RowCount
        ChangesSynchronizerDialog.isFiltered = True
        ChangesSynchronizerDialog.cFilterId.Clear()
        Dim RowsCounter As Integer
        Dim RowIDString As Integer
        For RowsCounter = 0 To NumberOfRows - 1
            If DataGridView.Rows(RowsCounter).Selected Then
                ' Val reads the leading number of the cell text and the Integer assignment rounds
                ' it, so "12" and "12 " both give 12, and text with no leading number gives 0.
                RowIDString = Val(DataGridView.Rows(RowsCounter).Cells("ColumnRSTID").Value)
                ChangesSynchronizerDialog.cFilterId.Add(RowIDString, CStr(RowIDString))
            End If
        Next RowsCounter
        ChangesSynchronizerDialog.ToGrid()
    End Sub


    ''' <summary>
    ''' Same sequence as the selection filter, but a row is kept when its cell in FilterColumnName
    ''' equals FilterColumnValue.
    ''' </summary>
    Public Sub CSMenuFilter2CellValue()
        ChangesSynchronizerDialog.FromGrid()
        Dim NumberOfRows As Integer = DataGridView.RowCount
        ChangesSynchronizerDialog.isFiltered = True
        ChangesSynchronizerDialog.cFilterId.Clear()
        Dim RowsCounter As Integer
        Dim RowIDString As Integer
        For RowsCounter = 0 To NumberOfRows - 1
            If DataGridView.Rows(RowsCounter).Cells(ChangesSynchronizerDialog.FilterColumnName).Value = ChangesSynchronizerDialog.FilterColumnValue Then
                RowIDString = Val(DataGridView.Rows(RowsCounter).Cells("ColumnRSTID").Value)
                ChangesSynchronizerDialog.cFilterId.Add(RowIDString, CStr(RowIDString))
            End If
        Next RowsCounter
        ChangesSynchronizerDialog.ToGrid()
    End Sub

    ''' <summary>
    ''' Touches only selection, so no FromGrid or ToGrid round trip is needed.
    ''' </summary>
    Public Sub CSMenuSelectAllWithSameCellValue()
        Dim NumberOfRows As Integer = DataGridView.RowCount
        Dim RowsCounter As Integer
        For RowsCounter = 0 To NumberOfRows - 1
            If DataGridView.Rows(RowsCounter).Cells(ChangesSynchronizerDialog.SelectColumnName).Value = ChangesSynchronizerDialog.SelectColumnValue Then
                DataGridView.Rows(RowsCounter).Selected = True
            Else
                ' Clearing the other rows leaves exactly the matching rows selected instead of
                ' adding to an earlier selection.
                DataGridView.Rows(RowsCounter).Selected = False
            End If
        Next RowsCounter
    End Sub
    Public Sub CSMenuFilterRemove()
        ChangesSynchronizerDialog.FromGrid()
        ChangesSynchronizerDialog.isFiltered = False
        ChangesSynchronizerDialog.cFilterId.Clear()
        ChangesSynchronizerDialog.ToGrid()
    End Sub
    Public Sub CSMenuSetChangeAction(ByVal action As clChangeItem.CMPActions)
        Dim NumberOfRows As Integer = DataGridView.RowCount
        Dim RowsCounter As Integer
        For RowsCounter = 0 To NumberOfRows - 1
            ' A row counts if the whole row is selected or just its action cell is, so picking
            ' cells in that one column is enough.
            If DataGridView.Rows(RowsCounter).Selected Or DataGridView.Rows(RowsCounter).Cells("ColumnCMPAction").Selected Then
                ' Writes the display text from ActionString, not the enum value itself.
                DataGridView.Rows(RowsCounter).Cells("ColumnCMPAction").Value = ChangesSynchronizerDialog.ActionString(action)
            End If
        Next RowsCounter
    End Sub

End Module
