''' <summary>
''' Holds the options for a transfer: whether the whole model or only a selection is sent, and which
''' extra data (reinforcement, connections, analysis results, required reinforcement) is included.
''' Model, analysis and description strings accompany the two result kinds. By default the whole
''' model is sent, with both result kinds on.
''' </summary>
Public Class RobotSendSettings
    Enum ESendScope
        Whole
        Selection
    End Enum

    Public Property SendScope As ESendScope = ESendScope.Whole
    Public Property SelectModifiedElems As Boolean = False
    Public Property SendReinforcement As Boolean = False
    Public Property SendConnections As Boolean = False
    Public Property SendAnalysisResults As Boolean = True
    Public Property SendAnalysisResultsModel As String = ""
    Public Property SendAnalysisResultsAnalysis As String = ""
    Public Property SendAnalysisResultsDescription As String = ""
    Public Property SendRequiredReinforcement As Boolean = True
    Public Property SendRequiredReinforcementModel As String = ""
    Public Property SendRequiredReinforcementAnalysis As String = ""
    Public Property SendRequiredReinforcementDescription As String = ""
End Class
