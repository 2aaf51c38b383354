''' <summary>
''' Shared string constants: an encryption password, the extensions for plain and encrypted model
''' files, and a confirmation text warning that embedded integration data will be removed.
''' </summary>
Public Class Consts
    Public Const smxEncryptionPassword = "SMX_PASSWORD_PLACEHOLDER"
    Public Const smxDecodedExtension = "smx"
    Public Const smxExtension = "smxx"
    Public Const smxEmbededSmxRemovalWarningHardcoded = "The current project contains information coming from a previous use of integration option." + vbCrLf + "You are about to remove this information from the model." + vbCrLf + "Are you sure you want to continue?"
End Class
