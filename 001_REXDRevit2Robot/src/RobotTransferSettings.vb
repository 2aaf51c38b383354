''' <summary>
''' Chooses the transfer direction and holds the settings for each direction.
''' </summary>
Public Class RobotTransferSettings

    Public Shadows Enum EDirection

        ''' <summary>
        ''' drawing will be updated
        ''' </summary>
        Update = 0

        ''' <summary>
        ''' structural model will be send from Revit to Robot
        ''' </summary>
        Send = 1

        ''' <summary>
        ''' model together with analysis results will be send from Revit to Robot
        ''' </summary>
        SendWithResults = 2
    End Enum

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Send is the direction when nothing else is set.
    ''' </summary>
    Public Property Direction() As EDirection = EDirection.Send

    Public Property SendSettings() As RobotSendSettings = New RobotSendSettings

    Public Property UpdateSettings() As RobotUpdateSettings = New RobotUpdateSettings

    ''' <summary>
    ''' Stays Nothing until a file name is assigned.
    ''' </summary>
    Public Property SmxxFileName() As String = Nothing

End Class
