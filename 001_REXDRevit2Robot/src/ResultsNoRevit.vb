' Reports result availability from the Robot structure and proposes result package names from
' resource strings.
Option Compare Text
Imports REX.Foundation
Imports REX.DRevit2Robot.Revit2Robot
Friend Module ResultsNoRevit
    ''' <summary>
    ''' One Available flag drives all three outputs, so both ByRef flags and the return value are
    ''' True together or False together. Both flags are cleared first, so stale caller values never
    ''' survive.
    ''' </summary>
    Public Function RES_ResultsAvailable(ByRef AnalysisResults As Boolean, ByRef RequiredReinforcement As Boolean) As Boolean

        Dim ThereAreResults As Boolean = False
        AnalysisResults = False
        RequiredReinforcement = False

        If Revit2RobotRSAOnly.TheRobotStructure.Results.Available = True Then
            ThereAreResults = True
            AnalysisResults = True
            RequiredReinforcement = True
        End If

        'if we have at least one result
        Return ThereAreResults

    End Function
    Public Function RES_ProposeAnalysisPackageModelName() As String
        Return RES_ProposePackageModelName(My.Resources.R2R_ResultsAnalysisModel)
    End Function

    Public Function RES_ProposeRequiredReinfPackageModelName() As String
        Return RES_ProposePackageModelName(My.Resources.R2R_ResultsRequiredReinforcementModel)
    End Function

    ''' <summary>
    ''' Returns the type unchanged unless it is empty or whitespace-only, in which case "" comes
    ''' back. Trim of Nothing also gives "", so Nothing yields "".
    ''' </summary>
    Public Function RES_ProposePackageAnalysisName(ByVal ResultsType As String) As String
        Dim sName As String = ""
        If Trim(ResultsType) <> "" Then sName &= ResultsType
        Return sName
    End Function

    Public Function RES_ProposeAnalysisPackageAnalysisName() As String
        Return RES_ProposePackageAnalysisName(My.Resources.R2R_ResultsAnalysisAnalysis)
    End Function

    Public Function RES_ProposeRequiredReinfPackageAnalysisName() As String
        Return RES_ProposePackageAnalysisName(My.Resources.R2R_ResultsRequiredReinforcementAnalysis)
    End Function
End Module
