' Exports each qualifying floor or engineering plan view of the Revit document to a temporary DWG,
' loads it as a background in the Robot project, and places it at the view level's elevation after
' a coordinate transform. The background numbers present before the run are captured first. Any
' old background whose name matches a newly loaded view is marked in a parallel boolean array, and
' all marked ones are removed only after every view has been handled. Option Compare Text makes
' those name comparisons case-insensitive. Temporary DWG and PCP files are deleted whether a view
' succeeds or fails.
Option Compare Text
Imports System.Collections.Generic
Imports Autodesk.Revit.DB
Imports RobotOM

Module Backgrounds

    ''' <summary>
    ''' Passed as the link flag to every Backgrounds.Create call below.
    ''' </summary>
    Const BackgroundAsLink As Boolean = False

    Sub BackgroundsInit()

    End Sub

    Sub BackgroundsEnd()

    End Sub

    Sub Backgrounds_RS2RM()
        DoBackgrounds_RS2RM()
    End Sub

    Private Sub DoBackgrounds_RS2RM()
        ' Export des vues
        Dim tmpDir As String = RobotUtl.RobotUtl_GetPath(syspathsLib.SYSNPathTypeDummy.I_PT_TIM, syspathsLib.SYSNPaths.I_PN_USERDIR)
        ' The file paths are built by appending the name directly to this folder, so the fallback
        ' keeps its trailing backslash.
        If tmpDir = "" Then
            tmpDir = "C:\"
        End If
        Dim viewName As String = ""
        Dim view As View
        Dim viewIds As New Collections.Generic.LinkedList(Of ElementId)

        Dim oldBG As RobotOM.RobotBackground
        ' Snapshot taken before any background is created, so backgrounds added in this run are
        ' never among those marked for removal.
        Dim bgArray() As Integer = Revit2RobotRSAOnly.TheRobotApplication.Project.Backgrounds.GetAllNumbers()
        Dim nOldBackgrounds As Integer = bgArray.GetLength(0)
        Dim oldBackgrounds2Del(nOldBackgrounds) As Boolean

        Dim iView As Integer = 0
        Dim nView As Integer = Grids.ViewElementsSet.Size
        ' With no views, nothing is exported and existing backgrounds are left untouched.
        If nView > 0 Then
            Progress.ProgressSteps = nView
            For Each view In Grids.ViewElementsSet
                iView += 1
                SetProgressStage(My.Resources.R2R_ProgCreateView & ": " &
                                 Format$(iView) & "/" & Format$(nView) & " - " & view.Name, view.Id.Value, True)
                ' A failure in one view is reported as a transfer warning, its temporary files are
                ' removed, and the loop moves on to the next view.
                viewName = ""
                Try
                    If view.ViewType = ViewType.EngineeringPlan Or view.ViewType = ViewType.FloorPlan Then
                        If view.GenLevel Is Nothing Then
                            Continue For
                        End If
                        ' Views whose visible elements all fall in the skip-list categories, or
                        ' that show nothing, are not exported.
                        If Not IsInterestingView(view) Then
                            ' Uniquement les vues properement dite de plancher
                            Continue For
                        End If
                        Dim viewPlan As ViewPlan = view
                        ' Suppression des elements de la liste viewIds
                        viewIds.Clear()
                        viewIds.AddLast(view.Id)
                        viewName = view.Name
                        If Trim(viewName) = "" Then
                            viewName = view.Name
                        End If
                        ' A blank name falls back to the element id, so a view with id 12345 is
                        ' written as 12345.dwg.
                        If Trim(viewName) = "" Then
                            viewName = view.Id.Value.ToString()
                        End If

                        Dim exportOption As New DWGExportOptions()
                        exportOption.FileVersion = ACADVersion.R2007
                        exportOption.TargetUnit = ExportUnit.Meter
                        exportOption.SharedCoords = False
                        ' Only this one view id is exported, into tmpDir with viewName as the file
                        ' base name, in meters and without shared coordinates.
                        RevitUtl.TheRevitDocument.Export(tmpDir, viewName, viewIds, exportOption)
                        Dim viewTmpRSA As Autodesk.Revit.DB.XYZ

                        Dim tmpFileName As String
                        tmpFileName = tmpDir + viewName + ".dwg"
                        Dim tmpPcpFileName As String = tmpDir + viewName + ".pcp"
                        oldBG = Revit2RobotRSAOnly.TheRobotApplication.Project.Backgrounds.Create(tmpFileName, BackgroundAsLink)
                        If Not oldBG Is Nothing Then
                            ' Dividing by 0.3048 turns meters into feet, so a reference X of 3.048
                            ' becomes 10 before the transform.
                            Dim x As Double = oldBG.InsertParams.ReferencePoint.X / 0.3048
                            Dim y As Double = oldBG.InsertParams.ReferencePoint.Y / 0.3048
                            ' The level's project elevation supplies Z, which becomes the
                            ' background's offset along the normal axis.
                            viewTmpRSA = clTransform.Instance.PointRST2RSA(New XYZ(x, y, view.GenLevel.ProjectElevation))
                            With oldBG.InsertParams
                                .Units = "m"
                                .InsertionPoint.X = viewTmpRSA.X
                                .InsertionPoint.Y = viewTmpRSA.Y
                                .PositionOnNormalAxis = viewTmpRSA.Z
                            End With
                            oldBG.VisibilityRange.Type = RobotOM.IRobotBackgroundVisibilityRangeType.I_BVRT_ACTIVE_TASK
                            oldBG.Save()
                            ' Old backgrounds are marked only after the new one has been saved, so
                            ' a failed creation leaves same-named backgrounds in place.
                            MarkBackgroundsWithName4Delete(bgArray, nOldBackgrounds, oldBackgrounds2Del, viewName)
                        End If
                        If TheFileSystemObject().FileExists(tmpFileName) Then
                            TheFileSystemObject().DeleteFile(tmpFileName, False)
                        End If
                        ' The PCP file produced alongside the DWG is removed too.
                        If TheFileSystemObject().FileExists(tmpPcpFileName) Then
                            TheFileSystemObject().DeleteFile(tmpPcpFileName, False)
                        End If
                    End If
                Catch ex As Exception
                    TransferEpilog.AddWarning(My.Resources.R2R_ProgCreateView & ": " & view.Name & " - " & ex.Message, view.Id.Value)
                    Try
                        ' An empty viewName means the failure came before a file name was chosen,
                        ' so there is nothing to clean up.
                        If viewName <> "" Then
                            If TheFileSystemObject().FileExists(tmpDir + viewName + ".dwg") Then
                                TheFileSystemObject().DeleteFile(tmpDir + viewName + ".dwg", False)
                            End If
                            If TheFileSystemObject().FileExists(tmpDir + viewName + ".pcp") Then
                                TheFileSystemObject().DeleteFile(tmpDir + viewName + ".pcp", False)
                            End If
                        End If
                    Catch
                    End Try
                End Try
            Next
            ' Resets the progress step count before the deferred removal runs.
            Progress.ProgressSteps = 0
            DeleteMarkedBackgrounds(bgArray, nOldBackgrounds, oldBackgrounds2Del)
        End If
    End Sub


    Private Function IsInterestingView(View As Autodesk.Revit.DB.View) As Boolean
        Dim isInteresting As Boolean = False
        ' Collects element instances visible in this view, excluding element types.
        Dim listElementsInView As IList(Of Element) = (New FilteredElementCollector(RevitUtl.TheRevitDocument, View.Id)).WhereElementIsNotElementType().ToElements
        For Each elementInView As Element In listElementsInView
            ' Filtre
            If elementInView.Category Is Nothing Then
                Continue For
            End If
            ' Elements in skip-list categories do not count; the first element in any other
            ' category settles the result and ends the scan.
            Select Case elementInView.Category.Id.Value
                ' Skip-list
                Case -2006045, -2000535, -2000515, -2000510, -2000501, -2000500, -2000279, -2000278
                Case Else
                    isInteresting = True
                    Exit For
            End Select
        Next
        Return isInteresting
    End Function

    Private Sub MarkBackgroundsWithName4Delete(OldBackgrounds() As Integer, _
                                nOldBackgrounds As Integer, _
                                OldBackgrounds2Del() As Boolean, _
                                name As String)
        Dim iOldBG As Integer
        For iOldBG = 0 To nOldBackgrounds - 1
            ' Each old background is looked up by its number, and its name is compared without
            ' regard to case.
            If name = Revit2RobotRSAOnly.TheRobotApplication.Project.Backgrounds.Get(OldBackgrounds(iOldBG)).Name Then
                OldBackgrounds2Del(iOldBG) = True
            End If
        Next
    End Sub

    Private Sub DeleteMarkedBackgrounds(OldBackgrounds() As Integer, _
                                        nOldBackgrounds As Integer, _
                                        OldBackgrounds2Del() As Boolean)
        ' Walks from the last snapshot index to the first and removes each marked background by
        ' its stored number.
        For iOldBG = nOldBackgrounds - 1 To 0 Step -1
            If OldBackgrounds2Del(iOldBG) Then
                Revit2RobotRSAOnly.TheRobotApplication.Project.Backgrounds.Remove(OldBackgrounds(iOldBG))
            End If
        Next
    End Sub

End Module
