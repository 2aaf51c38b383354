''' <summary>
''' Update options: whole model or selection, an untyped self-weight case, and three update flags
''' that default to False.
''' </summary>
Public Class RobotUpdateSettings

    Public Shadows Enum EUpdateScope
        Whole = 0
        Selection = 1
    End Enum

    Public Property UpdateScope() As EUpdateScope = EUpdateScope.Whole

    Public Property SelfWeightCase() As Object = Nothing

    Public Property UpdateBackgrounds() As Boolean = False

    Public Property UpdateReinforcement() As Boolean = False

    Public Property UpdateConnections() As Boolean = False

End Class
