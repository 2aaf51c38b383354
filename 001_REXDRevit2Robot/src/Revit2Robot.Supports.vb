' Reads back and pushes analysis-model data between a Revit document and a Robot structure through
' the module's object, bar, node and label servers. Revit_UpdateElements walks Revit floors, walls
' and framing instances, resolves each to its current Robot panel or bar through the stored user
' number and unique id, and registers differences. It also writes section, member type, material,
' releases and gamma back to Revit, and queues elements whose Robot counterpart is gone.
' RM_AttributeElements copies family-instance attributes onto bars and then flushes its label and
' structural-type accumulators. The support routines create support and thickness labels only when
' the label server does not report the name. RM_PrepareSupports groups footing nodes by support
' name into one selection per label, and the module fields such as m_ObjNumber, m_UniqueId and the
' delete list are rewritten per element, so each step depends on the ones before it.
Option Compare Text
Option Explicit On

Partial Module Revit2Robot
    ''' <summary>
    ''' nUpdatedElements is raised only by a successful section replacement, and the delete list and
    ''' TheObjectRUIDs/TheBarRUIDs are changed through module state rather than parameters.
    ''' dTRCElements receives bar number to element pairs when theoretical reinforcement is
    ''' requested, and Dictionary.Add throws if a bar number is already a key.
    ''' </summary>
    Private Sub Revit_UpdateElements(ByRef nUpdatedElements As Integer, _
                                     ByRef nElem2Process As Integer, _
                                     ByRef vElem2Process() As Autodesk.Revit.DB.ElementId,
                                     ByVal dTRCElements As Dictionary(Of Integer, Autodesk.Revit.DB.Element),
                                     ByVal UpdateFromPartialSend As Boolean)
        Dim StringUtl As New clStringUtl
        Dim sRName As String
        Dim i As Integer
        Dim iAlias As Integer
        Dim elem As Autodesk.Revit.DB.Element
        Dim fl As Autodesk.Revit.DB.Floor
        Dim wall As Autodesk.Revit.DB.Wall
        Dim fi As Autodesk.Revit.DB.FamilyInstance
        Dim uniqueIDParam As Autodesk.Revit.DB.Parameter
        Dim isBeamOrRCFrame, isColumnOrRCFrame, isBraceOrRCFrame As Boolean
        Dim usingRCLabel1, usingRCLabel2, usingRCLabel3, usingRCLabel4, usingRCLabel5, usingRCLabel6, usingRCLabel7, usingRCLabel8 As Boolean

        Dim robObj As RobotOM.IRobotDataObject
        Dim RobotLabel As RobotOM.RobotLabel
        Dim RobotBar As RobotOM.RobotBar
        Dim sectdata As RobotOM.RobotBarSectionData
        Dim sStr As String

        Progress.SetProgressStage(My.Resources.R2R_ProgUpdateElems, 0, True)
        Progress.ProgressSteps = nElem2Process
        ' All eight gate flags are set True here and not changed afterwards, so every gated block
        ' below runs for any element that matches its type test.
        usingRCLabel1 = True : usingRCLabel2 = True : usingRCLabel3 = True
        usingRCLabel4 = True : usingRCLabel5 = True : usingRCLabel6 = True
        usingRCLabel7 = True : usingRCLabel8 = True
        For i = 0 To nElem2Process - 1
            elem = TheRevitDocument.GetElement(vElem2Process(i))
            ' The current element is published in m_RevitElement before any other work on it,
            ' including when GetElement returned Nothing.
            m_RevitElement = elem
            If elem IsNot Nothing Then
                If elem.Category IsNot Nothing Then
                    ' The counter shown is nUpdatedElements + 1, not the loop index, so the
                    ' displayed number advances only after a section has actually been replaced.
                    Progress.SetProgressStage(My.Resources.R2R_ProgUpdateElem & ": " & Format(nUpdatedElements + 1, "") & " - " & elem.Category.Name, elem.Id.Value, False)
                End If
            End If
            ' These resets are needed because at most one of fl, wall or fi is assigned below, and
            ' a value left from the previous element would otherwise send this element into the
            ' wrong block.
            fl = Nothing : wall = Nothing : fi = Nothing
            isBeamOrRCFrame = False : isColumnOrRCFrame = False : isBraceOrRCFrame = False
            m_zOffset = 0.0
            If TypeOf elem Is Autodesk.Revit.DB.Floor Then
                fl = elem
            ElseIf TypeOf elem Is Autodesk.Revit.DB.Wall Then
                wall = elem
            ElseIf TypeOf elem Is Autodesk.Revit.DB.FamilyInstance Then
                fi = elem
                ' StructuralType has a single value, so at most one flag becomes True; other
                ' family instances, such as footings, leave all three False and skip the bar
                ' block.
                If fi.StructuralType = StructuralTypeBeam Then
                    isBeamOrRCFrame = True
                End If
                If fi.StructuralType = StructuralTypeColumn Then
                    isColumnOrRCFrame = True
                End If
                If fi.StructuralType = StructuralTypeBrace Then
                    isBraceOrRCFrame = True
                End If
            End If
            ' ziskaj uzivatelske cislo robotu
            m_ObjNumber = 0
            ' When the user number parameter holds a double, AsInteger gives 0 and the AsDouble
            ' fallback is assigned to the Integer field, so a stored 12.0 becomes 12.
            uniqueIDParam = TheRevitParameters.GetUserNumberParameterByGUID(elem)
            If uniqueIDParam IsNot Nothing Then
                m_ObjNumber = uniqueIDParam.AsInteger()
                If m_ObjNumber = 0 Then m_ObjNumber = uniqueIDParam.AsDouble()
                If m_ObjNumber = 0 Then
                End If
            Else
                ' With no parameter found, the flag is raised and m_ObjNumber stays 0.
                m_RMParamNotFound = True
            End If
            m_UniqueId = 0
            ' A partial send takes the Robot unique id from TheRobotParameters; otherwise it is
            ' read from the Revit parameter, and only for elements that are not copies.
            If UpdateFromPartialSend Then
                ' ziskaj unikatne ID robotu
                m_UniqueId = TheRobotParameters.RSTId2RMRuid(elem)
                If m_UniqueId > 0 Then
                    ' Keys are built with Str, which puts a leading space before positive numbers
                    ' (Str(57) gives " 57"), so every lookup into RobotElemUsedSet must use the
                    ' same form; only the first element seen with a given id is mapped.
                    If Not RobotElemUsedSet.Exists(Str(m_UniqueId)) Then
                        RobotElemUsedSet.Add(Str(m_UniqueId), Str(m_ObjNumber))
                        TheMapping.InsertRMRSEntries(m_UniqueId, elem.Id.Value)
                    End If
                End If
            Else
                uniqueIDParam = Nothing
                ' A copied element gets no unique id parameter, so m_UniqueId stays 0 and the
                ' element is skipped entirely by the test below.
                If Not TheRevitParameters.IsCopiedRevitElement(elem) Then uniqueIDParam = TheRevitParameters.GetUniqueIDParameterByGUID(elem)
                If uniqueIDParam IsNot Nothing Then
                    ' ziskaj unikatne ID robotu
                    m_UniqueId = uniqueIDParam.AsInteger()
                    If m_UniqueId = 0 Then m_UniqueId = uniqueIDParam.AsDouble()
                    If m_UniqueId > 0 Then
                        If Not RobotElemUsedSet.Exists(Str(m_UniqueId)) Then
                            RobotElemUsedSet.Add(Str(m_UniqueId), Str(m_ObjNumber))
                            TheMapping.InsertRMRSEntries(m_UniqueId, elem.Id.Value)
                            ' ID parameters are registered only on the full-update path, and only
                            ' for an id not seen before in this run.
                            TheRevitParameters.RegisterIDParameters(elem)
                        End If
                    End If
                End If
            End If
            ' An element without a unique id is neither compared, updated nor queued for deletion.
            If m_UniqueId <> 0 Then
                '       panely, plosne zakladanie
                If ((usingRCLabel1 And fl IsNot Nothing) Or (usingRCLabel2 And wall IsNot Nothing)) Then
                    robObj = Nothing
                    Dim UniqueIDObject As Integer = 0
                    ' Only when the COM layer reports correct RUIDs is the unique id translated
                    ' into the object's current number; otherwise the unique id itself is used as
                    ' the number.
                    If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                        UniqueIDObject = m_ObjServ.FindWithId(m_UniqueId)
                    Else
                        UniqueIDObject = m_UniqueId
                    End If
                    If Not UpdateFromPartialSend Then
                        ' When Robot renumbered the panel, for example stored 12 but found as 15,
                        ' the log shows "12 -> 15", the Revit ID parameters are rewritten to 15
                        ' and an extra update is signalled; a partial send takes the new number
                        ' silently.
                        If UniqueIDObject <> m_ObjNumber Then
                            TheLog.Add(My.Resources.R2R_InfoObjUserNumberChanged & ": " & Trim(Str(m_ObjNumber)) & " -> " & Trim(Str(UniqueIDObject)), elem.Id.Value, False, False, True)
                            m_ObjNumber = UniqueIDObject
                            TheRevitParameters.SetIDParameters(elem, m_ObjNumber, m_UniqueId)
                            RevitUtlCommon.SignalOtherUpdate()
                        End If
                    Else
                        m_ObjNumber = UniqueIDObject
                    End If
                    ' Limiting the update to the current Robot selection zeroes the number of a
                    ' panel outside it before the existence check below.
                    If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                        If Not TheRobotObjectSelection.Contains(m_ObjNumber) Then
                            m_ObjNumber = 0
                        End If
                    End If
                    If m_ObjServ.Exist(m_ObjNumber) Then
                        robObj = m_ObjServ.Get(m_ObjNumber)
                    Else
                        ' ReDim Preserve to nElem2Delete keeps one spare slot at the end: going
                        ' from 0 to 1 gives upper bound 1, with the id stored at index 0.
                        nElem2Delete = nElem2Delete + 1
                        ReDim Preserve vElem2Delete(nElem2Delete)
                        vElem2Delete(nElem2Delete - 1) = elem.Id
                        TheObjectRUIDs.Remove(m_UniqueId)
                    End If
                    ' Storey update data is collected before the storey name is asked for, and the
                    ' name is then passed to the panel change comparison.
                    If robObj IsNot Nothing Then
                        If fl IsNot Nothing Then
                            Storeys.StoreysCollectUpdateInfo(robObj, fl)
                        ElseIf wall IsNot Nothing Then
                            Storeys.StoreysCollectUpdateInfo(robObj, wall)
                        End If
                        sRName = Storeys.StoreysGetRMStoreyName4Object(robObj.Number)
                        ' uloz zmeny
                        TheChangesColector.CompareElementsAndRegisterPanelChanges(elem, robObj, sRName)
                        ' nastav labely
                        ProjectInfo.StoreRobotObjectLabels(robObj, elem)
                    End If
                End If
                '       pruty, priradenie profilov a materialov
                If ((usingRCLabel3) And (isBeamOrRCFrame Or isColumnOrRCFrame Or isBraceOrRCFrame)) Then
                    RobotLabel = Nothing
                    RobotBar = Nothing
                    Dim UniqueIDBar As Integer = 0
                    ' Same translation as for panels, but through the bar server.
                    If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                        UniqueIDBar = m_BarServ.FindWithId(m_UniqueId)
                    Else
                        UniqueIDBar = m_UniqueId
                    End If
                    ' Here the selection is tested on the translated bar number before the
                    ' renumbering check; zeroing both values makes them equal, so no renumbering
                    ' is logged for a bar outside the selection.
                    If TheUpdateOptions.Selection = clUpdateOptions.SelectionEnum.CurrentRobotSelection Then
                        If Not TheRobotObjectSelection.Contains(UniqueIDBar) Then
                            UniqueIDBar = 0
                            m_ObjNumber = 0
                        End If
                    End If
                    If Not UpdateFromPartialSend Then
                        If UniqueIDBar <> m_ObjNumber Then
                            TheLog.Add(My.Resources.R2R_InfoBarUserNumberChanged & ": " & Trim(Str(m_ObjNumber)) & " -> " & Trim(Str(UniqueIDBar)), elem.Id.Value, False, False, True)
                            m_ObjNumber = UniqueIDBar
                            TheRevitParameters.SetIDParameters(elem, m_ObjNumber, m_UniqueId)
                            RevitUtlCommon.SignalOtherUpdate()
                        End If
                    Else
                        m_ObjNumber = UniqueIDBar
                    End If
                    ' A bar that no longer exists leaves RobotBar as Nothing, and the element is
                    ' queued for deletion in the Else branch further down.
                    If m_BarServ.Exist(m_ObjNumber) Then
                        RobotBar = m_BarServ.Get(m_ObjNumber)
                    End If
                    If RobotBar IsNot Nothing Then
                        sRName = Storeys.StoreysGetRMStoreyName4Object(RobotBar.Number)

                        ' Geometry changes are compared only when both end nodes exist; the labels
                        ' below are stored either way.
                        Dim iNodeStart As Integer = RobotBar.Start.Node
                        Dim iNodeEnd As Integer = RobotBar.End.Node
                        If m_NodServ.Exist(iNodeStart) And m_NodServ.Exist(iNodeEnd) Then
                            Dim robNodeStart As RobotOM.RobotNode
                            Dim robNodeEnd As RobotOM.RobotNode
                            Dim dNodeStart(3) As Double
                            Dim dNodeEnd(3) As Double
                            robNodeStart = m_NodServ.Get(iNodeStart)
                            ' Node coordinates are converted from the Robot system to the Revit
                            ' system into slots 0 to 2; the arrays have four elements and slot 3
                            ' is not used.
                            clTransform.Instance.PointRSA2RST(robNodeStart.X, robNodeStart.Y, robNodeStart.Z, dNodeStart(0), dNodeStart(1), dNodeStart(2))
                            robNodeEnd = m_NodServ.Get(iNodeEnd)
                            clTransform.Instance.PointRSA2RST(robNodeEnd.X, robNodeEnd.Y, robNodeEnd.Z, dNodeEnd(0), dNodeEnd(1), dNodeEnd(2))
                            TheChangesColector.CompareElementsAndRegisterBarChanges(fi, RobotBar.Number, sRName, dNodeStart, dNodeEnd)
                        End If
                        ProjectInfo.StoreRobotBarLabels(RobotBar, elem)
                        ' The section label is captured here but applied only after this block, so
                        ' it stays Nothing whenever the bar was not found.
                        If RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION) Then
                            RobotLabel = RobotBar.GetLabel(RobotOM.IRobotLabelType.I_LT_BAR_SECTION)
                        End If
                        If usingRCLabel4 Then
                            If RobotBar.HasLabel(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE) Then
                                Dim structTypeLabel As Autodesk.Revit.DB.Structure.StructuralType = 0
                                Dim structUsageLabel As Autodesk.Revit.DB.Structure.StructuralInstanceUsage = 0
                                ' The -1 start value keeps the analyze-as step below from running
                                ' unless the label lookup sets a value of 0 or more.
                                Dim analyzeAsLabel As Autodesk.Revit.DB.Structure.AnalyzeAs = -1
                                RM_RDimLabelsGetRevitTypes(RobotBar.GetLabelName(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE), _
                                                           structTypeLabel, structUsageLabel, analyzeAsLabel)
                                ' A member-type label meant for another structural type is
                                ' ignored; the structural type itself is never changed here.
                                If structTypeLabel = fi.StructuralType Then
                                    Dim InstanceUsage As Autodesk.Revit.DB.Structure.StructuralInstanceUsage = Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Column
                                    InstanceUsage = RevitUtl.SafeGetStructuralUsage(fi)
                                    ' Usage is written only when the label gives a nonzero usage
                                    ' other than Brace that differs from the instance's current
                                    ' usage, so a Brace usage is never pushed.
                                    If structUsageLabel <> 0 And structUsageLabel <> Autodesk.Revit.DB.Structure.StructuralInstanceUsage.Brace AndAlso structUsageLabel <> InstanceUsage Then
                                        TheLog.Add(My.Resources.R2R_InfoStructuralUsageChanged & " " & Trim(Str(m_ObjNumber)), elem.Id.Value, False, False, True)
                                        ' uniqueIDParam is reused to hold the structural usage
                                        ' parameter.
                                        uniqueIDParam = TheRevitParameters.GetParameterByEnum(fi, Autodesk.Revit.DB.BuiltInParameter.INSTANCE_STRUCT_USAGE_PARAM, "Structural usage")
                                        If uniqueIDParam IsNot Nothing Then
                                            Dim iValue As Integer = structUsageLabel
                                            If Not uniqueIDParam.IsReadOnly Then
                                                uniqueIDParam.Set(iValue)
                                                ' The value is read back after Set, and the element
                                                ' is marked as updated only when Revit actually kept
                                                ' it.
                                                If uniqueIDParam.AsInteger() = iValue Then
                                                    RevitUtlCommon.InsertUpdatedElement(elem)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The parameter is fetched only for a valid analyze-as value,
                                    ' and the AndAlso chain on the next line keeps a stale
                                    ' parameter from an earlier step from being compared.
                                    If analyzeAsLabel >= 0 Then uniqueIDParam = TheRevitParameters.GetParameterByEnum(fi, Autodesk.Revit.DB.BuiltInParameter.STRUCTURAL_ANALYZES_AS, "Analyze As")
                                    If analyzeAsLabel >= 0 AndAlso uniqueIDParam IsNot Nothing AndAlso uniqueIDParam.AsInteger() <> analyzeAsLabel Then
                                        TheLog.Add(My.Resources.R2R_InfoAnalyzeAsChanged & " " & Trim(Str(m_ObjNumber)), elem.Id.Value, False, False, True)
                                        If Not uniqueIDParam.IsReadOnly Then
                                            uniqueIDParam.Set(analyzeAsLabel)
                                            If uniqueIDParam.AsInteger() = analyzeAsLabel Then
                                                RevitUtlCommon.InsertUpdatedElement(elem)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        '       ziskaj material z R-M
                        If usingRCLabel5 Then
                            ' Material, releases and the bar gamma factor are each pulled from the
                            ' Robot bar onto the family instance.
                            SetRevitMaterial(RobotBar, fi)
                        End If
                        If usingRCLabel7 Then
                            UpdateRevitRelease(RobotBar, fi)
                        End If
                        '       faktor gamma pruta
                        If usingRCLabel8 Then
                            RobotBarGamma2FamilyInstance(RobotBar, fi)
                        End If
                        'mapovanie geometrie a TRC?
                        If TheUpdateOptions.TheoreticalReinforcement Then
                            ' Bar-to-element pairs are collected for theoretical reinforcement
                            ' mapping after this loop.
                            dTRCElements.Add(RobotBar.Number, elem)
                        End If
                        '       ulozit zmeny do modelu Revit
                        If (isBeamOrRCFrame Or isColumnOrRCFrame) Then
                            ' Storey update data is collected for beams and columns only; braces
                            ' are left out.
                            Storeys.StoreysCollectUpdateInfo(RobotBar, fi)
                        End If
                    Else
                        ' Same queuing as for missing panels, but the unique id is removed from
                        ' the bar id set.
                        nElem2Delete = nElem2Delete + 1
                        ReDim Preserve vElem2Delete(nElem2Delete)
                        vElem2Delete(nElem2Delete - 1) = elem.Id
                        TheBarRUIDs.Remove(m_UniqueId)
                    End If
                    ' upravit profil
                    If usingRCLabel6 And RobotLabel IsNot Nothing Then
                        Dim bChangeSection As Boolean = False
                        ' Geometry text is stripped from the label name, and both names pass
                        ' through NoSpaces so they are compared in the same form.
                        Dim newsectName As String = StripRMSectionLabelGeom(RobotLabel.Name)
                        Dim revitsectName As String = StringUtl.NoSpaces(newsectName)
                        If revitsectName <> StringUtl.NoSpaces(fi.Name) Then
                            bChangeSection = True
                            ' A different name alone does not force a change: the Revit alias
                            ' found by FindRevitAlias, or any nonempty alias numbered 1 to
                            ' AliasCount on the section data, that equals the instance name
                            ' cancels the replacement.
                            If RobotCOMVersion.RM_IsCOMWithSectionAlias Then
                                sectdata = RobotLabel.Data
                                If sectdata IsNot Nothing Then
                                    Dim aliasRevitCurSectName As String = ""
                                    If RobotCOMVersion.RM_IsCOMWithMultipleSectionAlias Then
                                        ' ak existuju viacnasobne aliasy
                                        If SectionsCommon.FindRevitAlias(sectdata, aliasRevitCurSectName) Then
                                            revitsectName = aliasRevitCurSectName
                                            If revitsectName = StringUtl.NoSpaces(fi.Name) Then
                                                bChangeSection = False
                                            End If
                                        End If
                                    End If
                                    If bChangeSection Then
                                        For iAlias = 1 To sectdata.AliasCount
                                            revitsectName = sectdata.GetAlias(iAlias)
                                            If revitsectName <> "" AndAlso revitsectName = StringUtl.NoSpaces(fi.Name) Then
                                                bChangeSection = False
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                        If bChangeSection Then
                            ' The old name is kept in sStr before ReplaceSection changes fi, and
                            ' sRName is reused from storey name to new section name for the log
                            ' and SectionsAddName.
                            sStr = fi.Name
                            sRName = newsectName
                            If RevitUtl.ReplaceSection(RobotBar, fi) Then
                                ' zmena materialu ?
                                If usingRCLabel5 Then
                                    ' Material is applied again after the section swap, since the
                                    ' instance now carries the new section.
                                    SetRevitMaterial(RobotBar, fi)
                                End If
                                RevitUtlCommon.InsertUpdatedElement(fi)
                                TheLog.Add(My.Resources.R2R_InfoSectionChanged & " " & Trim(Str(m_ObjNumber)) & ": " & sStr & " -> " & sRName, elem.Id.Value, False, False, True)
                                SectionsAddName(m_ObjNumber, fi.Id, sRName, sRName, sStr, True, False)
                                nUpdatedElements = nUpdatedElements + 1
                            Else
                                ' On failure, the warning carries the label's section name, the
                                ' failure flag is raised for later reporting, and the name is
                                ' recorded with an empty old name and False.
                                TheLog.AddWarning(My.Resources.R2R_WarnSectionChangeFailed & " " & Trim(Str(m_ObjNumber)) & ". " & My.Resources.R2R_SectionName & ": " & newsectName, elem.Id.Value)
                                m_SectionNotReplaced = True
                                SectionsAddName(m_ObjNumber, fi.Id, newsectName, sRName, "", False, False)
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        ' Zero steps ends the counted stage.
        Progress.ProgressSteps = 0
    End Sub
    ''' <summary>
    ''' Resets ID parameters on footings, but only for unfiltered or whole-project sends, and gives
    ''' the bars of beams, columns and braces their attributes. The three accumulators are flushed
    ''' after the loop, member-type labels first and structural types last.
    ''' </summary>
    Private Sub RM_AttributeElements(ByRef nElem2Process As Integer, _
                                     ByRef vElem2Process() As Autodesk.Revit.DB.ElementId,
                                     ByRef vElem2ProcessRobotUNum() As Integer, _
                                     ByRef vElem2ProcessOneToManyRobotUNums As Dictionary(Of Integer, List(Of Integer)), _
                                     ByRef vElem2ProcessRobotRuid() As Integer)
        Dim i As Integer
        Dim elem As Autodesk.Revit.DB.Element
        Dim structtypeacc As clRMStructuralTypeAcc
        Dim setlabelacc As clRMSetLabelAcc
        Dim UnSetRSModelIdAcc As clRMSetLabelAcc

        ' Member-type and reinforcement-parameter labels and structural types are only registered
        ' while the loop runs, and they take effect when the accumulators are flushed after it.
        structtypeacc = New clRMStructuralTypeAcc
        setlabelacc = New clRMSetLabelAcc(RobotOM.IRobotLabelType.I_LT_MEMBER_TYPE)
        UnSetRSModelIdAcc = New clRMSetLabelAcc(RobotOM.IRobotLabelType.I_LT_MEMBER_REINFORCEMENT_PARAMS)

        ' Only a filtered current-selection send grows the unique-id array to nElem2Process;
        ' otherwise it keeps its size, and the UBound guard in the loop skips indices past its
        ' end.
        If TheFilter.NoFilter = False And TheSendOptions.Selection = clSendOptions.SelectionEnum.CurrentSelection Then
            ReDim Preserve vElem2ProcessRobotRuid(nElem2Process)
        End If
        Progress.ProgressSteps = nElem2Process
        For i = 0 To nElem2Process - 1
            elem = TheRevitDocument.GetElement(vElem2Process(i))
            m_RevitElement = elem
            If elem IsNot Nothing Then
                If elem.Category IsNot Nothing Then
                    Progress.SetProgressStage(My.Resources.R2R_ProgAttrElem & ": " & Format(i + 1, "") & "/" & Format(nElem2Process, "") & " - " & elem.Category.Name, elem.Id.Value, True)
                End If
            End If
            If TypeOf elem Is Autodesk.Revit.DB.FamilyInstance Then
                If CType(elem, Autodesk.Revit.DB.FamilyInstance).StructuralType = StructuralTypeFooting Then
                    ' ID parameters are reset on footings only for unfiltered or entire-project
                    ' sends, which are the same cases in which bar IDs are written below.
                    If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                        ' resetovat ID parametre na fundamentoch
                        TheRevitParameters.ResetIDParameters(elem)
                    End If
                End If
            End If
            ' The bars made for a beam, column or brace get its structural type, rotation,
            ' releases and offsets; the element keeps the number and unique id of its last bar.
            If TypeOf elem Is Autodesk.Revit.DB.FamilyInstance AndAlso vElem2ProcessOneToManyRobotUNums.ContainsKey(i) Then
                Dim FamilyInstance As Autodesk.Revit.DB.FamilyInstance = CType(elem, Autodesk.Revit.DB.FamilyInstance)
                Dim Rotation As Double
                ' Every bar made for the element gets the same rotation, releases and offsets; the
                ' rotation is computed again for each bar from the same instance.
                For Each BarNumber As Integer In vElem2ProcessOneToManyRobotUNums(i)
                    Dim Bar As RobotOM.RobotBar = m_BarServ.Get(BarNumber)
                    RM_RegisterFamilyInstanceStructuralType(Bar, FamilyInstance, structtypeacc)
                    Gamma.RotationRST2RSA(FamilyInstance, Rotation, Nothing)
                    ' Gamma.RotationRST2RSA converts the Revit rotation into the Robot gamma angle
                    ' applied to the bar.
                    Bar.Gamma = Rotation
                    Releases.AddBarRelease(Bar, FamilyInstance)
                    ' The analytical-offset option is passed for both offset arguments of
                    ' AddBarOffset.
                    Offsets.AddBarOffset(Bar, FamilyInstance, TheSendOptions.AnalyticalOffsets, TheSendOptions.AnalyticalOffsets)
                    vElem2ProcessRobotUNum(i) = BarNumber
                    If i <= UBound(vElem2ProcessRobotRuid) Then vElem2ProcessRobotRuid(i) = Bar.UniqueId
                    If TheFilter.NoFilter Or TheSendOptions.Selection = clSendOptions.SelectionEnum.EntireProject Then
                        TheRevitParameters.SetIDParameters(elem, BarNumber, Bar.UniqueId)
                    End If
                Next
            End If
        Next i
        setlabelacc.SetRegisteredLabels()
        UnSetRSModelIdAcc.SetRegisteredLabels()
        structtypeacc.SetRegisteredStructuralTypes()
        Progress.ProgressSteps = 0
    End Sub
    ''' <summary>
    ''' Clear, then zero for all six rotation and translation states, and RM_CreateSupport converts
    ''' each state through Revit2RobotState.
    ''' </summary>
    Public Sub RM_CreateFootingSupport(ByVal name As String)
        Dim bcSupport As clBoundaryCondition

        bcSupport = New clBoundaryCondition
        bcSupport.Clear()
        bcSupport.RXState = 0 : bcSupport.RYState = 0 : bcSupport.RZState = 0
        bcSupport.UXState = 0 : bcSupport.UYState = 0 : bcSupport.UZState = 0
        RM_CreateSupport(name, bcSupport)
    End Sub
    Private Function Revit2RobotState(ByVal state As Integer) As Integer
        ' Thin wrapper so that every state passed to the label goes through the shared
        ' boundary-condition conversion.
        Revit2RobotState = BoundaryConditions.SupportRevit2RobotState(state)
    End Function
    ''' <summary>
    ''' When IsAvailable reports the name for this label type, nothing is created or changed;
    ''' otherwise a new label is filled and must be stored to take effect.
    ''' </summary>
    Public Sub RM_CreateSupport(ByVal name As String, ByRef BoundaryCondition As clBoundaryCondition,
                                Optional supportType As RobotOM.IRobotLabelType = RobotOM.IRobotLabelType.I_LT_SUPPORT)
        Dim RobotLabel As RobotOM.RobotLabel
        Dim RobotData As RobotOM.RobotNodeSupportData

        If Not m_LabServ.IsAvailable(supportType, name) Then
            RobotLabel = m_LabServ.Create(supportType, name)
            If RobotLabel Is Nothing = False Then
                RobotData = RobotLabel.Data

                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_RX, Revit2RobotState(BoundaryCondition.RXState))
                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_RY, Revit2RobotState(BoundaryCondition.RYState))
                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_RZ, Revit2RobotState(BoundaryCondition.RZState))
                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_UX, Revit2RobotState(BoundaryCondition.UXState))
                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_UY, Revit2RobotState(BoundaryCondition.UYState))
                RobotData.SetFixed(RobotOM.IRobotNodeSupportFixingDirection.I_NSFD_UZ, Revit2RobotState(BoundaryCondition.UZState))

                ' Translation values go to the K stiffnesses and rotation values to the H
                ' stiffnesses.
                RobotData.KX = BoundaryCondition.UX
                RobotData.KY = BoundaryCondition.UY
                RobotData.KZ = BoundaryCondition.UZ
                RobotData.HX = BoundaryCondition.RX
                RobotData.HY = BoundaryCondition.RY
                RobotData.HZ = BoundaryCondition.RZ
                ' Type 2 makes the support elastic over a surface and type 1 elastic along a line,
                ' both in local coordinates; any other type keeps the label's default settings.
                If BoundaryCondition.Type = 2 Then
                    RobotData.ElasticSurface = True
                    RobotData.GlobalCoordSystem = False
                ElseIf BoundaryCondition.Type = 1 Then
                    RobotData.ElasticLinear = True
                    RobotData.GlobalCoordSystem = False
                End If

                ' Store commits the filled label data; without it, the created label is not saved
                ' with the settings above.
                m_LabServ.Store(RobotLabel)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Overload that uses the REVIT_FOOTING name, for a support attached on its own.
    ''' </summary>
    Public Sub RM_CreateFootingSupport()
        '   samostatny attach podoprenia
        RM_CreateFootingSupport(REVIT_FOOTING)
    End Sub
    ''' <summary>
    ''' SelString is a space-separated list of node numbers, as built in RM_PrepareSupports, and the
    ''' support label with this name is assigned to every node in it.
    ''' </summary>
    Public Sub RM_SetFootingSupport(ByVal name As String, ByVal SelString As String)
        Dim RobotSelection As RobotOM.RobotSelection

        RobotSelection = Revit2RobotRSAOnly.TheRobotStructure.Selections.Create(RobotOM.IRobotObjectType.I_OT_NODE)
        RobotSelection.Clear()
        RobotSelection.FromText(SelString)

        m_NodServ.SetLabel(RobotSelection, RobotOM.IRobotLabelType.I_LT_SUPPORT, name)
    End Sub

    ''' <summary>
    ''' Groups footing nodes by support name into one Robot selection per label; a footing with a
    ''' boundary condition within its radius gets no support and has its RS id parameter reset
    ''' instead.
    ''' </summary>
    Public Sub RM_PrepareSupports(ByRef nRobotNodeSupport2Process As Integer, _
                                  ByRef vRobotNodeSupport2Process() As Long, ByRef vRobotNodeSupportRadius() As Double, _
                                  ByRef vRevitFootingId() As Autodesk.Revit.DB.ElementId, _
                                  ByRef vRevitSupportName() As String, ByRef vRevitSupportX() As Double, ByRef vRevitSupportY() As Double, ByRef vRevitSupportZ() As Double, _
                                  ByRef isWallFoundation As Boolean)
        Dim sSel As String = ""
        Dim i, j As Integer
        Dim processed() As Boolean
        Dim processed2() As String
        Dim BoundaryCondition As clBoundaryCondition
        Dim pnt(3) As Double

        ' The default footing label exists before any grouping when a wall foundation is involved.
        If isWallFoundation Then
            RM_CreateFootingSupport()
        End If

        ' The block also runs with no support nodes when boundary-condition points exist; the loop
        ' is then empty, but boundary conditions are still defined in Robot.
        If (nRobotNodeSupport2Process > 0 Or nBoundaryConditionPnt > 0) Then
            Progress.SetProgressStage(My.Resources.R2R_ProgDefSupports, 0, True)
            ' processed marks nodes already placed in a selection or reset, and processed2
            ' receives, from FindAdjacentNodes, extra node numbers found near each support node.
            ReDim processed(nRobotNodeSupport2Process)
            ReDim processed2(nRobotNodeSupport2Process)
            FindAdjacentNodes(nRobotNodeSupport2Process, vRobotNodeSupport2Process, vRobotNodeSupportRadius, _
                              vRevitSupportX, vRevitSupportY, vRevitSupportZ, processed2)
            BoundaryConditionsDefineInRM(m_NodServ, m_LabServ)
            Progress.ProgressSteps = nRobotNodeSupport2Process
            For i = 0 To nRobotNodeSupport2Process - 1
                If processed(i) = False Then
                    processed(i) = True
                    pnt(0) = vRevitSupportX(i) : pnt(1) = vRevitSupportY(i) : pnt(2) = vRevitSupportZ(i)
                    BoundaryCondition = BoundaryConditions.GetBoundaryConditionWithinRange(pnt, vRobotNodeSupportRadius(i))
                    If BoundaryCondition Is Nothing Then
                        ' For example, nodes 4 and 9 that both carry "F1", with adjacent text "5"
                        ' for node 4, give the selection "4 5 9".
                        sSel = Format(vRobotNodeSupport2Process(i), "")
                        If Trim(processed2(i)) <> "" Then sSel = sSel & " " & Trim(processed2(i))
                        For j = i + 1 To nRobotNodeSupport2Process - 1
                            ' Later nodes with the same support name are marked processed either
                            ' way, so they never start their own group.
                            If vRevitSupportName(i) = vRevitSupportName(j) Then
                                processed(j) = True
                                pnt(0) = vRevitSupportX(j) : pnt(1) = vRevitSupportY(j) : pnt(2) = vRevitSupportZ(j)
                                BoundaryCondition = BoundaryConditions.GetBoundaryConditionWithinRange(pnt, vRobotNodeSupportRadius(j))
                                If BoundaryCondition Is Nothing Then
                                    sSel = sSel & " " & Format(vRobotNodeSupport2Process(j), "")
                                    If Trim(processed2(j)) <> "" Then sSel = sSel & " " & Trim(processed2(j))
                                Else
                                    TheRevitParameters.ResetRSIDParameter(vRevitFootingId(j))
                                End If
                            End If
                        Next j
                        ' The label is created, if not reported yet, before it is assigned to the
                        ' selection.
                        RM_CreateFootingSupport(vRevitSupportName(i))
                        RM_SetFootingSupport(vRevitSupportName(i), sSel)
                    Else
                        TheRevitParameters.ResetRSIDParameter(vRevitFootingId(i))
                    End If
                End If
            Next i
            Progress.ProgressSteps = 0
        End If
    End Sub
    ''' <summary>
    ''' Returns the index of the last footing, in array order, whose center lies within 1.5 × radius
    ''' / FEET2METERS of the point, and -1 if none does; every footing within range is marked as
    ''' existing, not only the one returned.
    ''' </summary>
    Public Function CollisionWithRevitFootings(ByRef Point1() As Double) As Integer
        Dim ret As Integer = -1
        Dim rbct As New clRBCT_Geom
        Dim i As Integer
        Dim p(3), v(3) As Double

        For i = 0 To nRevitFootingAll - 1
            rbct.InitPoint(p, vRevitFootingX(i), vRevitFootingY(i), vRevitFootingZ(i))
            rbct.InitVect(v, p(0) - Point1(0), p(1) - Point1(1), p(2) - Point1(2))
            ' The radius is scaled before the unit division, so a radius of 0.6 gives 0.9 here.
            If (rbct.VectorLength(v) <= 1.5 * vRevitFootingRadius(i) / FEET2METERS) Then
                ret = i
                vRevitFootingExists(i) = True
            End If
        Next i
        CollisionWithRevitFootings = ret
    End Function
    ''' <summary>
    ''' Creates a homogeneous constant-thickness panel label with the given material and no uplift,
    ''' and only when the name is not reported for panel thickness.
    ''' </summary>
    Public Sub RM_CreateThickness(ByVal LabelName As String, ByVal thickness As Double, ByVal materName As String, ByVal ElementCategory As Autodesk.Revit.DB.Category)
        Dim RobotLabel As RobotOM.RobotLabel
        Dim RobotData As RobotOM.RobotThicknessData
        Dim RobotHomoData As RobotOM.RobotThicknessHomoData

        If Not m_LabServ.IsAvailable(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS, LabelName) Then
            RobotLabel = m_LabServ.Create(RobotOM.IRobotLabelType.I_LT_PANEL_THICKNESS, LabelName)
            If RobotLabel Is Nothing = False Then
                RobotData = RobotLabel.Data
                RobotData.MaterialName = materName
                RobotData.ThicknessType = RobotOM.IRobotThicknessType.I_TT_HOMOGENEOUS
                RobotData.Uplift = RobotOM.IRobotThicknessUpliftType.I_TUT_NONE
                ' Only structural-foundation elements get the DEFAULT_KZ elastic foundation value;
                ' every other category gets 0.
                If RevitCategories.IsRevitCategory(ElementCategory, Autodesk.Revit.DB.BuiltInCategory.OST_StructuralFoundation) Then
                    RobotData.ElasticFoundation = DEFAULT_KZ
                Else
                    RobotData.ElasticFoundation = 0.0
                End If
                ' The constant thickness is set on the homogeneous sub-data before the label is
                ' stored.
                RobotHomoData = RobotData.Data
                RobotHomoData.ThickConst = thickness
                RobotHomoData.Type = RobotOM.IRobotThicknessHomoType.I_THT_CONSTANT
                m_LabServ.Store(RobotLabel)
            End If
        End If
    End Sub
End Module
