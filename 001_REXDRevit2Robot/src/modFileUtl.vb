' Gives the whole program one lazily created FileSystemObject, made on the first call and reused
' afterwards.
Imports Scripting

Module modFileUtl

    Public Function TheFileSystemObject() As IFileSystem
        Static fso As IFileSystem = Nothing

        If fso Is Nothing Then
            fso = New Scripting.FileSystemObject()
        End If

        Return fso
    End Function
End Module
