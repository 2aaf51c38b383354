' Saves a copy of the Robot model beside the Revit project and later merges it back.
' UpdateLinkedRtdFile saves the analysis project and copies it to a new file name. It records that
' name in the project information under "RMLinkedFileName" and stores the current RUIDs.
' MergeLinkedRTDFile later reads that name, builds an old-to-new RUID map and merges the saved
' structure into the current one. Both do nothing when RM_COMVersion() is 20.0 or lower, and
' CanMergeLinkedRTDFile tests the same version, name and file conditions.
Option Compare Text

Imports REX.SteelConnection
Module RobotMerge

    Public Function CanMergeLinkedRTDFile() As Boolean
        CanMergeLinkedRTDFile = False
        If RM_COMVersion() > 20.0# Then CanMergeLinkedRTDFile = CanMergeLinkedRTDFile1()
    End Function

    ''' <summary>
    ''' True only when a linked name is stored and that file exists; an error from the existence
    ''' check leaves False.
    ''' </summary>
    Public Function CanMergeLinkedRTDFile1() As Boolean
        CanMergeLinkedRTDFile1 = False
        Dim sLinkedFilename As String
        Call RetrieveRobotProjectInfoItem("RMLinkedFileName", sLinkedFilename, TheRevitProjectInfoElement)
        If Trim(sLinkedFilename) <> "" Then
            On Error GoTo TraceError
            If TheFileSystemObject.FileExists(sLinkedFilename) Then CanMergeLinkedRTDFile1 = True
        End If
TraceError:
    End Function



    Public Sub MergeLinkedRTDFile()

        If RM_COMVersion() <= 20.0# Then Exit Sub
        Dim sLinkedFilename As String
        Call RetrieveRobotProjectInfoItem("RMLinkedFileName", sLinkedFilename, TheRevitProjectInfoElement)
        If Trim(sLinkedFilename) <> "" Then
            ' Any error in the lookup, the map or the merge jumps to TraceError, and the sub ends
            ' without a message.
            On Error GoTo TraceError
            If TheFileSystemObject.FileExists(sLinkedFilename) Then
                Dim Old2NewDict As New RobotOM.RobotNumbersDictionary
                ' The map is filled before the merge so that Merge receives the translations for
                ' stored bars, objects, load cases, combinations, loads, openings and curtain
                ' walls.
                Call BuildRUIDOld2NewMap(Old2NewDict)
                Dim MergeData As New RobotOM.RobotStructureMergeData
                MergeData.LoadStructure(sLinkedFilename)
                TheRobotStructure.Merge(MergeData, Old2NewDict)
                TheRobotParameters.RobotParametersReInit()
            End If
        End If

TraceError:

    End Sub
    Public Sub UpdateLinkedRtdFile()
        If RM_COMVersion() <= 20.0# Then Exit Sub
        Dim linked_file_path_name As String = GetLinkedFilePathName("rtd")

        ' The stored name is cleared first, so a Revit project with no path leaves no linked file
        ' recorded.
        StoreRobotProjectInfoItem("RMLinkedFileName", "", TheRevitProjectInfoElement)
        If Trim(linked_file_path_name) <> "" Then
            Dim main_file_path_name As String = TheRobotApplication.Project.FileName
            ' An unnamed analysis project is saved as GetMainRTDFilePathName; a project already at
            ' that name is saved in place.
            If Trim(main_file_path_name) = "" Then main_file_path_name = GetMainRTDFilePathName()
            If TheRobotApplication.Project.FileName = main_file_path_name Then
                TheRobotApplication.Project.Save()
            Else
                TheRobotApplication.Project.SaveAs(main_file_path_name)
            End If

            On Error Resume Next
            ' Errors from here on are skipped. Example: for "C:\P\House.rvt" the copy goes to
            ' "C:\P\House.rtd_", or to "House.rtd_1", "House.rtd_2" and so on if those names are
            ' taken.
            linked_file_path_name = linked_file_path_name & "_"
            Call FindNonExistingLinkedFilePathName(linked_file_path_name)

            If TheFileSystemObject.FileExists(linked_file_path_name) Then TheFileSystemObject.DeleteFile(linked_file_path_name, False)
            TheFileSystemObject.CopyFile(main_file_path_name, linked_file_path_name, True)

            StoreRobotProjectInfoItem("RMLinkedFileName", linked_file_path_name, TheRevitProjectInfoElement)

            StoreRobotObjRUIDs()
            StoreRobotUpdateOpeningRUIDs()
            StoreRobotUpdateCurtainWallRUIDs()
            StoreRobotUpdateLoadRUIDs()
            StoreRobotUpdateLoadElemRUIDs()
        End If

    End Sub

    ''' <summary>
    ''' The project's path with the extension Ext, for example "C:\P\House.rvt" gives
    ''' "C:\P\House.rtd"; "" for a project never saved.
    ''' </summary>
    Public Function GetLinkedFilePathName(ByVal Ext As String) As String
        GetLinkedFilePathName = ""
        Dim ProjectPath As String = TheRevitDocument.PathName
        If Trim(ProjectPath) <> "" Then GetLinkedFilePathName = IO.Path.ChangeExtension(ProjectPath, Ext)
    End Function

    ''' <summary>
    ''' The file the analysis project is saved to when it has none: the update file, else the linked
    ''' file name of the project.
    ''' </summary>
    Public Function GetMainRTDFilePathName() As String
        If Trim(TheFilePath) <> "" Then Return TheFilePath
        Return GetLinkedFilePathName("rtd")
    End Function

    ''' <summary>
    ''' Appends 1, 2, ... to the name until no file has it; a free name is kept as given.
    ''' </summary>
    Public Sub FindNonExistingLinkedFilePathName(ByRef PathName As String)
        Dim Candidate As String = PathName
        Dim i As Integer = 0
        While TheFileSystemObject.FileExists(Candidate)
            i += 1
            Candidate = PathName & Trim(Str(i))
        End While
        PathName = Candidate
    End Sub

    ''' <summary>
    ''' Bars, objects, load cases and combinations get new numbers from TheRUIDSynchronizer, while
    ''' loads, openings and curtain walls are mapped to 0.
    ''' </summary>
    Public Sub BuildRUIDOld2NewMap(ByVal Old2NewDict As RobotOM.RobotNumbersDictionary)

        BuildWithSynchronizer(TheBarRUIDs, Old2NewDict)
        BuildWithSynchronizer(TheObjectRUIDs, Old2NewDict)
        BuildWithSynchronizer(TheLoadCaseRUIDs, Old2NewDict)
        BuildWithSynchronizer(TheLoadCombinationRUIDs, Old2NewDict)


        BuildWithoutSynchronizer(TheLoadRUIDs, Old2NewDict)
        BuildWithoutSynchronizer(TheOpeningRUIDs, Old2NewDict)
        BuildWithoutSynchronizer(TheCurtainWallRUIDs, Old2NewDict)

    End Sub

    ''' <summary>
    ''' The collection is indexed from 1 to Count, and each stored RUID is set to its synchronized
    ''' value.
    ''' </summary>
    Private Sub BuildWithSynchronizer(ByVal RUIDs As clRobotRUIDs, ByVal Old2NewDict As RobotOM.RobotNumbersDictionary)

        Dim i As Integer, nCount As Integer = RUIDs.RUIDsCollection.Count
        Dim RUID As Integer, NewRUID As Integer
        For i = 1 To nCount
            RUID = RUIDs.RUIDsCollection(i)
            NewRUID = TheRUIDSynchronizer.Old2New(RUID)
            Old2NewDict.Set(RUID, NewRUID)
        Next i

    End Sub

    ''' <summary>
    ''' Each stored RUID is mapped to 0; for example, 17 becomes 0.
    ''' </summary>
    Private Sub BuildWithoutSynchronizer(ByVal RUIDs As clRobotRUIDs, ByVal Old2NewDict As RobotOM.RobotNumbersDictionary)

        Dim i As Integer, nCount As Integer = RUIDs.RUIDsCollection.Count
        Dim RUID As Integer, NewRUID As Integer
        For i = 1 To nCount
            RUID = RUIDs.RUIDsCollection(i)
            NewRUID = 0
            Old2NewDict.Set(RUID, NewRUID)
        Next i
    End Sub

End Module
