' Helpers for the Robot side of the Revit link: listing the active section databases with a
' suffix, bringing the Robot window to the front, and deciding whether analysis and reinforcement
' results get transferred. SetUpdateResults asks ResultsNoRevit which results exist. It then
' either runs the Robot-side results dialog or hands over to the Revit-side routines. Option
' Compare Text makes string comparisons such as the SJI check case-insensitive.
Option Compare Text

Imports SMX.RvtNewAM
Imports SMX.RvtNewAM.RvtMod

Module Revit2RobotRSAOnly
    Public TheRobotApplication As RobotOM.RobotApplication
    Public TheRobotStructure As RobotOM.RobotStructure
    Public topMostMessageBox As System.Windows.Forms.MessageBoxOptions = CType(&H40000, System.Windows.Forms.MessageBoxOptions)

    Public Function SectionsDBGetActiveDBList(pref As RobotOM.IRobotProjectPreferences) As List(Of String)
        Dim res As New List(Of String)
        Dim numActive As Integer = pref.SectionsActive.Count
        Dim str As String = ""
        ' The collection is 1-based. SJI becomes SJIJst, any other non-empty name X becomes XPro,
        ' and empty names are dropped.
        For i As Integer = 1 To numActive
            str = pref.SectionsActive.Get(i)
            If (str = "SJI") Then
                str += "Jst"
            ElseIf str <> "" Then
                str += "Pro"
            End If
            If (str <> "") Then
                res.Add(str)
            End If
        Next

        Return res
    End Function

    Public Function RobotNavigatorActivate() As Boolean
        ' Any error leaves the result False, so the caller falls back to activating the window by
        ' its caption.
        On Error Resume Next
        RobotNavigatorActivate = False
        If TheNavigatorApplication IsNot Nothing Then
            RobotNavigatorActivate = TheNavigatorApplication.Server.Activate("Robot")
        End If
    End Function

    Public Sub RobotAppActivate()
        On Error Resume Next
        Dim ActWin As Boolean = False
        ActWin = RobotNavigatorActivate()
        If Not ActWin Then
            ' Fallback when the navigator is absent or its activation fails; On Error Resume Next
            ' ignores a caption that matches no window.
            AppActivate(TheRobotApplication.Window.Caption)
        End If
    End Sub

    Public Function SetUpdateResults(Optional jurnalSupport As Boolean = True, Optional transferSettings As RobotTransferSettings = Nothing) As Boolean
        Dim res As Boolean
        Dim transferSettingsDefined As Boolean = False
        If (Not transferSettings Is Nothing) Then
            transferSettingsDefined = True
        End If

        Dim AnalysisResultsAvailable As Boolean = False
        Dim RequiredReinforcementAvailable As Boolean = False
        Call ResultsNoRevit.RES_ResultsAvailable(AnalysisResultsAvailable, RequiredReinforcementAvailable)
        If AnalysisResultsAvailable Or RequiredReinforcementAvailable Then
            ' Given settings select the Robot-side dialog; otherwise Revit-side code decides, with
            ' jurnalSupport passed through.
            If (transferSettingsDefined) Then
                res = RobotResultsDlgLauncher.DoResultsDialog(transferSettings, AnalysisResultsAvailable, RequiredReinforcementAvailable)
            Else
                res = SetUpdateResultsRevitWrapper(jurnalSupport, AnalysisResultsAvailable, RequiredReinforcementAvailable)
            End If
        Else
            ' With no results to send, sending is switched off and the call reports success, so
            ' the caller goes on without a dialog.
            If (transferSettingsDefined) Then
                SetNoUpdateResultsRobot(transferSettings)
            Else
                SetNoUpdateResultsRevitWrapper()
            End If
            res = True
        End If
        Return res
    End Function

    Private Sub SetNoUpdateResultsRobot(transferSettings As RobotTransferSettings)
        transferSettings.SendSettings.SendAnalysisResults = False
        transferSettings.SendSettings.SendRequiredReinforcement = False
    End Sub

    Public Sub SetNoUpdateResultsRevitWrapper()
        SetNoUpdateResultsRevit()
    End Sub

    Public Function SetUpdateResultsRevitWrapper(jurnalSupport As Boolean, AnalysisResultsAvailable As Boolean, RequiredReinforcementAvailable As Boolean) As Boolean
        Return SetUpdateResultsRevit(jurnalSupport, AnalysisResultsAvailable, RequiredReinforcementAvailable)
    End Function

End Module
