''' <summary>
''' Holds the options for updating a Revit model and keeps them in the same two stores as
''' clSendOptions: project parameters when UseRevitParams is set, otherwise Shared fields common to
''' all instances. Booleans are read back as integers, where any nonzero value means True.
''' FromJournal acts only in parameter mode and ends by writing the replayed values through
''' ToParams.
''' </summary>
Public Class clUpdateOptions
    Inherits clOptions

    Public Selection As clUpdateOptions.SelectionEnum
    Public ShowModified As Boolean
    Public Reactions As Boolean
    Public TheoreticalReinforcement As Boolean

    Public Enum SelectionEnum
        EntireProject
        CurrentRobotSelection
        CurrentRevitSelection
    End Enum

    Public Const MyName = "UpdateOptions"
    Public Const SelectionParamName = "UOptSelection"
    Public Const ShowModifiedParamName = "UOptShowModified"
    Public Const ReactionsParamName = "UOptReactions"
    Public Const TheoreticalReinforcementParamName = "UOptTheoreticalReinforcement"

    ''' <summary>
    ''' The initial value is 0, which is EntireProject in this enum too. These untyped Shared fields
    ''' are assigned back in FromParams with implicit conversion.
    ''' </summary>
    Private Shared SharedSelection = clSendOptions.SelectionEnum.EntireProject
    Private Shared SharedShowModified = True
    Private Shared SharedReactions = False
    Private Shared SharedTheoreticalReinforcement = False

    Public Sub FromParams()
        If UseRevitParams Then
            Selection = CType(GetIntegerParam(SelectionParamName, SelectionEnum.EntireProject), SelectionEnum)
            ' The default -1 reads as True, so ShowModified is on unless a stored 0 turns it off.
            ' Reactions and TheoreticalReinforcement default to 0, which means off.
            ShowModified = (GetIntegerParam(ShowModifiedParamName, -1) <> 0)
            Reactions = (GetIntegerParam(ReactionsParamName, 0) <> 0)
            TheoreticalReinforcement = (GetIntegerParam(TheoreticalReinforcementParamName, 0) <> 0)
        Else
            Selection = SharedSelection
            ShowModified = SharedShowModified
            Reactions = SharedReactions
            TheoreticalReinforcement = CType(SharedTheoreticalReinforcement, Boolean)
        End If
    End Sub

    Public Sub ToParams()
        If UseRevitParams Then
            ' This runs before any value is written. The Booleans go to SetParam as Booleans,
            ' while FromParams reads them back as integers.
            ProjectInfo.SetUpdateOptionsInProjectInfoInstanceBindings()
            SetParam(SelectionParamName, CInt(Selection))
            SetParam(ShowModifiedParamName, ShowModified)
            SetParam(ReactionsParamName, Reactions)
            SetParam(TheoreticalReinforcementParamName, TheoreticalReinforcement)
        Else
            SharedSelection = Selection
            SharedShowModified = ShowModified
            SharedReactions = Reactions
            SharedTheoreticalReinforcement = TheoreticalReinforcement
        End If
    End Sub

    Public Sub FromJournal()
        If UseRevitParams Then
            Selection = CType(GetIntegerFromJournal(MyName, SelectionParamName, SelectionEnum.EntireProject), SelectionEnum)
            ' Uses the same nonzero rule and defaults as FromParams, so a journal without these
            ' entries gives ShowModified on and the other two options off.
            ShowModified = (GetIntegerFromJournal(MyName, ShowModifiedParamName, -1) <> 0)
            Reactions = (GetIntegerFromJournal(MyName, ReactionsParamName, 0) <> 0)
            TheoreticalReinforcement = (GetIntegerFromJournal(MyName, TheoreticalReinforcementParamName, 0) <> 0)
            ToParams()
        End If
    End Sub

    Public Sub ToJournal()
        If UseRevitParams Then
            ProjectInfo.SetUpdateOptionsInProjectInfoInstanceBindings()
            SetJournal(MyName, SelectionParamName, CInt(Selection))
            SetJournal(MyName, ShowModifiedParamName, ShowModified)
            SetJournal(MyName, ReactionsParamName, Reactions)
            SetJournal(MyName, TheoreticalReinforcementParamName, TheoreticalReinforcement)
        End If
    End Sub

End Class
