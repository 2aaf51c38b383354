Option Compare Text

Imports Scripting
Imports System.Runtime.InteropServices
Module modFileUtl

    Private fso As FileSystemObject
    Private LibraryTxtFileNamesCache As clFileNamesCache    ' cache of library TXT file names from their folder (each txt name contains a random number for unqueness check)
    Private LibraryFileNamesCache As clFileNamesCache       ' cache of any library file names from their folder

    ''' <summary>
    ''' Every public entry calls FileUtl_Init first, so fso is created lazily on first use.
    ''' </summary>
    Function TheFileSystemObject() As FileSystemObject
        Call FileUtl_Init()
        TheFileSystemObject = fso
    End Function

    Public Function FileUtl_FileExists(ByRef PathName As String) As Boolean
        Call FileUtl_Init()
        FileUtl_FileExists = False
        If Not (fso Is Nothing) Then
            FileUtl_FileExists = fso.FileExists(PathName)
        End If
	End Function

	''' <summary>
	''' The result is built from the absolute path, so a relative input comes back absolute. Only
	''' the last extension is removed: "a.b.txt" gives "a.b".
	''' </summary>
	Public Function FileUtl_StripExtension(PathName As String) As String	
	' eliminates the extention from a pathname
        Call FileUtl_Init()

        Dim np As String

        Dim absPathName As String = fso.GetAbsolutePathName(PathName)

        Dim parentfolder As String = fso.GetParentFolderName(absPathName)
        Dim filename As String = fso.GetFileName(absPathName)
        Dim baseName As String = fso.GetBaseName(absPathName)
        Dim driveName As String = fso.GetDriveName(absPathName)
        Dim extensionName As String = fso.GetExtensionName(absPathName)

        np = parentfolder & "\" & baseName
        FileUtl_StripExtension = np

	End Function

	''' <summary>
	''' Searches depth-first, checking a folder's files before its subfolders, and returns the first
	''' match or "" if none is found. Option Compare Text makes the name match case-insensitive.
	''' With AllPaths the whole tree is walked to fill the caches, but the first path found is still
	''' returned.
	''' </summary>
	Public Function FileUtl_FindFilePath(ByRef PathName As String, ByRef FileName As String, Optional AllPaths As Boolean = False) As String
	' searches for the FileName file in the PathName folder and all subfolders
	' if the file is found, FileUtl_FindFilePath returns the file pathname.
		Call FileUtl_Init()
		Dim subFolder As Folder
		Dim folder As Folder
		Dim fil As File
		Dim path As String
		FileUtl_FindFilePath = ""
		If Not (fso Is Nothing) Then
			If fso.FolderExists(PathName) Then
				folder = fso.GetFolder(PathName)
				If Not (folder Is Nothing) Then
					For Each fil In folder.Files
						' Every file visited is registered. A search without AllPaths stops at the
						' first match, so the caches then hold only part of the tree.
						If Not LibraryFileNamesCache Is Nothing Then LibraryFileNamesCache.RegisterFileName(PathName, fil.Name)
						If (Not LibraryTxtFileNamesCache Is Nothing) AndAlso UCase(Right(fil.Name, 4)) = ".TXT" Then
							' Add the fil.Name to the cache
							LibraryTxtFileNamesCache.RegisterFileName(PathName, fil.Name)
						End If
						If fil.Name = FileName Then
							path = PathName & "\" & FileName
							If FileUtl_FindFilePath = "" Then
								FileUtl_FindFilePath = path
							End If
							If Not AllPaths Then Exit Function
						End If
                        ' Stops once the cache reports its limit, but only with AllPaths, since
                        ' without it the walk ends at the first match anyway.
                        If AllPaths AndAlso LibraryFileNamesCache IsNot Nothing AndAlso LibraryFileNamesCache.CacheFileLimitExceeded Then
                            ' Skip Searching for files
                            Exit Function
                        End If

                    Next fil
					For Each subFolder In folder.SubFolders
						path = FileUtl_FindFilePath(subFolder.Path, FileName, AllPaths)
						' A nested call that hit the limit has already returned, so this check
						' also makes every parent level stop.
						If AllPaths Then ' Check to see if we are hit the limit no number of files in the cache
						If Not LibraryFileNamesCache Is Nothing Then
							If LibraryFileNamesCache.CacheFileLimitExceeded Then
								If FileUtl_FindFilePath = "" Then FileUtl_FindFilePath = path
								'Skip Searching for files
								Exit Function
							End If
						End If
						End If
						' Keeps the first path found. Matches found later in other subfolders do
						' not replace it.
						If FileUtl_FindFilePath = "" Then
							FileUtl_FindFilePath = path
						End If
						If (Not AllPaths) AndAlso Len(FileUtl_FindFilePath) > 0 Then
							Exit Function
						End If
					Next
				End If
			End If
		End If
	End Function

    Public Sub FileUtl_Init()
        If fso Is Nothing Then
            fso = CreateObject("Scripting.FileSystemObject", "")
        End If
    End Sub

    ''' <summary>
    ''' Both caches are module-level and are used by all later searches. Passing Nothing for either
    ''' one turns off registration into it.
    ''' </summary>
    Public Sub SetLibraryFileNamesCaches(ByRef NewLibraryFileNamesCache As clFileNamesCache,
                                         ByRef NewLibraryTxtFileNamesCache As clFileNamesCache)
        LibraryFileNamesCache = NewLibraryFileNamesCache
        LibraryTxtFileNamesCache = NewLibraryTxtFileNamesCache
    End Sub

End Module
