Option Compare Text

Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports System.IO
Imports Autodesk.Revit.UI.Selection

Imports REX.Common.Revit.Geometry
Imports REX.Common.Revit
Imports REX.Common
Imports REX.Geometry
Imports REX.Geometry.Revit
Imports REX.Common.Strings
Imports REX.Common.IO
Imports REX.API
Imports System.ServiceModel
Imports SMX.API.Client.HTTP
Imports SMX.API.Client.WCF
Imports SMX
Imports REX.SteelConnection

Partial Module Revit2Robot

	Private Sub RegisterRevitElement4Process(Element As Element, ByRef nObj2Process As Integer, ByRef vObj2Process() As ElementId,
											  ByRef nElem2Process As Integer, ByRef vElem2Process() As ElementId, ByRef vElem2ProcessRobotUNum() As Integer,
											  ByRef nLoad2Process As Integer, ByRef vLoad2Process() As Element,
											  ByRef isWallFoundation As Boolean, AMElement2Structural As Boolean)

		If Not (TheFilter.NoFilter) Then
			If (TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection) Then
			End If
		End If

		' Is the analytical model object/node identified in Revit?
		Dim IsNotAnalytical As Boolean = Not (IsValidAnalyticalElement(Element))

		' AUI Analysis settings
		If (TypeOf Element Is Floor) Then
			' Slab
			If Not (IsNotAnalytical) Then
				nObj2Process += 1
				' The upper bound is set equal to the count, so the array always has one spare
				' slot and the new item goes at count - 1. For example, count 3 gives indices
				' 0..3 and the item is stored at index 2.
				ReDim Preserve vObj2Process(nObj2Process)
				vObj2Process(nObj2Process - 1) = Element.Id
				UpdateRMStartUserNumber(Element)
			End If

		ElseIf (TypeOf Element Is Wall) Then
			' Wall
			If Not (IsNotAnalytical) Then
				nObj2Process += 1
				ReDim Preserve vObj2Process(nObj2Process)
				vObj2Process(nObj2Process - 1) = Element.Id
				UpdateRMStartUserNumber(Element)

				' A curtain wall is registered in both the object list and the element list.
				' IsValidAnalyticalElement skips the analytical-model check for curtain walls.
				If RevitUtlCommon.IsCurtainWall(CType(Element, Wall)) Then
					nElem2Process += 1
					ReDim Preserve vElem2Process(nElem2Process)
					ReDim Preserve vElem2ProcessRobotUNum(nElem2Process)
					vElem2Process(nElem2Process - 1) = Element.Id
					vElem2ProcessRobotUNum(nElem2Process - 1) = 0
				End If
			End If

		ElseIf (TypeOf Element Is Opening) Then
			' Opening
			nObj2Process += 1
			ReDim Preserve vObj2Process(nObj2Process)
			vObj2Process(nObj2Process - 1) = Element.Id

		Else
			If (TypeOf Element Is WallFoundation) Then
				' Wall foundation
				nObj2Process += 1
				ReDim Preserve vObj2Process(nObj2Process)
				vObj2Process(nObj2Process - 1) = Element.Id
				isWallFoundation = True

			ElseIf (TypeOf Element Is FamilyInstance) Then

				' Connections are collected whatever their analytical state; only other family
				' instances need a valid analytical model.
				If RevitCategories.IsRevitCategory(Element.Category, BuiltInCategory.OST_StructConnections) Then
					Connections.TheRevitConnections.Add(Element)
				Else
					' Others (columns, beams...) FamilyInstance
					If Not (IsNotAnalytical) Then
						nElem2Process += 1
						ReDim Preserve vElem2Process(nElem2Process)
						' vElem2ProcessRobotUNum is resized together with vElem2Process so the
						' two stay parallel. A new entry starts with number 0.
						ReDim Preserve vElem2ProcessRobotUNum(nElem2Process)
						vElem2Process(nElem2Process - 1) = Element.Id
						vElem2ProcessRobotUNum(nElem2Process - 1) = 0
						UpdateRMStartUserNumber(Element)
					End If
				End If

			ElseIf (TypeOf Element Is Autodesk.Revit.DB.Structure.BoundaryConditions) Then

				' AUI Boundary conditions
				Dim BoundaryCondition As Autodesk.Revit.DB.Structure.BoundaryConditions = CType(Element, Autodesk.Revit.DB.Structure.BoundaryConditions)
				Dim LoopCount As Integer = 0
				Dim Loops As List(Of CurveLoop) = Nothing

				' If the loops cannot be read, LoopCount stays 0 and the condition is handled
				' as a node or member condition.
				If RevitUtlCommon.SafeGetLoops4BoundaryCondition(BoundaryCondition, Loops) Then
					LoopCount = Loops.Count
				End If

				' A condition with at least one loop is an area condition. It goes to the
				' object list and sets isWallFoundation, just like a wall foundation.
				If (LoopCount >= 1) Then
					nObj2Process += 1
					ReDim Preserve vObj2Process(nObj2Process)
					vObj2Process(nObj2Process - 1) = Element.Id
					isWallFoundation = True
				Else
					' Register BC on node or member
					nElem2Process += 1
					ReDim Preserve vElem2Process(nElem2Process)
					ReDim Preserve vElem2ProcessRobotUNum(nElem2Process)
					vElem2Process(nElem2Process - 1) = Element.Id
					vElem2ProcessRobotUNum(nElem2Process - 1) = 0
				End If

			ElseIf (TypeOf Element Is LoadBase) Then

				' Loads
				nLoad2Process += 1
				ReDim Preserve vLoad2Process(nLoad2Process)
				vLoad2Process(nLoad2Process - 1) = Element
			ElseIf (TypeOf Element Is CeilingAndFloor) Then
				'skip ceilings
			Else

			End If
		End If

	End Sub

	Private Function IsValidAnalyticalElement(Element As Element)
		Dim IsNotAnalytical As Boolean = False

		If (TypeOf Element Is Floor) Then
			IsNotAnalytical = Not (RevitUtlCommon.IsElementAnalyticalModelValid(Element))
		ElseIf (TypeOf Element Is Wall) Then
			If Not (RevitUtlCommon.IsCurtainWall(CType(Element, Wall))) Then
				IsNotAnalytical = Not (RevitUtlCommon.IsElementAnalyticalModelValid(Element))
			End If
		ElseIf (TypeOf Element Is FamilyInstance) Then
			Dim famType As StructuralType = CType(Element, FamilyInstance).StructuralType
			' Only beams, braces, columns and footings pass; the empty cases leave
			' IsNotAnalytical False. Any other structural type is rejected without reading its
			' analytical model.
			Select Case famType
				Case StructuralType.Beam
				Case StructuralType.Brace
				Case StructuralType.Column
				Case StructuralType.Footing
				Case Else
					IsNotAnalytical = True
			End Select

			If Not (IsNotAnalytical) Then
				IsNotAnalytical = Not (RevitUtlCommon.IsElementAnalyticalModelValid(Element))
			End If
		End If

		' Types not tested above (openings, loads, boundary conditions) always count as valid.
		Return Not (IsNotAnalytical)
	End Function

	Private Sub Revit_RegisterFooting(FamilyInstance As FamilyInstance)
		' A footing placed by a point is listed at that point (model coordinates).
		If TypeOf FamilyInstance.Location Is LocationPoint Then
			Dim Point As XYZ = CType(FamilyInstance.Location, LocationPoint).Point
			AddFootingInstance(Point.X, Point.Y, Point.Z, FamilyInstance)
		End If
	End Sub

	Public Sub FindRevitFootingElements()
		Dim ElemTypeList As New List(Of System.Type) From {GetType(FamilyInstance)}
		' The query is limited to FamilyInstance, which the loop's cast relies on.
		Dim AllElemsList As IList(Of Element) = RevitUtl.GetAllElements(RevitUtl.TheRevitDocument, ElemTypeList)

		' Results of an earlier scan are cleared before footings are collected again.
		ReDim vRevitFootingX(0)
		ReDim vRevitFootingY(0)
		ReDim vRevitFootingZ(0)
		ReDim vRevitFootingRadius(0)
		ReDim vRevitFootingId(0)
		ReDim vRevitFootingExists(0)
		nRevitFootingAll = 0
		nRevitFooting = 0

		For Each TheFamilyInstance As FamilyInstance In AllElemsList
			If (TheFamilyInstance.StructuralType = StructuralTypeFooting) Then
				Revit_RegisterFooting(TheFamilyInstance)
			End If
		Next TheFamilyInstance
	End Sub


	Public Function SetSendOptions(useSmx As Boolean) As Boolean
		Dim OK As Boolean
		' An interactive run records the answer and options in the journal. A replay reads
		' them back, and a missing or non-"OK" item counts as Cancel.
		If (TheRevitJournal.UserInteraction()) Then
			Dim Dlg As OptionsBase
			If useSmx Then
				Dim dlgSmx = New SendOptionsSmx()
				Dlg = dlgSmx
				' Without a filter, selection-based sending does not apply, so the selection
				' choice is disabled.
				If TheFilter.NoFilter Then
					dlgSmx.RadioButtonSelCurrent.Enabled = False
					dlgSmx.RadioButtonSelEntire.Enabled = False
				End If
				If TheCommonOptions.IsFileMode Then
					dlgSmx.GroupBoxOptional.Enabled = False
					dlgSmx.GroupBoxDeadLoadCase.Enabled = False
				End If
			Else
				Dim dlgStd = New SendOptions()
				Dlg = dlgStd
				If TheFilter.NoFilter Then
					dlgStd.RadioButtonSelCurrent.Enabled = False
					dlgStd.RadioButtonSelEntire.Enabled = False
				End If
				If RobotMerge.CanMergeLinkedRTDFile1 Then
					dlgStd.GroupBoxDeadLoadCase.Enabled = False
				End If
			End If

			' Revit is activated before and after the modal dialog so focus returns to the
			' Revit window.
			RevitUtl.RevitAppActivate()
			Dim Answer As DialogResult
			Answer = Dlg.ShowDialog(RevitUtl.TheRevitI32Window)
			RevitUtl.RevitAppActivate()
			Progress.SetProgressHeader(My.Resources.R2R_SEND)
			OK = (Answer = DialogResult.OK)
			Dlg = Nothing

			If OK Then
				TheRevitJournal.StoreJournalItem("SendOptions.DlgResult", "OK")
				TheSendOptions.ToJournal()
				TheCommonOptions.ToJournal()
			Else
				TheRevitJournal.StoreJournalItem("SendOptions.DlgResult", "Cancel")
			End If
		Else
			Dim DlgResult As String = ""
			TheRevitJournal.RetrieveJournalItem("SendOptions.DlgResult", DlgResult)
			OK = False
			If (DlgResult = "OK") Then
				OK = True
				TheSendOptions.FromJournal()
				TheCommonOptions.FromJournal()
			End If
		End If

		Return OK
	End Function

	Public Function SetUpdateOptions(useSmx As Boolean) As Boolean
		Dim OK As Boolean
		If (TheRevitJournal.UserInteraction()) Then
			Dim Dlg As OptionsBase = New OptionsBase()
			If useSmx Then
				Dim dlgSmx As UpdateOptionsSmx = New UpdateOptionsSmx()
				Dlg = dlgSmx
				If TheFilter.NoFilter Then
					dlgSmx.RadioButtonSelCurrentRevit.Enabled = False
					dlgSmx.RadioButtonSelEntire.Enabled = False
				End If
				If (TheCommonOptions.IsFileMode) Then
					dlgSmx.GroupBoxOptional.Enabled = False
				End If
			Else
				Dim dlgStd = New UpdateOptions()
				Dlg = dlgStd
				If TheFilter.NoFilter Then
					dlgStd.RadioButtonSelCurrentRevit.Enabled = False
				End If
				dlgStd.ResultsEnabled = True
			End If


			RevitUtl.RevitAppActivate()
			Dim Answer As DialogResult
			Answer = Dlg.ShowDialog(RevitUtl.TheRevitI32Window)
			RevitUtl.RevitAppActivate()
			Progress.SetProgressHeader(My.Resources.R2R_UPDATE)
			OK = (Answer = DialogResult.OK)
			Dlg = Nothing

			If OK Then
				' This key is shared with SetUpdateResultsRevit, so both write and read the
				' same journal item.
				TheRevitJournal.StoreJournalItem("UpdateOptions.DlgResult", "OK")
				TheUpdateOptions.ToJournal()
				TheCommonOptions.ToJournal()
			Else
				TheRevitJournal.StoreJournalItem("UpdateOptions.DlgResult", "Cancel")
			End If
		Else
			Dim DlgResult As String = ""
			TheRevitJournal.RetrieveJournalItem("UpdateOptions.DlgResult", DlgResult)
			OK = False
			If (DlgResult = "OK") Then
				OK = True
				TheUpdateOptions.FromJournal()
				TheCommonOptions.FromJournal()
			End If
		End If
		Return OK
	End Function

	Public Sub SetNoUpdateResultsRevit()
		TheUpdateOptions.Reactions = False
		TheUpdateOptions.TheoreticalReinforcement = False
	End Sub

	Public Function SetUpdateResultsRevit(jurnalSupport As Boolean, AnalysisResultsAvailable As Boolean, RequiredReinforcementAvailable As Boolean) As Boolean
		' The dialogs are not visible when Revit runs in the invisible mode:
		'           the dialogs require a Windows handle - this is not available
		'           in this mode
		'           disable the check in such situation
		Dim UsrActionEnabled As Boolean = True
		' Without journal support, the dialog is always shown and the journal is neither
		' written nor read.
		If jurnalSupport Then
			UsrActionEnabled = TheRevitJournal.UserInteraction()
		End If

		If (UsrActionEnabled) Then
			Dim TransferSettings As RobotTransferSettings = New RobotTransferSettings()
			Dim Dlg As UpdateResults = New UpdateResults()

			TheUpdateOptions.FromParams()
			Dlg.AnalysisResultsEnabled = AnalysisResultsAvailable
			Dlg.RequiredReinforcementEnabled = RequiredReinforcementAvailable

			' Progress is hidden so it does not cover the dialog. It is shown again
			' afterwards, except in the epilog context.
			Progress.ProgressHide()
			RevitUtl.RevitAppActivate()

			Dlg.TransferSettings = TransferSettings
			Dlg.ShowDialog(RevitUtl.TheRevitI32Window)

			' SMX-2022-12281 - do not show progress in such case
			If Not (TransferEpilog.IsEpilog4RSAContext) Then
				Progress.ProgressShow()
			End If
			RevitUtl.RevitAppActivate()

			' SMX-2022-12281 - do not set progress header in such case
			If Not (TransferEpilog.IsEpilog4RSAContext) Then
				Progress.SetProgressHeader(My.Resources.R2R_UPDATE)
			End If

			' The reaction and reinforcement choices are copied back and stored with ToParams
			' even when the dialog is cancelled. Only the result text fields depend on
			' acceptance.
			SetUpdateResultsRevit = Not (Dlg.Cancelled)
			TheUpdateOptions.Reactions = TransferSettings.SendSettings.SendAnalysisResults
			TheUpdateOptions.TheoreticalReinforcement = TransferSettings.SendSettings.SendRequiredReinforcement
			TheUpdateOptions.ToParams()

			If (SetUpdateResultsRevit) Then
				Results.RES_AnalysisResultsModel = Dlg.TextBoxAnalysisResultsModel.Text
				Results.RES_AnalysisResultsAnalysis = Dlg.TextBoxAnalysisResultsAnalysis.Text
				Results.RES_AnalysisResultsDescription = Dlg.TextBoxAnalysisResultsDescription.Text
				Results.RES_RequiredReinforcementModel = Dlg.TextBoxRequiredReinforcementModel.Text
				Results.RES_RequiredReinforcementAnalysis = Dlg.TextBoxRequiredReinforcementAnalysis.Text
				Results.RES_RequiredReinforcementDescription = Dlg.TextBoxRequiredReinforcementDescription.Text
			End If

			Dlg = Nothing

			If (jurnalSupport) Then
				If (SetUpdateResultsRevit) Then
					TheRevitJournal.StoreJournalItem("UpdateOptions.DlgResult", "OK")
					TheUpdateOptions.ToJournal()
				Else
					TheRevitJournal.StoreJournalItem("UpdateOptions.DlgResult", "Cancel")
				End If
			End If
		Else
			Dim DlgResult As String = ""
			TheRevitJournal.RetrieveJournalItem("UpdateOptions.DlgResult", DlgResult)
			SetUpdateResultsRevit = False
			If (DlgResult = "OK") Then
				SetUpdateResultsRevit = True
				TheUpdateOptions.FromJournal()
			End If
		End If

		Return SetUpdateResultsRevit
	End Function

	Private Function GetProjectElevationOffset() As Double
		GetProjectElevationOffset = 0

		' Errors are suppressed; if no level is read, the result stays 0.
		On Error Resume Next
		Dim AllElemsList As IList(Of Element) = REXGeometryRvt.FilterElements(RevitUtl.TheRevitDocument, New Type() {GetType(Level)})
		Dim TheElement As Element

		For Each TheElement In AllElemsList
			If (TypeOf TheElement Is Level) Then
				Dim Level As Level = CType(TheElement, Level)
				' Only the first level returned is read, and its Elevation minus
				' ProjectElevation is used for the whole project. For example, 10 - 7 gives 3.
				GetProjectElevationOffset = Level.Elevation - Level.ProjectElevation
				Return GetProjectElevationOffset
			End If
		Next TheElement

		Return GetProjectElevationOffset
	End Function

	' Offset defined by projection elevation: define it before the start of the import and ask
	' at first open to identify the offset of Revit and RSA
	Private Sub UpdateOriginOffsetBeforeSend(ByRef AllElemsList As IList(Of Element))

		If (RevitUtl.TheRevitProjectInfoElement Is Nothing) Then
			Exit Sub
		End If

		Dim Value As String
		ProjectInfo.RetrieveRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)

		Dim Point As XYZ
		' On the first send, the offset is the negated origin point. For example, grids at X=5
		' and Y=-2 give an offset of (-5, 2, elevation offset).
		If (Value Is Nothing) Then
			' Define Relative Geometry Origin Offset
			Point = -FindRSTMinPoint(AllElemsList)
			Point = New XYZ(Point.X, Point.Y, GetProjectElevationOffset())
			clTransform.Instance.SetRST2RSAOffset(Point)
			Value = RevitUtl.XYZ2String(Point)

			ProjectInfo.StoreRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)
		Else
			Point = RevitUtl.String2XYZ(Value)

			Dim Z As Double = GetProjectElevationOffset()
			Dim SetValue As Boolean = False

			' The XY offset is fixed once it has been stored. Z follows the current level
			' setup and is written back only when it has changed.
			If (Z <> Point.Z) Then
				SetValue = True
			End If

			Point = New XYZ(Point.X, Point.Y, Z)
			clTransform.Instance.SetRST2RSAOffset(Point)

			If (SetValue) Then
				Value = RevitUtl.XYZ2String(Point)
				ProjectInfo.StoreRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)
			End If
		End If
	End Sub

	' Offset defined by projection elevation: as Revit offset is fixed/given, copy this value to RSA after opening
	Private Sub UpdateOriginOffsetAfterSend()
		If (RevitUtl.TheRevitProjectInfoElement Is Nothing) Then
			Exit Sub
		End If

		Dim Value As String
		ProjectInfo.RetrieveRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)

		' Nothing is written to RSA until UpdateOriginOffsetBeforeSend has stored a value in
		' the project info.
		If (Value IsNot Nothing) Then
			' Keep RSA origin offset synchronized with the sent file
			TheRobotParameters.SetProjectParameter("R2R Origin Offset", Value)
		End If
	End Sub

	' Offset not defined by project settings: RSA session-based - always ask about the offset
	' for particular session and revit project file
	Private Sub UpdateOriginOffsetBeforeUpdate()
		Dim Value As String = TheRobotParameters.GetProjectParameter("R2R Origin Offset")

		' An empty parameter means no offset, so the transform is reset to zero rather than
		' kept from an earlier run.
		If (Value = "") Then
			Value = RevitUtl.XYZ2String(New XYZ(0, 0, 0))
		End If

		Dim Point As XYZ = RevitUtl.String2XYZ(Value)

		' Use value in the revit tranform class - now ok even if units are different
		clTransform.Instance.SetRST2RSAOffset(Point)
	End Sub

	' Offset not defined by project settings: RSA session-based - always ask about the offset
	' for particular session and revit project file
	Private Sub UpdateOriginOffsetAfterUpdate()
		If (RevitUtl.TheRevitProjectInfoElement Is Nothing) Then
			Exit Sub
		End If

		Dim Value As String
		ProjectInfo.RetrieveRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)

		If (Value Is Nothing) Then
			Value = ""
		End If

		Dim TrimValue As String = Trim(Value)

		' An existing non-blank value in the Revit project is never overwritten here. Only a
		' missing or blank value is filled from RSA, or with zero.
		If (TrimValue = "") Then
			' Copy current RSA origin offset to Revit project file
			TrimValue = TheRobotParameters.GetProjectParameter("R2R Origin Offset")
			If (TrimValue Is Nothing) Then
				TrimValue = ""
			End If
			TrimValue = Trim(TrimValue)

			If (TrimValue = "") Then
				Value = RevitUtl.XYZ2String(New XYZ(0, 0, 0))
			Else
				Value = TrimValue
			End If

			ProjectInfo.StoreRobotProjectInfoItem("RM_R2R_OriginOffset", Value, RevitUtl.TheRevitProjectInfoElement)
		End If
	End Sub

	Private Sub StoreNewSessionIds()
		'Create a unique ID string for the current session
		Dim RSALinkSessionId As String = System.Guid.NewGuid.ToString

		'Update the RSA Session ID project parameter
		TheRobotParameters.SetProjectParameter("R2R Link Session ID", RSALinkSessionId)

		'Create list of session IDs according to new format ID11;ID10;ID1;
		Dim SessionIdList As String = ProjectInfo.RetrieveSessionIdList()
		' The list is kept newest first, so CheckSessionIdsMatch treats a match at position 0
		' as the latest session. Each GUID string is 36 characters plus the separator, so
		' 10000 characters hold about 270 complete IDs.
		SessionIdList = RSALinkSessionId & ";" & SessionIdList

		'Limit the list length to 10000 characters - assume that more sessions than 1000 in a single project will not happen
		Dim MaxRevitStringLength As Integer = 10000 'Limit for the maximum length of Revit strings (defined by Revit API, constant not in API)
		If SessionIdList.Length > MaxRevitStringLength Then
			' Cutting at a fixed length drops the oldest IDs and can leave the last ID
			' incomplete.
			SessionIdList = SessionIdList.Substring(0, MaxRevitStringLength)
		End If

		'Update the RSA Session ID list in the current RST document
		ProjectInfo.StoreSessionIdList(SessionIdList)
	End Sub

	' If there is no session it in the current RST document, at least create a list with a single ID
	Private Sub AddRSAId2EmptyRST()
		'Do not allow empty session IDs lists - always write an ID
		Dim RSALinkSessionId As String = TheRobotParameters.GetProjectParameter("R2R Link Session ID")
		Dim SessionIdList As String = ProjectInfo.RetrieveSessionIdList()
		' The ID is written only when the list is empty, so an existing history is kept.
		If SessionIdList.Length = 0 Then
			ProjectInfo.StoreSessionIdList(RSALinkSessionId & ";")
		End If
	End Sub

	' Several options:
	' No ID in RSA - this should not be possible, at least one ID is always added
	' No (matching) ID in RST - update is not possible
	' The first ID in the RST list matches the current RSA ID: OK, no warning
	' One of the following IDs in the RST list is matching the current RSA ID: the RSA model was created by modifying an older version (warning)
	Private Function CheckSessionIdsMatch() As CheckSessionIdResult
		'Get the RSA Session ID project parameter
		Dim RSASessionId As String = TheRobotParameters.GetProjectParameter("R2R Link Session ID")

		'Get the project info project parameter with the list of session IDs
		Dim SessionIdList As String = ProjectInfo.RetrieveSessionIdList()

		'Implement the 5 checking options
		If RSASessionId.Length = 0 Then
			Return CheckSessionIdResult.NoIdInRSA    'empty session ID, impossible situation, should throw exception
		ElseIf SessionIdList.Length = 0 Then
			Return CheckSessionIdResult.NoIdsInRST    'empty session ID list, impossible situation, should throw exception
		Else
			' This is a substring search over the whole list, so a match need not line up with
			' an entry boundary. Position 0 can only be the first entry.
			Dim IdPosition = SessionIdList.IndexOf(RSASessionId)
			If IdPosition = -1 Then
				Return CheckSessionIdResult.NoMatchInRST   'no ID in the list, error messsage, no update
			ElseIf IdPosition = 0 Then
				Return CheckSessionIdResult.LatestMatchInRST   'OK, update should proceed
			Else
				Return CheckSessionIdResult.OlderMatchInRST 'OK, but give warning message confirm
			End If
		End If

	End Function

	Private Sub UpdateMinPoint(p As XYZ, ByRef pMinPoint As XYZ)
		If (pMinPoint Is Nothing) Then
			pMinPoint = p
		Else

			' The point with the smallest X + Y wins. For example, (3, 2) with sum 5 replaces
			' (1, 5) with sum 6. The first point is always taken.
			If p.X + p.Y < pMinPoint.X + pMinPoint.Y Then
				pMinPoint = p
			End If
		End If
	End Sub

	Private Function FindRSTMinPoint(ByRef AllElemsList As IList(Of Element)) As XYZ
		Dim Origin As XYZ = New XYZ(0, 0, 0)
		Dim Point As XYZ
		Dim TheElement As Element

		For Each TheElement In AllElemsList
			If (TypeOf TheElement Is FamilyInstance) Then
				Dim ElemF = CType(TheElement, FamilyInstance)
			End If
		Next

		' Find the most extreme horizontal grid line and use that as origin
		If (Point Is Nothing) Then
			Dim xRet As Double = 1.0E+20
			Dim yRet As Double = 1.0E+20
			For Each TheElement In AllElemsList
				If (TypeOf TheElement Is Grid) Then
					Dim Grid As Autodesk.Revit.DB.Grid = TheElement
					If Not (Grid.IsCurved) Then
						Dim Line As Autodesk.Revit.DB.Line = CType(Grid.Curve, Autodesk.Revit.DB.Line)
						Dim Dir As XYZ = (Line.GetEndPoint(1) - Line.GetEndPoint(0)).Normalize
						' A grid whose direction is within ABS_EPS of the Y axis supplies an X
						' candidate; one near the X axis supplies a Y candidate. Other
						' directions are ignored.
						If (Math.Abs(Math.Abs(Dir.Y) - 1) < ABS_EPS) Then
							xRet = Math.Min(xRet, Line.GetEndPoint(0).X)
						ElseIf (Math.Abs(Math.Abs(Dir.X) - 1) < ABS_EPS) Then
							yRet = Math.Min(yRet, Line.GetEndPoint(0).Y)
						End If
					End If
				End If
			Next TheElement

			' Both an X and a Y grid are required; with only one direction the origin stays
			' (0, 0, 0). The value 1.0E+20 marks "not found".
			If (xRet < 1.0E+20) And (yRet < 1.0E+20) Then
				Point = New XYZ(xRet, yRet, 0)
			End If
		End If

		' If no grids were found, try to define the model space based on level main points!!!
		' address the cases when nodes are complete missing (MR1 or STAAD model or
		' extreme eccentricity/overlay models)
		If (Point Is Nothing) Then
			For Each TheElement In AllElemsList
				If (TypeOf TheElement Is Level) Then
				End If
			Next TheElement
		End If

		If (Point IsNot Nothing) Then
			Origin = Point
		End If

		Return Origin
	End Function

	Public Sub PreScanRSTElements()
		' Stored load data is reset before load cases are collected, so repeated scans do not
		' duplicate entries.
		Loads.LoadsInit()

		' Load cases and combinations
		Dim AllElemsList As IList(Of Element) = REXGeometryRvt.FilterElements(RevitUtl.TheRevitDocument, New Type() {GetType(LoadCase)})
		For Each TheElement In AllElemsList
			If (TypeOf TheElement Is LoadCase) Then
				Loads.LoadsAdd(TheElement)
			End If
		Next TheElement
	End Sub

End Module
