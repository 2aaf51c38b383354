''' <summary>
''' Holds the common transfer options and moves them between this object and one of three stores:
''' Revit project-information parameters, the Revit journal, or the shared fields below. FromParams
''' and ToParams choose the store from UseRevitParams, so when it is False the shared fields stand
''' in for the parameters within the running process. FromJournal reads all seven options and then
''' calls ToParams, so replaying a journal also refreshes the parameters. Boolean options are kept
''' as integers, and the name constants serve as keys in both the parameters and the journal entry
''' tagged MyName.
''' </summary>
Public Class clCommonOptions
  Inherits clOptions
  ''' <summary>
  ''' The enum is stored by its integer value (Model is 0), so reordering the members changes what
  ''' saved parameters and journals mean.
  ''' </summary>
  Public Enum TransferSubjectEnum
    [Model]
    ReinforcementProject
    ConnectionProject
  End Enum
  Public Reinforcement As Boolean
  Public Connections As Boolean
  Public TransferSubject As TransferSubjectEnum
  Public IsFileMode As Boolean
  Public IsTransferDirSend As Boolean
  Public SilentMode As Boolean
  Public SilentModeFileName As String = ""
  Public Const MyName As String = "CommonOptions"
  Public Const ReinforcementParamName As String = "UOptReinforcement"
  Public Const ConnectionsParamName As String = "UOptConnections"
  Public Const TransferSubjectParamName As String = "UOptTransferSubject"
  Public Const IsFileModeParamName As String = "UOptIsFileMode"
  Public Const IsTransferDirSendParamName As String = "UOptTransferDirSend"
  Public Const SilentModeParamName As String = "UOptSilentMode"
  Public Const SilentModeFileNameParamName As String = "UOptSilentModeFileName"

  ''' <summary>
  ''' These untyped shared fields are common to every instance and hold the options between ToParams
  ''' and FromParams when UseRevitParams is False. Their defaults match the defaults FromParams
  ''' passes, with transfer direction send on.
  ''' </summary>
  Private Shared SharedReinforcement = False
  Private Shared SharedConnections = False
  Private Shared SharedTransferSubject = TransferSubjectEnum.Model
  Private Shared SharedIsFileMode = False
  Private Shared SharedIsTransferDirSend = True
  Private Shared SharedSilentMode = False
  Private Shared SharedSilentModeFileName = ""

  Public Sub FromParams()
    If UseRevitParams Then
      ' Integer parameters convert implicitly: 0 gives False and any other value gives True. A
      ' parameter that Param cannot find yields the default given here.
      Me.Reinforcement = GetIntegerParam(ReinforcementParamName, 0)
      Me.Connections = GetIntegerParam(ConnectionsParamName, 0)
      Me.TransferSubject = GetIntegerParam(TransferSubjectParamName, 0)
      Me.IsFileMode = GetIntegerParam(IsFileModeParamName, 0)
      ' The default -1 converts to True, so transfer direction send stays on unless a stored
      ' parameter says otherwise.
      Me.IsTransferDirSend = GetIntegerParam(IsTransferDirSendParamName, -1)
      Me.SilentMode = GetIntegerParam(SilentModeParamName, 0)
      Me.SilentModeFileName = GetTextParam(SilentModeFileNameParamName, "")
    Else
      Me.Reinforcement = SharedReinforcement
      Me.Connections = SharedConnections
      Me.TransferSubject = SharedTransferSubject
      Me.IsFileMode = SharedIsFileMode
      Me.IsTransferDirSend = SharedIsTransferDirSend
      Me.SilentMode = SharedSilentMode
      Me.SilentModeFileName = SharedSilentModeFileName
    End If
  End Sub

  Public Sub ToParams()
    If UseRevitParams Then
      ' This runs before any SetParam. Each SetParam silently skips a parameter that Param cannot
      ' find or that is read-only.
      SetCommonOptionsInProjectInfoInstanceBindings()
      SetParam(ReinforcementParamName, Me.Reinforcement)
      SetParam(ConnectionsParamName, Me.Connections)
      SetParam(TransferSubjectParamName, CInt(Me.TransferSubject))
      SetParam(IsFileModeParamName, Me.IsFileMode)
      SetParam(IsTransferDirSendParamName, Me.IsTransferDirSend)
      SetParam(SilentModeParamName, Me.SilentMode)
      SetParam(SilentModeFileNameParamName, Me.SilentModeFileName)
    Else
      SharedReinforcement = Me.Reinforcement
      SharedConnections = Me.Connections
      SharedTransferSubject = Me.TransferSubject
      SharedIsFileMode = Me.IsFileMode
      SharedIsTransferDirSend = Me.IsTransferDirSend
      SharedSilentMode = Me.SilentMode
      SharedSilentModeFileName = Me.SilentModeFileName
    End If
  End Sub

  Public Sub FromJournal()
    If UseRevitParams Then
      Me.Reinforcement = GetIntegerFromJournal(MyName, ReinforcementParamName, 0)
      Me.Connections = GetIntegerFromJournal(MyName, ConnectionsParamName, 0)
      Me.TransferSubject = GetIntegerFromJournal(MyName, TransferSubjectParamName, 0)
      Me.IsFileMode = GetIntegerFromJournal(MyName, IsFileModeParamName, 0)
      Me.IsTransferDirSend = GetIntegerFromJournal(MyName, IsTransferDirSendParamName, -1)
      Me.SilentMode = GetIntegerFromJournal(MyName, SilentModeParamName, 0)
      Me.SilentModeFileName = GetTextFromJournal(MyName, SilentModeFileNameParamName, "")
      ' Pushes the values read from the journal into the parameters, so later FromParams calls see
      ' them.
      Me.ToParams()
    End If
  End Sub

  Public Sub ToJournal()
    If UseRevitParams Then
      ' Each SetJournal appends name|value to the MyName entry, so a repeated ToJournal adds
      ' duplicate names. Readers take the first match.
      SetCommonOptionsInProjectInfoInstanceBindings()
      SetJournal(MyName, ReinforcementParamName, Me.Reinforcement)
      SetJournal(MyName, ConnectionsParamName, Me.Connections)
      SetJournal(MyName, TransferSubjectParamName, CInt(Me.TransferSubject))
      SetJournal(MyName, IsFileModeParamName, Me.IsFileMode)
      SetJournal(MyName, IsTransferDirSendParamName, Me.IsTransferDirSend)
      SetJournal(MyName, SilentModeParamName, Me.SilentMode)
      SetJournal(MyName, SilentModeFileNameParamName, Me.SilentModeFileName)
    End If
  End Sub
End Class
