' Moves a Robot model to and from SMX XML strings through a new RobotOM.RobotApplication. The
' public entry points first initialize an SMXAssemblyResolver and only then call private workers,
' so SMX types used in those workers are resolved after the resolver is in place. Import parses
' the XML, imports it into Robot, then runs a section mapping dialog for bars still lacking a
' section label. The caller's observer object is wrapped in a NetToComObserverWarapper, and
' progress and warnings go through it.
Imports System.Collections.Generic
Imports Autodesk.SMX.Core
Imports Autodesk.SMX.RSA
Imports System.IO
Imports REX.Foundation.IO
Imports Autodesk.REX.Framework
Imports REX.Geometry
Imports REX.ContentGenerator.Converters
Imports REX.ContentGenerator.Families
Imports System.Windows.Forms
Imports Message = Autodesk.SMX.Core.Message


Public Class RobotTransferUtility

    Public Shared Function ExportToString(ByRef options As String, ByRef observer As Object) As String
        Dim resolver As New SMXAssemblyResolver()
        resolver.Initialize()
        Return _ExportToString(options, observer)
    End Function

    Public Shared Sub ImportFromString(ByRef smxString As String, ByRef options As String, ByRef observer As Object)
        Dim resolver As New SMXAssemblyResolver()
        resolver.Initialize()
        _ImportFromString(smxString, options, observer)
    End Sub

    Private Shared Sub _ImportFromString(ByRef smxString As String, ByRef options As String, ByRef obj As Object)
        Dim customModel As Model = Model.ImportFromXmlString(smxString)

        Dim robotapp As New RobotOM.RobotApplication
        Dim wrp As New NetToComObserverWarapper(obj)
        ' The aspects to update come from values stored in the registry.
        Dim uas As UpdateAspectSelection = UpdateAspectSelection.LoadFromRegistry
        Using smxImporter As SMXImporter = New SMXImporter(customModel, robotapp, wrp)
            ' Any result other than Completed ends the import with an OperationCanceledException.
            Dim result As ETransferResult = smxImporter.ImportFromSMX(True, Nothing, Nothing, uas)
            If result = ETransferResult.Completed Then
                Try
                    ' If mapping fails, the error is shown and the method returns without
                    ' rethrowing, so the import itself still counts as done.
                    ShowSectionMappingDialog(robotapp, customModel, Nothing, wrp)
                Catch ex As Exception
                    MessageBox.Show(RevitUtl.TheRevitI32Window, ex.Message, My.Resources.R2R_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return
                End Try
            Else
                Throw New OperationCanceledException("importfromsmx.cancelled")
            End If

        End Using
    End Sub

    Private Shared Function _ExportToString(ByRef options As String, ByRef observer As Object) As String
        Dim exportedModel As Model
        Dim robotapp As New RobotOM.RobotApplication
        Using smxExporter As SMXExporter = New SMXExporter(robotapp, New NetToComObserverWarapper(observer))
            exportedModel = smxExporter.ExportToSmx()
            ' The XML string is built before the Using block ends and disposes the exporter.
            Return exportedModel.ExportToXmlString()
        End Using
    End Function

    ''' <summary>
    ''' Groups Robot bars that lack a section label by their SMX section id and asks the user to map
    ''' each SMX section name to a Robot section. Example: SMX bars numbered 5 and 6 both use
    ''' section 3 and have no label, so SMX_IDs(3) = {5, 6}. If section 3 maps to a Robot section
    ''' name, that label is created if missing and set on bars 5 and 6. Unmapped sections, or every
    ''' section after a cancelled dialog, produce a Warning message.
    ''' </summary>
    Public Shared Sub ShowSectionMappingDialog(ByVal robotApp As RobotOM.RobotApplication, ByVal model As Model, ByVal robotContext As REXContext, ByVal observer As IObserver)
        Dim SMXId_IndexId As New Dictionary(Of Integer, Integer)
        Dim SMX_IDs As New Dictionary(Of Integer, List(Of Integer))

        For Each bar As Autodesk.SMX.Core.Schema.Bar In model.Data.Bars
            ' A bar made of several bars here has each of their numbers.
            For Each sid As Integer In ExternalSmxParams.GetSmxRobotIds(bar)
                ' If two SMX bars report the same Robot number, the later bar's section overwrites
                ' the earlier one.
                SMXId_IndexId(sid) = bar.SectionId
            Next
        Next

        Dim bars = robotApp.Project.Structure.Bars.GetAll
        ' Robot collections are 1-based, so the loop runs from 1 to Count.
        For i = 1 To bars.Count
            Dim rbar As RobotOM.IRobotBar = bars.Get(i)
            ' Bars that already have a section label are left untouched.
            If Not rbar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION) Then
                Dim smxid As Integer = rbar.Number
                ' Robot bars whose numbers do not appear in the SMX model are ignored.
                If SMXId_IndexId.ContainsKey(smxid) Then
                    Dim secId As Integer = SMXId_IndexId(smxid)
                    If Not SMX_IDs.ContainsKey(secId) Then SMX_IDs.Add(secId, New List(Of Integer))
                    SMX_IDs(secId).Add(smxid)
                End If
            End If
        Next

        ' When every matched bar already has a label, no dialog is shown and nothing is reported.
        If SMX_IDs.Count > 0 Then
            Dim msg As New Autodesk.SMX.Core.Message()
            msg.Type = Message.MessageType.Progress
            msg.Data = My.Resources.R2R_ProgAttrSec
            observer.Message(msg)
            Dim robotHelper As REXFamilyConverter = New REXFamilyConverter()
            Dim sectionDBs As List(Of String) = Revit2RobotRSAOnly.SectionsDBGetActiveDBList(robotApp.Project.Preferences)
            robotHelper.ContentMapper.DialogSettings.Menu = True
            robotHelper.ContentMapper.DialogSettings.CheckIfAllMappedBeforeLeave = True
            robotHelper.Settings.Labels = True
            robotHelper.ContentMapper.DialogSettings.SectionSettings.Databases = sectionDBs
            robotHelper.ContentMapper.DialogSettings.SectionSettings.Visible = True
            For Each kvp_id As Integer In SMX_IDs.Keys
                ' Section ids of zero or less are still grouped above but never offered, mapped or
                ' warned about.
                If kvp_id > 0 Then
                    Dim p_label As REXFamilyType_Label = New REXFamilyType_Label(ECategoryType.Rectangle, model.Data.SectionsById(kvp_id).Name)
                    robotHelper.ContentMapper.DialogSettings.SectionSettings.Elements.Add(p_label)
                End If
            Next

            ' Existing Robot section label names are offered as mapping targets.
            Dim names As RobotOM.IRobotNamesArray = robotApp.Project.Structure.Labels.GetAvailableNames(RobotOM.IRobotLabelType.I_LT_BAR_SECTION)
            For i = 1 To names.Count
                Dim p_label As REXFamilyType_Label = New REXFamilyType_Label(ECategoryType.Rectangle, names.Get(i))
                robotHelper.ContentMapper.AddLabel(p_label)
            Next

            Dim context As REXContext = New REX.Common.REXRobotContext().[Get](robotApp)
            robotApp.Window.Activate()
            ' A True result means the user accepted the dialog; otherwise every offered section
            ' gets a warning below.
            If robotHelper.ContentMapper.LaunchMapDialog(context) Then
                For Each kvp_id As Integer In SMX_IDs.Keys
                    If kvp_id > 0 Then
                        ' The lookup key is rebuilt from the same category and section name used
                        ' when the element was added to the dialog.
                        Dim rexfamilytype_label As REXFamilyType_Label = New REXFamilyType_Label(ECategoryType.Rectangle, model.Data.SectionsById(kvp_id).Name)
                        Dim robotMapElement As REXFamilyType = robotHelper.ContentMapper.GetMapElement(rexfamilytype_label, ECategoryType.Rectangle)
                        If Not robotMapElement Is Nothing Then
                            Dim secName As String = robotMapElement.Description.GetName()
                            ' An existing label of that name is reused; a new one is stored first
                            ' so SetLabel can refer to it by name.
                            If Not robotApp.Project.Structure.Labels.Exist(RobotOM.IRobotLabelType.I_LT_BAR_SECTION, secName) Then
                                Dim label As RobotOM.RobotLabel = robotApp.Project.Structure.Labels.Create(RobotOM.IRobotLabelType.I_LT_BAR_SECTION, secName)
                                robotApp.Project.Structure.Labels.Store(label)
                            End If

                            'assign label
                            For Each barId As Integer In SMX_IDs.Item(kvp_id)
                                Dim rbar As RobotOM.RobotBar = robotApp.Project.Structure.Bars.[Get](barId)
                                rbar.SetLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION, secName)
                            Next
                        Else
                            Dim warnMsg As New Autodesk.SMX.Core.Message()
                            warnMsg.Type = Message.MessageType.Warning
                            warnMsg.Data = My.Resources.R2R_SectionLabelNotCreated & " " & model.Data.SectionsById(kvp_id).Name
                            observer.Message(warnMsg)
                        End If
                    End If
                Next
            Else  'dialog was canceled
                For Each kvp_id As Integer In SMX_IDs.Keys
                    If kvp_id > 0 Then
                        Dim warnMsg As New Autodesk.SMX.Core.Message()
                        warnMsg.Type = Message.MessageType.Warning
                        warnMsg.Data = My.Resources.R2R_SectionLabelNotCreated & " " & model.Data.SectionsById(kvp_id).Name
                        observer.Message(warnMsg)
                    End If
                Next
            End If
        End If

    End Sub


End Class
