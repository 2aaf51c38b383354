' Records which folders each file name was seen in, up to a fixed number of distinct names.
' clCachedItems maps a file name to a Collection of folder paths keyed by the path itself, so a
' folder is stored once per name; clFileNamesCache splits full paths into folder and name with the
' shared FileSystemObject, counts every registration and adds nothing once Items.Count reaches
' CacheFileLimit, setting CacheFileLimitExceeded instead.
Imports Scripting

Friend Class clCachedItems
    Dim dict As Dictionary(Of String, Collection) = New Dictionary(Of String, Collection)

    Public Sub Add(filename As String, path As String)
        If dict.ContainsKey(filename) Then
            Dim paths As Collection = dict(filename)
            If Not paths Is Nothing Then
                ' Collection keys ignore case, so C:\A and c:\a count as one folder.
                If Not paths.Contains(path) Then
                    paths.Add(CObj(path), path)
                End If
            End If
        Else
            Dim paths As New Collection()
            paths.Add(CObj(path), path)
            dict.Add(filename, paths)
        End If
    End Sub

    Public ReadOnly Property Items() As Dictionary(Of String, Collection)
        Get
            Return dict
        End Get
    End Property

    Default Public ReadOnly Property Paths(filename As String) As Collection
        Get
            If dict.ContainsKey(filename) Then
                Return dict(filename)
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class

Friend Class clFileNamesCache

    Public CacheFileLimit As Integer = 6000
    Public TotalFilesRegistered As Integer = 0
    Public CachedFileItems As New clCachedItems()
    Public CachedPaths As New Collection()
    Public CacheFileLimitExceeded As Boolean = False

    Sub RegisterFileName(FilePath As String)
        Dim path As String = TheFileSystemObject.GetParentFolderName(TheFileSystemObject.GetAbsolutePathName(FilePath))
        Dim filename As String = TheFileSystemObject.GetFileName(FilePath)
        RegisterFileName(path, filename)
    End Sub

    Sub RegisterFileName(Path As String, FileName As String)
        TotalFilesRegistered += 1

        ' With the default limit of 6000, a new name arriving after 6000 names are cached is
        ' refused, and so are new folders for names already cached; TotalFilesRegistered still
        ' counts every call.
        If CachedFileItems.Items.Count < CacheFileLimit Then
            CachedFileItems.Add(FileName, Path)
        Else
            CacheFileLimitExceeded = True
        End If
    End Sub

    Sub RegisterPath(Path As String)
        ' Collection.Add throws when the same path key is already present.
        CachedPaths.Add(CObj(Path), Path)
    End Sub

End Class
