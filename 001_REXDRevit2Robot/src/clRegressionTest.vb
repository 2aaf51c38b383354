Option Compare Text

Imports RS = RobotOM
Imports RSA = RobotOM
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Win32


Imports System.Collections.Generic

Imports rsd = REX.DRevit2Robot
Imports res = REX.DRevit2Robot.My.Resources
Imports RevitAPI = Autodesk.Revit.DB

Imports REX.Common
Imports REX.FoundationLT

''' <summary>
''' Prends en charge tout ce qui touche aux tests de regression. En general toutes les actions non visibles par l'utilisateur
''' </summary>
Public Class clRegressionTest


#Region "DUMP Revit Variables"

    'e.g. HKEY_CURRENT_USER\Software\Autodesk\REX\2011.0=G:\res\
    Private _R2RDumpRegistryKeyName = "HKEY_CURRENT_USER\Software\Autodesk\REX\2011.0"

    'e.g. HKEY_CURRENT_USER\Software\Autodesk\REX\2011.0\Revit2Robot
    Private _R2RDumpRegistryValueName = "Revit2RobotDump"

    ''' <summary>
    ''' Used both as the registry fallback and as the root when the value is absent, so the
    ''' dispatcher is looked for here unless the registry names another folder.
    ''' </summary>
    Private _R2RDumpDispatcherPathRootDefault = "G:\res\"

    'load from Registry
    Private _R2RDumpDispatcherPathRoot = _R2RDumpDispatcherPathRootDefault

    'file name
    Private _R2RDumpDispatcherName = "RevitXmlDumpDispatcher.txt"

#End Region


#Region "RegressionTest Actions"


    ''' <summary>
    ''' Set once in the constructor. Every public action below does nothing while it is False, so
    ''' creating the dispatcher file after construction has no effect on this instance.
    ''' </summary>
    Private IsTestModel As Boolean = False

#Region "DUMP Revit AFTER/BEFORE Events"

    ''' <summary>
    ''' Captured before the first snapshot SaveAs, because SaveAs repoints the document's PathName
    ''' to the snapshot file. It is written as the first line of each log block.
    ''' </summary>
    Public OriginalPathName As String

#End Region

#End Region

    ''' <summary>
    ''' Test mode is enabled only if the dispatcher file exists under the root. Registry.GetValue
    ''' returns the default when the value name is missing and Nothing when the key is missing; both
    ''' cases end with the default root.
    ''' </summary>
    Public Sub New()
        Dim _R2RDumpDispatcherFullPathToLookFor As String

        'load registry variables
        Dim _TempSPR2RRegMirada As String = Microsoft.Win32.Registry.GetValue(_R2RDumpRegistryKeyName, _R2RDumpRegistryValueName, _R2RDumpDispatcherPathRootDefault)

        'load the dispatcher from registry
        If (_TempSPR2RRegMirada IsNot Nothing) Then
            _R2RDumpDispatcherPathRoot = _TempSPR2RRegMirada
        End If

        _R2RDumpDispatcherFullPathToLookFor = IO.Path.Combine(_R2RDumpDispatcherPathRoot, _R2RDumpDispatcherName)


        'the dispatcher file wasn't found do not run the regression test.
        If (IO.File.Exists(_R2RDumpDispatcherFullPathToLookFor)) Then
            'the dispatcher file was found continue
            IsTestModel = True
        End If


    End Sub

#Region "DumpRevitParameters"

#Region "BeforeExitAction"
    ''' <summary>
    ''' Each event action only forwards a fixed moment name to DumpRevitParametersSafe, and only in
    ''' test mode.
    ''' </summary>
    Public Sub BeforeExitAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("BeforeExit")

        End If
    End Sub

    Public Sub AfterDialogAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("AfterDialog")

        End If
    End Sub

    Public Sub BeforeShowDialogAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("BeforeShowDialog")

        End If
    End Sub


    Public Sub BeforeSendAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("BeforeSend")

        End If
    End Sub
#End Region

#Region "AfterSendAction"
    Public Sub AfterSendAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("AfterSend")

        End If
    End Sub
    Public Sub BeforeUpdateAction()
        If (IsTestModel) Then
            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("BeforeUpdate")

        End If
    End Sub
    Public Sub AfterUpdateAction()
        If (IsTestModel) Then


            'adjust this method to any event exportable to Robot
            DumpRevitParametersSafe("AfterUpdate")

        End If
    End Sub
#End Region

#Region "DumpResults"
    ''' <summary>
    ''' These are fixed paths. Each run replaces both snapshots but appends to the log.
    ''' </summary>
    Private Const ResultsBeforeFilePath As String = "c:\Results0.rvt"
    Private Const ResultsAfterFilePath As String = "c:\Results1.rvt"
    Private Const ResultsLogFilePath As String = "c:\ResultsLog.csv"

    Public RT_DateBeforeResultsPackageCreation As System.DateTime
    Public RT_DateAfterResultsPackageCreation As System.DateTime
    Public memoryBefore As Long
    Public memoryAfter As Long
    Private currentProcess As System.Diagnostics.Process = Nothing


    ''' <summary>
    ''' Saves the pre-creation snapshot first, then records start time and working set, so the
    ''' snapshot save is not counted in the measured time or memory.
    ''' </summary>
    Public Sub BeforeResultsPackageCreation()
        If (IsTestModel) Then

            'store current document path name
            OriginalPathName = RevitUtl.TheRevitDocument.PathName

            'the first saveas is tasiable because of a bug in Revit 2012 where first saveas 
            'would assert in ModelPath operator=
            If (System.IO.File.Exists(ResultsBeforeFilePath)) Then
                ' Any earlier snapshot is deleted first, so SaveAs writes a new file instead of
                ' meeting an existing one.
                System.IO.File.Delete(ResultsBeforeFilePath)
            End If
            ' After this call the document's PathName is the snapshot path, which is why
            ' OriginalPathName is captured above.
            RevitUtl.TheRevitDocument.SaveAs(ResultsBeforeFilePath)


            'get the date and time
            RT_DateBeforeResultsPackageCreation = System.DateTime.Now

            'get the CPU usage
            currentProcess = System.Diagnostics.Process.GetCurrentProcess
            ' Process values are cached once read; Refresh makes WorkingSet64 current.
            currentProcess.Refresh()

            'get the memory usage
            memoryBefore = currentProcess.WorkingSet64

        End If
    End Sub

    ''' <summary>
    ''' In test mode this must follow BeforeResultsPackageCreation, because it reuses currentProcess
    ''' set there. Memory and time are read before the snapshot save, so that save is not measured.
    ''' The summary call runs unconditionally and checks test mode itself.
    ''' </summary>
    Public Sub AfterResultsPackageCreation()
        If (IsTestModel) Then
            currentProcess.Refresh()
            'get the memory usage
            memoryAfter = currentProcess.WorkingSet64

            'get the date and time
            RT_DateAfterResultsPackageCreation = System.DateTime.Now

            'save the relevant model
            'the first saveas is tasiable because of a bug in Revit 2012 where first saveas 
            'would assert in ModelPath operator=
            If (System.IO.File.Exists(ResultsAfterFilePath)) Then
                System.IO.File.Delete(ResultsAfterFilePath)
            End If
            RevitUtl.TheRevitDocument.SaveAs(ResultsAfterFilePath)
        End If

        'create the summary report
        ResultsPackageCreationSummary()
    End Sub

    ''' <summary>
    ''' Appends one block to the semicolon-separated log: original path, file sizes, memory, elapsed
    ''' time, then a blank line. If either snapshot is missing, an error line replaces the size
    ''' line, but memory and time are still written.
    ''' </summary>
    Private Sub ResultsPackageCreationSummary()
        If (IsTestModel) Then
            Dim pathName As String = RevitUtl.TheRevitDocument.PathName

            pathName = ResultsLogFilePath

            Dim lines As New LinkedList(Of String)

            lines.AddLast(OriginalPathName)

            Dim RT_PackageCreationTime_Seconds As Double

            Dim memoryBeforeMB As Double
            Dim memoryAfterMB As Double
            Dim memoryDiff As Double

            Dim fileSizeBeforeMB As Double
            Dim fileSizeAfterMB As Double
            Dim fileSizeDiff As Double

            'File size
            If (File.Exists(ResultsAfterFilePath) And File.Exists(ResultsBeforeFilePath)) Then
                'before file size
                Dim infoReaderBefore As System.IO.FileInfo
                infoReaderBefore = New System.IO.FileInfo(ResultsBeforeFilePath)
                ' Sizes are in decimal megabytes: 2,500,000 bytes gives 2.5.
                fileSizeBeforeMB = infoReaderBefore.Length / 1000000

                'after file size
                Dim infoReaderAfter As System.IO.FileInfo
                infoReaderAfter = New System.IO.FileInfo(ResultsAfterFilePath)
                fileSizeAfterMB = infoReaderAfter.Length / 1000000

                'difference file size
                fileSizeDiff = fileSizeAfterMB - fileSizeBeforeMB

                lines.AddLast("File length before" & ";" & fileSizeBeforeMB.ToString & ";" & "File length After" & ";" & fileSizeAfterMB.ToString & ";" & "Difference" & ";" & fileSizeDiff.ToString)


            Else
                lines.AddLast("Error: Save as did not work!")
            End If
            'calculate Difference on Memory and CPU usage

            'calculate CPU usage
            ' The full date and time values are subtracted: 10:00:05 to 10:00:17.5 gives 12.5
            ' seconds.
            Dim elapsed As TimeSpan = RT_DateAfterResultsPackageCreation.Subtract(RT_DateBeforeResultsPackageCreation)

            RT_PackageCreationTime_Seconds = elapsed.TotalSeconds


            'calculate Memory usage
            memoryAfterMB = memoryAfter / 1000000
            ' Working set bytes become decimal MB: 1,250,000,000 gives 1250.
            memoryBeforeMB = memoryBefore / 1000000
            memoryDiff = memoryAfterMB - memoryBeforeMB

            lines.AddLast("Memory consumption [MB]; " & memoryBeforeMB.ToString & "; " & memoryAfterMB.ToString & "; " & memoryDiff.ToString)
            lines.AddLast("Package Creation Time [s]; " & RT_PackageCreationTime_Seconds.ToString)
            lines.AddLast("")


            'store line
            System.IO.File.AppendAllLines(pathName, lines)

        End If
    End Sub
#End Region

#End Region


#Region "RevitParams"


    ''' <summary>
    ''' Swallows every exception so a failed dump never interrupts the transfer.
    ''' </summary>
    Private Sub DumpRevitParametersSafe(ByVal dumpMoment As String)
        Try
            DumpRevitParameters(dumpMoment)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub DumpRevitParameters(ByVal dumpMoment As String)
    End Sub


#End Region

#Region "Mirada"

#Region "DUMP Robot model"

    Private Sub GenerateRobotModel()
        If Revit2RobotRSAOnly.TheRobotApplication IsNot Nothing Then
            Revit2RobotRSAOnly.TheRobotApplication.Project.CalcEngine.GenerateModel()
        End If
    End Sub

    ''' <summary>
    ''' An unsaved document has an empty PathName, so the title is used as the base name instead. An
    ''' existing .str file is deleted before Robot writes the new one.
    ''' </summary>
    Private Sub SaveRobotFile()
        Dim RSTheFilePath As String
        Dim RevitCurrentPath As String
        Dim RevitCurrentTitle As String

        RevitCurrentPath = RevitUtl.TheRevitDocument.PathName
        RevitCurrentTitle = RevitUtl.TheRevitDocument.Title

        If Trim(RevitCurrentPath) = "" Then RevitCurrentPath = RevitCurrentTitle

        RSTheFilePath = GetRobotPathName(RevitCurrentPath)

        If Revit2RobotRSAOnly.TheRobotApplication IsNot Nothing Then

            If FileUtl_FileExists(RSTheFilePath) = True Then
                TheFileSystemObject.DeleteFile(RSTheFilePath)
            End If
            Revit2RobotRSAOnly.TheRobotApplication.Project.SaveToFormat(RSA.IRobotProjectSaveFormat.I_PSF_STR, RSTheFilePath)

        End If
    End Sub

    Private Function GetRobotPathName(RevitPathName As String) As String
        Dim RobotPathName As String = FileUtl_StripExtension(RevitPathName) & ".str"
        Return RobotPathName
    End Function

    'Revit2Mirada
    Private Function GetRevitDumpPathName(RevitPathName As String) As String
        Dim RevitDumpPathName As String = FileUtl_StripExtension(RevitPathName) & ".lst"
        Return RevitDumpPathName
    End Function

#End Region

#End Region

End Class
