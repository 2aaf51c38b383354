''' <summary>
''' Holds public counters of Revit items and writes each nonzero counter to TheLog. A singular or
''' plural resource message is chosen according to the count.
''' </summary>
Public Class clRevitStatistics
    Public nFamilySymbols As Integer = 0
    Public nFamilies As Integer = 0
    Public nFootings As Integer = 0
    Public nWallTypes As Integer = 0
    Public nFloorTypes As Integer = 0
    Public nMaterials As Integer = 0
    Public nLevels As Integer = 0
    Public nGrids As Integer = 0

    ''' <summary>
    ''' Counters are logged in this fixed order, and any still at zero produce no line.
    ''' </summary>
    Public Sub WriteToLog()

        WriteItemToLog(My.Resources.LOG_FAMILY_SYMBOLS, nFamilySymbols)
        WriteItemToLog(My.Resources.LOG_FAMILIES, nFamilies)
        WriteItemToLog(My.Resources.LOG_FOOTINGS, nFootings)
        WriteItemToLog(My.Resources.LOG_WALL_TYPES, nWallTypes)
        WriteItemToLog(My.Resources.LOG_FLOOR_TYPES, nFloorTypes)
        WriteItemToLog(My.Resources.LOG_MATERIALS, nMaterials)
        WriteItemToLog(My.Resources.LOG_LEVELS, nLevels)
        WriteItemToLog(My.Resources.LOG_GRIDS, nGrids)

    End Sub

    ''' <summary>
    ''' Counts above one use the plural format and exactly one uses the singular; zero or negative
    ''' counts are skipped. For example, nLevels = 3 logs the name, ": " and the plural message
    ''' filled with "3".
    ''' </summary>
    Private Sub WriteItemToLog(name As String, nItemInstances As Integer)
        If nItemInstances > 1 Then
            ' Str prefixes non-negative numbers with a space, which Trim removes before
            ' formatting.
            TheLog.AddInfo(name & ": " & String.Format(My.Resources.R2R_InstancesRegistered, Trim(Str(nItemInstances))))
        ElseIf nItemInstances > 0 Then
            TheLog.AddInfo(name & ": " & String.Format(My.Resources.R2R_InstanceRegistered, Trim(Str(nItemInstances))))
        End If
    End Sub
End Class
