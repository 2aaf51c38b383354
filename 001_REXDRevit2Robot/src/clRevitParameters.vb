' Looks up, binds and writes Revit element parameters that link elements to external identifiers,
' and reads or writes footing dimensions held in parameters. A name lookup tries three routes in
' turn: a shared-parameter GUID registered at binding time, then a fixed built-in parameter number
' for known force, moment and release names, then a scan of the element's parameters by name.
' RevitParametersInit must run first because it creates the three Collections every lookup and ID
' method uses. SetRMUserNumberInstanceBinding then fills the GUID fields and the name-to-GUID map
' from the shared parameter file. Option Compare Text makes every string = and < in this file
' case-insensitive, including parameter names and sort keys.
Option Compare Text

Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.REX.Framework

''' <summary>
''' One instance holds the cached bindings, definition file and lookup maps.
''' AssignSharedParameterFile reaches the shared instance through Revit2Robot.TheRevitParameters
''' rather than through Me.
''' </summary>
Public Class clRevitParameters

    ''' <summary>
    ''' When True, DebugMsg shows a modal box at each call; when False it only counts.
    ''' </summary>
    Public PAR_Debug As Boolean
    ''' <summary>
    ''' Counter that DebugMsg increments and AssignSharedParameterFile resets to 0.
    ''' </summary>
    Public PAR_Stage As Integer
    Public Const REX_RevitName As String = "Revit"
    ''' <summary>
    ''' Joined to the add-in app data folder by GetRMParamsPath, and quoted in the missing-parameter
    ''' message.
    ''' </summary>
    Public Const REX_FileRevit2RobotParams As String = "RMParams.txt"
    ''' <summary>
    ''' GetREXParamsName adds "." plus a year string plus ".txt" to this base name.
    ''' </summary>
    Public Const REX_FileREXParams As String = "REXParams"
    Public Const PAR_REX_GROUP As String = "Extensions"
    Public Const PAR_REX_EXTENSIONS As String = "Extensions.Extensions"
    ''' <summary>
    ''' Group searched in the shared parameter file for every link parameter bound by this class.
    ''' </summary>
    Public Const PAR_RM_GROUP As String = "RM Link"
    Public Const PAR_RM_UNUM As String = "RM User Number"
    Public Const PAR_RM_UNIQUEID As String = "RM Unique Id"
    Public Const PAR_RM_UNIQUEID_UPDATE As String = "RM Unique Id Update"
    Public Const PAR_RM_UNIQUEID_LIST As String = "RM Unique Id List"
    Public Const PAR_RS_UNIQUEID As String = "RS Unique Id"
    Public Const PAR_RM_UNUM_BAR As String = "RM Bar_"
    Public Const PAR_RM_IS_REVERSED As String = "RM Is Reversed"
    ''' <summary>
    ''' Filled lazily from the active document on the first binding call, and cleared by
    ''' RevitParametersInit.
    ''' </summary>
    Public ParameterBindings As Autodesk.Revit.DB.BindingMap
    ''' <summary>
    ''' Opened lazily by GetSharedParameterDefinition and reused until it is set back to Nothing,
    ''' which forces a reopen of the current shared parameter file.
    ''' </summary>
    Public DefinitionFile As Autodesk.Revit.DB.DefinitionFile
    ''' <summary>
    ''' These GUID fields are set only by SetRMUserNumberInstanceBinding. If a definition is
    ''' missing, its field keeps its previous value.
    ''' </summary>
    Public ParRMUnumGUID As System.Guid
    Public ParRMUniqueIdGUID As System.Guid
    Public ParRMUniqueIdUpdateGUID As System.Guid
    Public ParRMUniqueIdListGUID As System.Guid
    Public ParRSUniqueIdGUID As System.Guid
    Public ParRMIsReversedGUID As System.Guid
    Public ParREXExtensionsGUID As System.Guid
    ''' <summary>
    ''' Maps a definition name (the key) to its GUID. Entries are added when a definition is bound,
    ''' and keys compare without case.
    ''' </summary>
    Private Name2GUID As Collection
    ''' <summary>
    ''' Names that failed both the GUID and built-in routes. Later lookups of these names skip the
    ''' GUID route entirely, even if a mapping is added afterwards.
    ''' </summary>
    Private NoName2GUID As Collection
    ''' <summary>
    ''' Maps the trimmed decimal text of a link id (the key) to an ElementId. The first element
    ''' registered for a key keeps it, and later ones are not recorded.
    ''' </summary>
    Private RMId2RSId As Collection

    ''' <summary>
    ''' Leaves every Collection as Nothing, so RevitParametersInit must be called before any lookup
    ''' or ID method.
    ''' </summary>
    Sub New()

    End Sub
    ''' <summary>
    ''' Drops all cached bindings, the definition file and the three maps, so GUID and ID lookups
    ''' start empty.
    ''' </summary>
    Public Sub RevitParametersInit()
        ParameterBindings = Nothing
        DefinitionFile = Nothing
        Name2GUID = New Collection
        NoName2GUID = New Collection
        RMId2RSId = New Collection
    End Sub
    ''' <summary>
    ''' Sets parGuid and returns True only when the name was registered by a binding call. Otherwise
    ''' parGuid is left as the caller passed it.
    ''' </summary>
    Public Function MapDefinitionName2GUID(ByVal parName As String, ByRef parGuid As System.Guid) As Boolean
        On Error Resume Next
        Dim found As Boolean

        'map original name
        found = False
        If Name2GUID.Contains(parName) Then
            parGuid = Name2GUID.Item(parName)
            found = True
        End If

        MapDefinitionName2GUID = found
    End Function
    ''' <summary>
    ''' Returns Nothing for a Nothing element or when no route finds a parameter. Any error jumps to
    ''' the end and returns whatever the function variable holds at that point.
    ''' </summary>
    Public Function GetParameterByDefinitionName(ByVal Element As Element, ByVal parName As String) As Parameter
        On Error GoTo Err_

        Dim parBuiltIn As BuiltInParameter
        ' 0 stands for "no built-in parameter", which is what ParameterDefinitionName2Enum returns
        ' for names it does not know.
        parBuiltIn = 0

        If Not Element Is Nothing Then
            Dim parGuid As System.Guid
            ' Names cached as failed skip the GUID route and go straight to the built-in mapping.
            If Not NoName2GUID.Contains(parName) Then
                If MapDefinitionName2GUID(parName, parGuid) Then
                    GetParameterByDefinitionName = GetParameterOnlyByGUID(Element, parGuid)
                End If
            End If
            ' Still Nothing if the GUID route was skipped, had no mapping, or the element lacks
            ' that shared parameter.
            If GetParameterByDefinitionName Is Nothing Then
                parBuiltIn = ParameterDefinitionName2Enum(parName)
                ' A known built-in name returns that lookup's result directly, even when it is
                ' Nothing, so the name scan below never runs for these names.
                If Not parBuiltIn = 0 Then
                    GetParameterByDefinitionName = GetParameterByEnumInteger(Element, parBuiltIn)
                    Exit Function
                Else
                    ' The check avoids adding the same key twice, which Collection.Add would
                    ' reject with an error.
                    If Not NoName2GUID.Contains(parName) Then
                        NoName2GUID.Add(parName, parName)
                    End If
                End If

                Dim parCount As Integer
                parCount = Element.Parameters.Size()
                Dim Params As ParameterSet
                Dim Param As Parameter
                Params = Element.Parameters
                Dim iter As System.Collections.IEnumerator
                ' Scanning from the end means that when several parameters share a name, the last
                ' one in forward order is returned.
                iter = Params.ReverseIterator
                iter.Reset()
                While iter.MoveNext And GetParameterByDefinitionName Is Nothing
                    Param = iter.Current
                    ' Text comparison mode makes this match ignore case, so "thickness" finds a
                    ' parameter named "Thickness".
                    If Param.Definition.Name = parName Then
                        GetParameterByDefinitionName = Param
                        Exit Function
                    End If
                End While
            End If
        End If
Err_:
    End Function
    ''' <summary>
    ''' Returns the last parameter in forward order whose data type equals parType, or Nothing.
    ''' Errors end the search with Nothing.
    ''' </summary>
    Public Function GetParameterByDefinitionType(ByVal Element As Element, ByVal parType As ForgeTypeId) As Parameter
        On Error GoTo Err_

        If Not Element Is Nothing Then
            If GetParameterByDefinitionType Is Nothing Then

                Dim parCount As Integer
                parCount = Element.Parameters.Size()
                Dim Params As ParameterSet
                Dim Param As Parameter
                Params = Element.Parameters
                Dim iter As System.Collections.IEnumerator
                iter = Params.ReverseIterator
                iter.Reset()
                While iter.MoveNext And GetParameterByDefinitionType Is Nothing
                    Param = iter.Current
                    If Param.Definition.GetDataType = parType Then
                        GetParameterByDefinitionType = Param
                        Exit Function
                    End If
                End While
            End If
        End If
Err_:
    End Function
    ''' <summary>
    ''' Tries the built-in number first and falls back to the name only when that fails and the name
    ''' is not blank or whitespace.
    ''' </summary>
    Public Function GetParameterByEnum(ByVal Element As Element, ByVal parNum As BuiltInParameter, ByVal parEnglishName As String) As Parameter
        Dim par As Parameter
        par = GetParameterByEnum(Element, parNum)
        If par Is Nothing Then
            If Not Trim(parEnglishName) = "" Then
                par = GetParameterByDefinitionName(Element, parEnglishName)
            End If
        End If
        GetParameterByEnum = par
    End Function


    ''' <summary>
    ''' A zero number returns Nothing without touching the element. Errors, such as a Nothing
    ''' element, are swallowed and also give Nothing.
    ''' </summary>
    Public Function GetParameterByEnum(ByVal Element As Element, ByVal parNum As BuiltInParameter) As Parameter
        On Error Resume Next
        Dim par As Parameter
        par = Nothing
        If Not parNum = 0 Then
            par = Element.Parameter(parNum)
        End If
        GetParameterByEnum = par

    End Function

    ''' <summary>
    ''' Same lookup as GetParameterByEnum; the name lookup uses this one for its built-in route.
    ''' </summary>
    Public Function GetParameterByEnumInteger(ByVal Element As Element, ByVal parNum As BuiltInParameter) As Parameter
        On Error Resume Next
        Dim par As Parameter
        par = Nothing
        If Not parNum = 0 Then
            par = Element.Parameter(parNum)
        End If
        GetParameterByEnumInteger = par

    End Function

    ''' <summary>
    ''' Thin wrapper over the three-route name lookup.
    ''' </summary>
    Public Function GetParameterBySectionDim(ByVal Element As Element, ByVal parName As String) As Parameter
        Dim par As Parameter
        par = GetParameterByDefinitionName(Element, parName)
        GetParameterBySectionDim = par
    End Function
    Public Function GetParameterByFootingDim(ByVal Element As Element, ByVal parName As String) As Parameter
        Dim par As Parameter
        par = GetParameterByDefinitionName(Element, parName)
        GetParameterByFootingDim = par

    End Function

    ''' <summary>
    ''' Type wins over name: any Angle-typed parameter is returned, the last one in forward order,
    ''' before parName is even tried.
    ''' </summary>
    Public Function GetParameterByTypeAngle(ByVal Element As Element, ByVal parName As String) As Parameter
        Dim par As Parameter
        par = GetParameterByDefinitionType(Element, SpecTypeId.Angle)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, parName)
        End If
        GetParameterByTypeAngle = par
    End Function
    ''' <summary>
    ''' Same type-first rule as the angle lookup, using the material reference type.
    ''' </summary>
    Public Function GetParameterByTypeMaterial(ByVal Element As Element, ByVal parName As String) As Parameter
        Dim par As Parameter
        par = GetParameterByDefinitionType(Element, SpecTypeId.Reference.Material)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, parName)
        End If
        GetParameterByTypeMaterial = par
    End Function

    ''' <summary>
    ''' Iterates forward and stops at the first match, so with two material parameters this returns
    ''' the first, while GetParameterByTypeMaterial returns the last.
    ''' </summary>
    Public Function GetMaterialParameter(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = Nothing
        For Each p As Parameter In Element.Parameters
            If p.Definition.GetDataType = SpecTypeId.Reference.Material Then
                par = p
                Exit For
            End If
        Next
        GetMaterialParameter = par
    End Function

    ''' <summary>
    ''' An element that lacks the shared parameter, or any error, leaves par as Nothing.
    ''' </summary>
    Public Function GetParameterOnlyByGUID(ByVal Element As Element, ByVal parGuid As Guid) As Parameter
        On Error Resume Next
        Dim par As Parameter
        par = Nothing
        par = Element.Parameter(parGuid)
        GetParameterOnlyByGUID = par
    End Function
    ''' <summary>
    ''' GUID first, then the three-route name lookup with the fixed link name. The getters below
    ''' follow the same pattern with their own GUID field and name.
    ''' </summary>
    Public Function GetUserNumberParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRMUnumGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RM_UNUM)
        End If
        GetUserNumberParameterByGUID = par
    End Function


    Public Function GetUniqueIDParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRMUniqueIdGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RM_UNIQUEID)
        End If
        GetUniqueIDParameterByGUID = par
    End Function


    Public Function GetUniqueIDUpdateParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRMUniqueIdUpdateGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RM_UNIQUEID_UPDATE)
        End If
        GetUniqueIDUpdateParameterByGUID = par
    End Function

    Public Function GetUniqueIDListParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRMUniqueIdListGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RM_UNIQUEID_LIST)
        End If
        GetUniqueIDListParameterByGUID = par
    End Function

    ''' <summary>
    ''' Holds the element's own id as written by SetIDParameters; IsCopiedRevitElement compares
    ''' against it.
    ''' </summary>
    Public Function GetRSUniqueIDParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRSUniqueIdGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RS_UNIQUEID)
        End If
        GetRSUniqueIDParameterByGUID = par
    End Function

    Public Function GetRMIsReversedParameterByGUID(ByVal Element As Element) As Parameter
        Dim par As Parameter
        par = GetParameterOnlyByGUID(Element, ParRMIsReversedGUID)
        If par Is Nothing Then
            par = GetParameterByDefinitionName(Element, PAR_RM_IS_REVERSED)
        End If
        GetRMIsReversedParameterByGUID = par
    End Function


    ''' <summary>
    ''' True when the stored RS id differs from the element's current id. Example: stored 1234 on
    ''' element 5678 gives True. An element without the parameter gives False, and an RS value reset
    ''' to 0 also gives True.
    ''' </summary>
    Public Function IsCopiedRevitElement(ByVal Element As Element) As Boolean
        Dim parRS As Parameter
        parRS = GetRSUniqueIDParameterByGUID(Element)
        IsCopiedRevitElement = False
        If Not parRS Is Nothing Then
            If Not CInt(parRS.AsInteger) = Element.Id.Value Then
                IsCopiedRevitElement = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Treats "new" as exactly "copied"; no other test is made.
    ''' </summary>
    Public Function IsNewRevitElement(ByVal Element As Element) As Boolean
        Dim newflag As Boolean
        newflag = IsCopiedRevitElement(Element)
        IsNewRevitElement = newflag
    End Function
    ''' <summary>
    ''' Adds only positive ids. Built-in categories carry negative ids, so elements of user
    ''' categories are skipped. Columns and framing go to TheBarRUIDs; foundations, walls and floors
    ''' go to TheObjectRUIDs; other categories are not listed.
    ''' </summary>
    Private Sub AddToRUIDsByCategory(ByVal Element As Element, ByVal RM_UniqueID As Integer)
        Dim RevitCatId As ElementId
        If RM_UniqueID > 0 Then
            RevitCatId = Element.Category.Id
            If RevitCatId.Value < 0 Then
                If RevitCategories.IsRevitCategory(RevitCatId, BuiltInCategory.OST_StructuralColumns) Then
                    Revit2Robot.TheBarRUIDs.Add(RM_UniqueID)
                ElseIf RevitCategories.IsRevitCategory(RevitCatId, BuiltInCategory.OST_StructuralFraming) Then
                    Revit2Robot.TheBarRUIDs.Add(RM_UniqueID)
                ElseIf RevitCategories.IsRevitCategory(RevitCatId, BuiltInCategory.OST_StructuralFoundation) Then
                    Revit2Robot.TheObjectRUIDs.Add(RM_UniqueID)
                ElseIf RevitCategories.IsRevitCategory(RevitCatId, BuiltInCategory.OST_Walls) Then
                    Revit2Robot.TheObjectRUIDs.Add(RM_UniqueID)
                ElseIf RevitCategories.IsRevitCategory(RevitCatId, BuiltInCategory.OST_Floors) Then
                    Revit2Robot.TheObjectRUIDs.Add(RM_UniqueID)
                Else
                    RM_UniqueID = Element.Id.Value
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any error raised by Set is ignored, so a failed write leaves the old value with no report.
    ''' </summary>
    Private Sub SafeSetParam(ByVal par As Parameter, ByVal value As Integer)
        On Error Resume Next
        par.Set(value)
    End Sub

    ''' <summary>
    ''' Elements without a category are ignored. The order is: user number, unique id (with
    ''' synchronizer and map), update id, the element's own id in the RS parameter, then the
    ''' category id lists.
    ''' </summary>
    Public Sub SetIDParameters(ByVal Element As Element, ByVal RM_UserNumber As Integer, ByVal RM_UniqueID As Integer)
        Dim par As Parameter

        If Not Element.Category Is Nothing Then
            par = GetUserNumberParameterByGUID(Element)
            If Not par Is Nothing Then
                SafeSetParam(par, RM_UserNumber)
            End If

            par = GetUniqueIDParameterByGUID(Element)
            If Not par Is Nothing Then
                If Not Revit2Robot.TheRUIDSynchronizer Is Nothing Then
                    ' The synchronizer is told of the new id even when the write below fails.
                    Revit2Robot.TheRUIDSynchronizer.SetNewRUID(Element.Id, RM_UniqueID)
                End If
                ' When this check is False, the unique id parameter and the map key both use the
                ' user number instead of RM_UniqueID.
                If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                    SafeSetParam(par, RM_UniqueID)
                    ' Str gives a leading space for non-negative numbers, so Str(42) is " 42";
                    ' Trim makes the key "42", matching GetRevitIdFromRobotId.
                    If Not RMId2RSId.Contains(Trim(Str(RM_UniqueID))) Then
                        RMId2RSId.Add(Element.Id, Trim(Str(RM_UniqueID)))
                    End If
                Else
                    SafeSetParam(par, RM_UserNumber)
                    If Not RMId2RSId.Contains(Trim(Str(RM_UserNumber))) Then
                        RMId2RSId.Add(Element.Id, Trim(Str(RM_UserNumber)))
                    End If
                End If
            End If


            ' The update parameter and the category lists are maintained only when m_Revit2Robot
            ' is False.
            If Not Revit2Robot.m_Revit2Robot Then
                par = GetUniqueIDUpdateParameterByGUID(Element)
                If Not par Is Nothing Then
                    If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                        SafeSetParam(par, RM_UniqueID)
                    Else
                        SafeSetParam(par, RM_UserNumber)
                    End If
                End If
            End If

            par = GetRSUniqueIDParameterByGUID(Element)
            If Not par Is Nothing Then
                ' Writing the element's own id here is what lets IsCopiedRevitElement later notice
                ' a copy, whose id will differ.
                SafeSetParam(par, Element.Id.Value)
            End If


            If Not Revit2Robot.m_Revit2Robot Then
                AddToRUIDsByCategory(Element, RM_UniqueID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers an element's existing unique id in the map. Only on the first registration of that
    ''' id does it also fill the update parameter and the category lists. Errors from Set here reach
    ''' the caller.
    ''' </summary>
    Public Sub RegisterIDParameters(ByVal Element As Element)
        Dim par As Parameter
        Dim RM_UniqueID As Integer
        If Not Element.Category Is Nothing Then
            par = GetUniqueIDParameterByGUID(Element)
            If Not par Is Nothing Then
                RM_UniqueID = par.AsInteger()
                ' An unset parameter gives 0, so the first element registered this way claims key
                ' "0".
                If Not RMId2RSId.Contains(Trim(Str(RM_UniqueID))) Then
                    RMId2RSId.Add(Element.Id, Trim(Str(RM_UniqueID)))

                    If Not Revit2Robot.m_Revit2Robot Then
                        par = GetUniqueIDUpdateParameterByGUID(Element)
                        If Not par Is Nothing Then
                            par.Set(RM_UniqueID)
                        End If


                        AddToRUIDsByCategory(Element, RM_UniqueID)
                    End If

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The synchronizer records the old id only for non-copied elements, and this test runs before
    ''' anything is written.
    ''' </summary>
    Public Sub ResetIDParameters(ByVal Element As Element)
        If Not Revit2Robot.TheRUIDSynchronizer Is Nothing Then
            If Not IsCopiedRevitElement(Element) Then
                Revit2Robot.TheRUIDSynchronizer.SetOldRUID(Element)
            End If
        End If

        ' In this branch the first call writes the element's own id into the RS parameter, so the
        ' copy test further down then returns False for this element.
        If Not RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
            SetIDParameters(Element, 0, 0)
        End If
        If Not Element.Category Is Nothing Then
            Dim UserNumer As Integer
            If IsCopiedRevitElement(Element) Then
                UserNumer = 0
            Else
                ' The Object result is converted to Integer here, so a Double user number such as
                ' 7.6 becomes 8.
                UserNumer = GetElementUserNumber(Element)
            End If
            ' The unique id is 0, so AddToRUIDsByCategory adds nothing, and the map gets key "0"
            ' only if no element claimed it earlier.
            SetIDParameters(Element, UserNumer, 0)
        End If

    End Sub
    ''' <summary>
    ''' Resolves the id in TheRevitDocument. A missing element or any error does nothing.
    ''' </summary>
    Public Sub ResetIDParameters(ByVal ElementId As ElementId)
        On Error Resume Next
        Dim Element As Element
        Element = RevitUtl.TheRevitDocument.GetElement(ElementId)
        If Not Element Is Nothing Then
            ResetIDParameters(Element)
        End If
    End Sub
    ''' <summary>
    ''' After this sets 0, IsCopiedRevitElement returns True for the element, so a later
    ''' ResetIDParameters clears its user number.
    ''' </summary>
    Public Sub ResetRSIDParameter(ByVal Element As Element)
        Dim par As Parameter

        If Not Element.Category Is Nothing Then
            par = GetRSUniqueIDParameterByGUID(Element)
            If Not par Is Nothing Then
                par.Set(0)
            End If
        End If
    End Sub
    Public Sub ResetRSIDParameter(ByVal ElementId As ElementId)
        On Error Resume Next
        Dim Element As Element
        Element = RevitUtl.TheRevitDocument.GetElement(ElementId)
        If Not Element Is Nothing Then
            ResetRSIDParameter(Element)
        End If
    End Sub

    ''' <summary>
    ''' Returns an Object so it can hold either Integer or Double. A zero integer reading is retried
    ''' with AsDouble, and a missing parameter yields 0.
    ''' </summary>
    Public Function GetElementUserNumber(ByVal Element As Element) As Object
        Dim UserNumer As Object
        UserNumer = 0
        Dim par As Parameter
        par = GetUserNumberParameterByGUID(Element)
        If Not par Is Nothing Then
            UserNumer = par.AsInteger
            If UserNumer = 0 Then
                UserNumer = par.AsDouble
            End If
        End If
        GetElementUserNumber = UserNumer
    End Function

    ''' <summary>
    ''' Returns an ElementId of 0 when no element was registered for the id. The key text is built
    ''' the same way as in the setters, e.g. 42 becomes "42".
    ''' </summary>
    Public Function GetRevitIdFromRobotId(ByVal RobotId As Integer) As ElementId
        Dim id As New ElementId(0L)
        If RMId2RSId.Contains(Trim(Str(RobotId))) Then
            id = RMId2RSId(Trim(Str(RobotId)))
        End If
        GetRevitIdFromRobotId = id
    End Function

    ''' <summary>
    ''' Unlike SetIDParameters, this does not check the category. The list is written only when the
    ''' version check passes, while the RS id is always written when the parameter exists.
    ''' </summary>
    Public Sub SetIDListParameters(ByVal Element As Element, ByVal RM_UniqueIDList As String)
        Dim par As Parameter


        par = GetUniqueIDListParameterByGUID(Element)
        If Not par Is Nothing Then
            If RobotCOMVersion.RM_IsCOMWithCorrectRUIDs() Then
                par.Set(RM_UniqueIDList)
            End If
        End If

        par = GetRSUniqueIDParameterByGUID(Element)
        If Not par Is Nothing Then
            par.Set(Element.Id.Value)
        End If
    End Sub

    ''' <summary>
    ''' Joins ids with "; ": starting from "", adding 12 then 7 gives "12; 7". A whitespace-only
    ''' list counts as empty but its spaces stay.
    ''' </summary>
    Public Sub AddToIDList(ByRef IDList As String, ByVal RMUniqueId As Integer)
        If Not Trim(IDList) = "" Then
            IDList = IDList & "; "
        End If
        IDList = IDList & Trim(Str(RMUniqueId))
    End Sub

    ''' <summary>
    ''' Builds the path in the add-in app data folder for REX_RevitName, using a fixed year string.
    ''' Path.Combine returns FileName unchanged if it is already rooted.
    ''' </summary>
    Public Function GetRMParamsPath(ByVal FileName As String) As String
        Dim RevitEnv As REXEnvironment
        Dim REXPath As String
        Dim iYear As String
        iYear = "2027"
        RevitEnv = New REXEnvironment((iYear))
        REXPath = RevitEnv.GetPath(REXEnvironment.PathType.AddinAppData, REX_RevitName)
        GetRMParamsPath = Path.Combine(REXPath, FileName)
    End Function
    ''' <summary>
    ''' Acts only on an existing file. It reads the setting back to confirm the assignment and logs
    ''' a mismatch. Errors are swallowed, and the read-back comparison ignores case.
    ''' </summary>
    Public Sub ActivateSharedParameterFile(ByVal FileName As String)
        On Error Resume Next
        'Activate Shared Parameters File
        If modFileUtl.FileUtl_FileExists(FileName) Then
            RevitUtl.TheRevitApplication.SharedParametersFilename = FileName
            If Not RevitUtl.TheRevitApplication.SharedParametersFilename = FileName Then
                Revit2Robot.TheLogger.Trace("Shared Parameters File assignment failed: " & FileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Trims and uppercases the name, then maps each of the fixed force, moment and release names
    ''' for bottom, top, start and end to a fixed numeric code. For example " top fx " matches "TOP
    ''' FX". Any other name gives 0.
    ''' </summary>
    Public Function ParameterDefinitionName2Enum(ByVal parName As String) As BuiltInParameter
        Dim parNumber As BuiltInParameter
        Dim tName As String
        tName = Trim(UCase(parName))
        If tName = "BOTTOM FX" Then
            parNumber = CType(-1001544, BuiltInParameter)
        ElseIf tName = "BOTTOM FY" Then
            parNumber = CType(-1001545, BuiltInParameter)
        ElseIf tName = "BOTTOM FZ" Then
            parNumber = CType(-1001546, BuiltInParameter)
        ElseIf tName = "BOTTOM MX" Then
            parNumber = CType(-1001547, BuiltInParameter)
        ElseIf tName = "BOTTOM MY" Then
            parNumber = CType(-1001548, BuiltInParameter)
        ElseIf tName = "BOTTOM MZ" Then
            parNumber = CType(-1001549, BuiltInParameter)

        ElseIf tName = "TOP FX" Then
            parNumber = CType(-1001538, BuiltInParameter)
        ElseIf tName = "TOP FY" Then
            parNumber = CType(-1001539, BuiltInParameter)
        ElseIf tName = "TOP FZ" Then
            parNumber = CType(-1001540, BuiltInParameter)
        ElseIf tName = "TOP MX" Then
            parNumber = CType(-1001541, BuiltInParameter)
        ElseIf tName = "TOP MY" Then
            parNumber = CType(-1001542, BuiltInParameter)
        ElseIf tName = "TOP MZ" Then
            parNumber = CType(-1001543, BuiltInParameter)

        ElseIf tName = "START FX" Then
            parNumber = CType(-1001517, BuiltInParameter)
        ElseIf tName = "START FY" Then
            parNumber = CType(-1001518, BuiltInParameter)
        ElseIf tName = "START FZ" Then
            parNumber = CType(-1001519, BuiltInParameter)
        ElseIf tName = "START MX" Then
            parNumber = CType(-1001520, BuiltInParameter)
        ElseIf tName = "START MY" Then
            parNumber = CType(-1001521, BuiltInParameter)
        ElseIf tName = "START MZ" Then
            parNumber = CType(-1001522, BuiltInParameter)

        ElseIf tName = "END FX" Then
            parNumber = CType(-1001523, BuiltInParameter)
        ElseIf tName = "END FY" Then
            parNumber = CType(-1001524, BuiltInParameter)
        ElseIf tName = "END FZ" Then
            parNumber = CType(-1001525, BuiltInParameter)
        ElseIf tName = "END MX" Then
            parNumber = CType(-1001526, BuiltInParameter)
        ElseIf tName = "END MY" Then
            parNumber = CType(-1001527, BuiltInParameter)
        ElseIf tName = "END MZ" Then
            parNumber = CType(-1001528, BuiltInParameter)

        ElseIf tName = "BOTTOM RELEASE" Then
            parNumber = CType(-1001537, BuiltInParameter)
        ElseIf tName = "TOP RELEASE" Then
            parNumber = CType(-1001536, BuiltInParameter)
        ElseIf tName = "START RELEASE" Then
            parNumber = CType(-1001515, BuiltInParameter)
        ElseIf tName = "END RELEASE" Then
            parNumber = CType(-1001516, BuiltInParameter)
        Else
            parNumber = 0
        End If
        ParameterDefinitionName2Enum = parNumber
    End Function
    ''' <summary>
    ''' Checks the path currently set on the application, not the path GetRMParamsPath would build.
    ''' </summary>
    Public Function SharedParameterFileExist() As Boolean
        Dim file As String
        file = RevitUtl.TheRevitApplication.SharedParametersFilename
        SharedParameterFileExist = modFileUtl.FileUtl_FileExists(file)
    End Function

    ''' <summary>
    ''' Clearing the shared instance's cached definition file makes the next
    ''' GetSharedParameterDefinition open whichever file is now assigned.
    ''' </summary>
    Public Sub AssignSharedParameterFile(ByVal FileName As String)
        Dim FilePath As String
        PAR_Stage = 0

        FilePath = GetRMParamsPath(FileName)

        If modFileUtl.FileUtl_FileExists(FilePath) Then
            ActivateSharedParameterFile(FilePath)
        Else
            Revit2Robot.TheLogger.Trace("Shared Paremeters File not found: " & FilePath)
        End If
        Revit2Robot.TheRevitParameters.DefinitionFile = Nothing

    End Sub

    ''' <summary>
    ''' Never creates a definition. CreateIfMissing only controls whether a missing one is reported.
    ''' Returns Nothing when no file is open, the group is absent, or no external definition has the
    ''' name; errors are swallowed.
    ''' </summary>
    Public Function GetSharedParameterDefinition(ByVal GroupName As String, ByVal ParamName As String, ByVal CreateIfMissing As Boolean, ByVal ParType As ForgeTypeId, Optional ByVal visible As Boolean = True) As ExternalDefinition
        'Returns a shared parameter given it's definition group name and definition name. (The group were we will put the parameter in when we add it to the model).

        Dim groups As DefinitionGroups
        Dim DefGroup As DefinitionGroup
        Dim uDefgroup As Object
        Dim definitions As DefinitionSet
        Dim definition As Definition
        Dim extDefinition As ExternalDefinition
        Dim ExtDef As ExternalDefinition

        ExtDef = Nothing

        On Error Resume Next

        'check the Revit app is aware of the shared parameters file and reload it if not.
        Dim paramFile As String
        paramFile = RevitUtl.TheRevitApplication.SharedParametersFilename
        ' Opened once and reused, so a newly assigned file is seen only after DefinitionFile is
        ' cleared.
        If DefinitionFile Is Nothing Then
            If SharedParameterFileExist() Then
                DefinitionFile = RevitUtl.TheRevitApplication.OpenSharedParameterFile()
            End If
        End If

        'loop through the groups under the shared parameters file and try to match the requested group name
        If Not DefinitionFile Is Nothing Then
            DefGroup = Nothing
            For Each uDefgroup In DefinitionFile.Groups
                ' Late-bound access through an Object variable; text mode makes the group-name
                ' match ignore case.
                If (uDefgroup.name = GroupName) Then
                    DefGroup = uDefgroup
                    Exit For
                End If
            Next uDefgroup

            'Did we manage to find the definition group.
            If Not DefGroup Is Nothing Then

                For Each definition In DefGroup.Definitions
                    ' ExtDef is reset on each non-matching external definition, so it stays set
                    ' only when a match ends the loop.
                    If TypeOf definition Is ExternalDefinition Then
                        extDefinition = CType(definition, ExternalDefinition)
                        If extDefinition.Name = ParamName Then
                            ExtDef = extDefinition
                            Exit For
                        Else
                            ExtDef = Nothing
                        End If
                    End If
                Next definition

                If (CreateIfMissing And ExtDef Is Nothing) Then
                    ' The modal box appears only when the journal reports user interaction.
                    If Revit2Robot.TheRevitJournal.UserInteraction() Then
                        MsgBox("Parameter " & ParamName & " not defined in shared parameters file " & GetRMParamsPath(REX_FileRevit2RobotParams), MsgBoxStyle.ApplicationModal)
                    End If
                End If

            End If
        End If

        'regardless of whether we found the parameter or not, exit the function nnow and return the value.
        GetSharedParameterDefinition = ExtDef
    End Function

    ''' <summary>
    ''' Wraps one category id in an array and passes a count of 1, so only the first element is
    ''' read.
    ''' </summary>
    Public Sub SetInstanceBinding4ExtDefinition(ByVal CategoryIdValue As Long, ByVal ExtDefinition As ExternalDefinition)
        Dim a(1) As Long
        a(0) = CategoryIdValue
        SetInstanceBinding4ExtDefinition(a, 1, ExtDefinition)
    End Sub
    ''' <summary>
    ''' Builds a fresh CategorySet from the id values and binds to it; errors are swallowed.
    ''' </summary>
    Public Sub SetInstanceBinding4ExtDefinition(ByVal CategoryIdValues() As Long, ByVal nCategory As Integer, ByVal ExtDefinition As ExternalDefinition)
        Dim categorySet As CategorySet

        On Error Resume Next

        'Setting binding categories for the defition category map 
        categorySet = RevitUtl.TheRevitApplication.Create.NewCategorySet()
        CreateCategorySet4IdValues(CategoryIdValues, nCategory, categorySet)
        SetInstanceBinding4ExtDefinition(categorySet, ExtDefinition)
    End Sub
    ''' <summary>
    ''' Takes the document's bindings on first use. A binding is inserted only if the definition is
    ''' not already bound, but the name-to-GUID entry is recorded either way, so name lookups can
    ''' use GUIDs for parameters already in the project.
    ''' </summary>
    Public Sub SetInstanceBinding4ExtDefinition(ByVal Categories As CategorySet, ByVal ExtDefinition As ExternalDefinition)
        Dim instanceBinding As InstanceBinding

        If ParameterBindings Is Nothing Then
            ParameterBindings = RevitUtl.TheRevitCommandData.Application.ActiveUIDocument.Document.ParameterBindings
            TraverseParameterBindings()
        End If

        On Error Resume Next

        'Check that the parameter bindings was properly initialised
        If Not ParameterBindings Is Nothing Then

            'Create instance binding for the specifed catagory set
            instanceBinding = RevitUtl.TheRevitApplication.Create.NewInstanceBinding(Categories)

            'Check to see if we actually managed to create the new instance binding
            If Not instanceBinding Is Nothing Then

                'checking to  make sure that the extended definition is not already binded.
                If Not ExtDefinitionBindingExist(ExtDefinition) Then
                    ParameterBindings.Insert(ExtDefinition, instanceBinding)
                End If
                If Not Name2GUID.Contains(ExtDefinition.Name) Then
                    ' Collection.Add takes the item first, then the key, so the GUID is stored
                    ' under the definition name.
                    Name2GUID.Add(ExtDefinition.GUID, ExtDefinition.Name)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Relies on ParameterBindings being set already, as SetInstanceBinding4ExtDefinition does
    ''' before calling it.
    ''' </summary>
    Public Function ExtDefinitionBindingExist(ByVal ExtDefinition As ExternalDefinition) As Boolean
        ExtDefinitionBindingExist = False
        ExtDefinitionBindingExist = ParameterBindings.Contains(ExtDefinition)
    End Function

    Public Sub TraverseParameterBindings()
    End Sub

    ''' <summary>
    ''' Wraps one id in an array and passes a count of 1.
    ''' </summary>
    Public Sub CreateCategorySet4IdValues(ByVal CategoryIdValue As Long, ByVal Categories As CategorySet)
        Dim iv(1) As Long
        iv(0) = CategoryIdValue
        CreateCategorySet4IdValues(iv, 1, Categories)
    End Sub
    ''' <summary>
    ''' Clears the set, then inserts each document category matching any of the first nCategory ids.
    ''' Exit For keeps each category from being inserted twice, and array entries past nCategory are
    ''' never read.
    ''' </summary>
    Public Sub CreateCategorySet4IdValues(ByVal CategoryIdValues() As Long, ByVal nCategory As Integer, ByVal Categories As CategorySet)
        'Go through the documents categories one by one until we find a match.
        Categories.Clear()
        Dim rvtCategory As Category
        For Each rvtCategory In RevitUtl.TheRevitCommandData.Application.ActiveUIDocument.Document.Settings.Categories
            For i As Integer = 0 To nCategory - 1
                If (RevitCategories.IsRevitCategory(rvtCategory.Id, CategoryIdValues(i))) Then
                    Categories.Insert(rvtCategory)
                    Exit For
                End If
            Next i
        Next rvtCategory
    End Sub
    ''' <summary>
    ''' Binds the named link parameter to the project information category, passing the
    ''' BuiltInCategory value as a Long id.
    ''' </summary>
    Public Sub SetGeneralInstanceBinding(ByVal ParName As String, ByVal ParType As ForgeTypeId)
        Dim extDef As ExternalDefinition

        extDef = GetSharedParameterDefinition(PAR_RM_GROUP, ParName, True, ParType, True)
        If Not extDef Is Nothing Then
            SetInstanceBinding4ExtDefinition(BuiltInCategory.OST_ProjectInformation, extDef)
        End If
    End Sub

    Public Sub SetInstanceBinding(ByVal Categories As CategorySet, ByVal ParName As String, ByVal ParType As ForgeTypeId)
        Dim extDef As ExternalDefinition

        extDef = GetSharedParameterDefinition(PAR_RM_GROUP, ParName, True, ParType, True)
        If Not extDef Is Nothing Then
            SetInstanceBinding4ExtDefinition(Categories, extDef)
        End If
    End Sub

    Public Sub SetGeneralInstanceBindings()
        ProjectInfo.SetProjectInfoInstanceBindings()
    End Sub
    ''' <summary>
    ''' Produces REX_FileREXParams, a dot, the fixed year string and ".txt".
    ''' </summary>
    Public Function GetREXParamsName() As String
        Dim REXParamsName As String
        Dim RevVersion As String

        RevVersion = "2027"
        REXParamsName = REX_FileREXParams & "." & RevVersion & ".txt"
        GetREXParamsName = REXParamsName
    End Function

    ''' <summary>
    ''' Looks up the definition in the group named PAR_REX_GROUP plus "." plus the year string. The
    ''' GUID field is changed only when it is found.
    ''' </summary>
    Public Sub GetExtensionsParameterGUID()
        Dim extDefRS As ExternalDefinition
        Dim RevVersion As String

        RevVersion = "2027"
        extDefRS = GetSharedParameterDefinition(PAR_REX_GROUP & "." & RevVersion, PAR_REX_EXTENSIONS, True, SpecTypeId.Int.Integer, True)
        If Not extDefRS Is Nothing Then
            ParREXExtensionsGUID = extDefRS.GUID
        End If
    End Sub


    ''' <summary>
    ''' Looks up each link parameter, stores its GUID and binds it. The first four are bound to
    ''' columns, framing, walls, floors and foundations, and the reversal flag to columns only. This
    ''' must run before the GUID-based getters can use their GUID route.
    ''' </summary>
    Public Sub SetRMUserNumberInstanceBinding()
        Dim extDefRM As ExternalDefinition
        Dim extDefRS As ExternalDefinition

        extDefRM = GetSharedParameterDefinition(PAR_RM_GROUP, PAR_RM_UNUM, True, SpecTypeId.Int.Integer, True)
        If Not extDefRM Is Nothing Then
            ParRMUnumGUID = extDefRM.GUID
            Dim nCats As Integer = 5
            ' Cats(5) gives six slots, indices 0 to 5. Only the first nCats are read when building
            ' the category set.
            Dim Cats(nCats) As Long
            Cats(0) = CategoryIdStructuralColumns
            Cats(1) = CategoryIdStructuralFraming
            Cats(2) = CategoryIdWalls
            Cats(3) = CategoryIdFloors
            Cats(4) = CategoryIdStructuralFoundations
            SetInstanceBinding4ExtDefinition(Cats, nCats, extDefRM)
        End If

        extDefRM = GetSharedParameterDefinition(PAR_RM_GROUP, PAR_RM_UNIQUEID, True, SpecTypeId.Int.Integer, True)
        If Not extDefRM Is Nothing Then
            ParRMUniqueIdGUID = extDefRM.GUID
            Dim nCats As Integer = 5
            Dim Cats(nCats) As Long
            Cats(0) = CategoryIdStructuralColumns
            Cats(1) = CategoryIdStructuralFraming
            Cats(2) = CategoryIdWalls
            Cats(3) = CategoryIdFloors
            Cats(4) = CategoryIdStructuralFoundations
            SetInstanceBinding4ExtDefinition(Cats, nCats, extDefRM)
        End If

        extDefRM = GetSharedParameterDefinition(PAR_RM_GROUP, PAR_RM_UNIQUEID_UPDATE, True, SpecTypeId.Int.Integer, True)
        If Not extDefRM Is Nothing Then
            ParRMUniqueIdUpdateGUID = extDefRM.GUID
            Dim nCats As Integer = 5
            Dim Cats(nCats) As Long
            Cats(0) = CategoryIdStructuralColumns
            Cats(1) = CategoryIdStructuralFraming
            Cats(2) = CategoryIdWalls
            Cats(3) = CategoryIdFloors
            Cats(4) = CategoryIdStructuralFoundations
            SetInstanceBinding4ExtDefinition(Cats, nCats, extDefRM)
        End If

        extDefRS = GetSharedParameterDefinition(PAR_RM_GROUP, PAR_RS_UNIQUEID, True, SpecTypeId.Int.Integer, True)
        If Not extDefRS Is Nothing Then
            ParRSUniqueIdGUID = extDefRS.GUID
            Dim nCats As Integer = 5
            Dim Cats(nCats) As Long
            Cats(0) = CategoryIdStructuralColumns
            Cats(1) = CategoryIdStructuralFraming
            Cats(2) = CategoryIdWalls
            Cats(3) = CategoryIdFloors
            Cats(4) = CategoryIdStructuralFoundations
            SetInstanceBinding4ExtDefinition(Cats, nCats, extDefRS)
        End If

        extDefRM = GetSharedParameterDefinition(PAR_RM_GROUP, PAR_RM_IS_REVERSED, True, SpecTypeId.Int.Integer, True)
        If Not extDefRM Is Nothing Then
            ParRMIsReversedGUID = extDefRM.GUID
            Dim nCats As Integer = 1
            Dim Cats(nCats) As Long
            Cats(0) = CategoryIdStructuralColumns
            SetInstanceBinding4ExtDefinition(Cats, nCats, extDefRM)
        End If

    End Sub

    ''' <summary>
    ''' Halves width, length, thickness and diameter, keeps radius as is, and returns the largest,
    ''' or 0 when none is positive. Example: width 4, length 6, thickness 1, radius 2 give 2, 3, 0.5
    ''' and 2, so the result is 3.
    ''' </summary>
    Public Function GetFootingRadiusFromParams(ByVal Element As Element) As Double
        Dim w As Double
        Dim l As Double
        Dim t As Double
        Dim d As Double
        Dim r As Double

        If Not Element Is Nothing Then
            If Not Element.Parameters Is Nothing Then
                GetFootingDimsFromParams(Element, w, l, t, d, r)
                w *= 0.5
                l *= 0.5
                t *= 0.5
                d *= 0.5
            End If
        End If

        GetFootingRadiusFromParams = 0
        If GetFootingRadiusFromParams < w Then
            GetFootingRadiusFromParams = w
        End If
        If GetFootingRadiusFromParams < l Then
            GetFootingRadiusFromParams = l
        End If
        If GetFootingRadiusFromParams < t Then
            GetFootingRadiusFromParams = t
        End If
        If GetFootingRadiusFromParams < d Then
            GetFootingRadiusFromParams = d
        End If
        If GetFootingRadiusFromParams < r Then
            GetFootingRadiusFromParams = r
        End If
    End Function

    ''' <summary>
    ''' Takes the larger of the bounding-box radius and the parameter radius. If the instance
    ''' parameters give 0 or less, the parameters are read from the symbol. Example: box 2.5 and
    ''' parameters 3 give 3.
    ''' </summary>
    Public Function GetFootingRadius(ByVal FamilyInstance As FamilyInstance) As Double
        Dim bound As Double
        Dim param As Double
        Dim r As Double


        bound = RevitUtl.GetFootingRadiusFromBoundingBox(FamilyInstance)
        param = GetFootingRadiusFromParams(FamilyInstance)
        If param <= 0 Then
            param = GetFootingRadiusFromParams(FamilyInstance.Symbol)
        End If
        r = bound
        If bound < param Then
            r = param
        End If
        GetFootingRadius = r
    End Function
    ''' <summary>
    ''' The stage always increments, and a message is shown only in debug mode. At stage 3 with "x"
    ''' the text is "Debug # 3 &gt;x&lt;", since Str adds a leading space.
    ''' </summary>
    Public Sub DebugMsg(AdditionalMessage As String)
        Dim message As String

        PAR_Stage += 1
        If PAR_Debug Then
            message = "Debug #" & Str(PAR_Stage)
            If Not AdditionalMessage = "" Then
                message = message & " >" & AdditionalMessage & "<"
            End If
            MsgBox(message, MsgBoxStyle.ApplicationModal)
        End If
    End Sub
    ''' <summary>
    ''' Appends one header line per element (its id, plus the category name when it has one),
    ''' followed by its sorted parameter lines. Any error jumps to the close so the file number is
    ''' released.
    ''' </summary>
    Public Sub DumpRevitElements(FilePath As String)
        Dim fn As Integer
        Dim RevitElementsEnum As FilteredElementCollector
        Dim RevitElementsIter As System.Collections.IEnumerator
        Dim RevitElement As Element
        Dim s As String

        On Error GoTo Err_

        fn = FreeFile()
        FileOpen(fn, FilePath, OpenMode.Append)
        If Not RevitUtl.TheRevitDocument Is Nothing Then

            ' OR-ing the type filter with its inverse matches every element, both types and
            ' instances.
            RevitElementsEnum = New FilteredElementCollector(RevitUtl.TheRevitDocument).WherePasses(New LogicalOrFilter(New ElementIsElementTypeFilter(False), New ElementIsElementTypeFilter(True)))
            RevitElementsIter = RevitElementsEnum.GetEnumerator
            RevitElementsIter.Reset()
            Do While RevitElementsIter.MoveNext
                RevitElement = RevitElementsIter.Current
                If Not RevitElement Is Nothing Then
                    s = Str(RevitElement.Id.Value)
                    If Not RevitElement.Category Is Nothing Then
                        s = s & " "
                        s = s & RevitElement.Category.Name
                    End If
                    PrintLine(fn, s)
                    DumpRevitElementParameters(fn, RevitElement)
                End If
            Loop
        End If
Err_:
        FileClose(fn)
    End Sub
    ''' <summary>
    ''' Reads all four value forms first, then formats by storage type. sParOut receives the sort
    ''' key: the name plus the group type id in braces. An error appends "&gt;&gt;Error&lt;&lt;" to
    ''' whatever s holds.
    ''' </summary>
    Public Sub DumpRevitElementParameterToString(ByRef s As String, ByRef sParOut As String, ByRef parameter As Parameter)
        Dim Pdbl As Double
        Dim Pint As Integer
        Dim Pstr As String
        Dim Pelid As ElementId

        On Error GoTo Err_
        Pdbl = parameter.AsDouble()
        Pelid = parameter.AsElementId()
        Pint = parameter.AsInteger()
        Pstr = parameter.AsString()
        sParOut = parameter.Definition.Name & "{" & Trim(parameter.Definition.GetGroupTypeId().TypeId) & "}"
        s = parameter.Definition.Name & ": "
        If parameter.StorageType = StorageType.Double Then
            ' Two decimals with no grouping: 3.14159 prints as "3.14".
            s = s & "(Double) " & Format(Pdbl, "#########0.00")
        ElseIf parameter.StorageType = StorageType.ElementId Then
            s = s & "(ElementId) " & Str(Pelid.Value)
        ElseIf parameter.StorageType = StorageType.Integer Then
            s = s & "(Integer) " & Str(Pint)
        ElseIf parameter.StorageType = StorageType.String Then
            If Not Pstr Is Nothing Then
                s = s & "(String) " & ">" & Pstr & "<"
            Else
                s = s & "(String) " & ">" & "<"
            End If
        ElseIf parameter.StorageType = StorageType.None Then
            s = s & "(None) " & Format(Pdbl, "#########0.00") & "/>" & Pstr & "</" & Str(Pelid.Value) & "/" & Str(Pint) & "/"
        End If

        Exit Sub
Err_:
        s = s & ">>Error<<"
    End Sub
    ''' <summary>
    ''' Collects each parameter's text under its key, sorts by key and prints. Keys that are equal
    ''' apart from case count as duplicates under text mode.
    ''' </summary>
    Public Sub DumpRevitElementParameters(ByVal fNumber As Integer, ByVal element As Element)
        Dim ParSet As ParameterSet
        Dim Parameter As Parameter
        Dim ParIter As System.Collections.IEnumerator
        Dim Pstr As String
        Dim PstrKey As String
        Dim Pcnt As Integer
        Dim PstrCol As Collection
        Dim PkeyCol As Collection
        Dim PsortCol As Collection

        On Error GoTo Err_
        Pcnt = element.Parameters.Size()
        ParSet = element.Parameters
        ParIter = ParSet.ForwardIterator
        ParIter.Reset()
        Pcnt = 0
        PstrCol = New Collection
        PkeyCol = New Collection
        PsortCol = New Collection
        If Not PstrCol Is Nothing Then

            Do While ParIter.MoveNext
                Pcnt = Pcnt + 1
                Parameter = ParIter.Current
                DumpRevitElementParameterToString(Pstr, PstrKey, Parameter)
                If Not PkeyCol.Contains(PstrKey) Then
                    PkeyCol.Add(PstrKey, PstrKey)
                    PstrCol.Add(Pstr, PstrKey)
                Else
                    ' A second parameter with the same key is kept with a marked key. A third
                    ' finds that marked key already present and is dropped.
                    PstrKey = PstrKey & ">>Duplicated<<"
                    Pstr = Pstr & ">>Duplicated<<"
                    If Not PkeyCol.Contains(PstrKey) Then
                        PkeyCol.Add(PstrKey, PstrKey)
                        PstrCol.Add(Pstr, PstrKey)
                    End If
                End If
            Loop

            Dim Item1 As Object
            Dim Item2 As Object
            Dim minItem As Object
            Dim i As Integer
            Dim cnt As Integer
            Dim FoundOne As Boolean
            Dim TooSmall As Object

            ' Selection sort: each pass scans all remaining entries, moves the text with the
            ' smallest key to PsortCol, and removes both entries by key. Both collections are
            ' added to together, so index i pairs a key with its text.
            Do While (PstrCol.Count > 0)
                FoundOne = True
                minItem = Nothing
                TooSmall = Nothing
                cnt = PstrCol.Count
                For i = 1 To cnt
                    Item2 = PkeyCol.Item(i)
                    Item1 = PstrCol.Item(i)
                    If FoundOne Then
                        minItem = Item1
                        TooSmall = Item2
                        FoundOne = False
                    Else
                        ' Compares the two Object keys as strings, ignoring case, so "a{..}" and
                        ' "A{..}" tie and the earlier one stays the minimum.
                        If Item2 < TooSmall Then
                            minItem = Item1
                            TooSmall = Item2
                        End If
                    End If
                Next i
                If Not TooSmall Is Nothing Then
                    PsortCol.Add(minItem)
                    PkeyCol.Remove(TooSmall)
                    PstrCol.Remove(TooSmall)
                End If
            Loop

            For Each Item1 In PsortCol
                PrintLine(fNumber, Item1)
            Next Item1

        End If
        PstrCol = Nothing
        PsortCol = Nothing
        Exit Sub
Err_:
        PstrCol = Nothing
        PsortCol = Nothing
    End Sub

    ''' <summary>
    ''' Thickness is the height of the type's geometry bounding box. Width comes from a fixed
    ''' built-in parameter number. Returns True if either was found; outputs start at 0.
    ''' </summary>
    Public Function GetContFootBearingDimsFromParams(ByVal cfoot As WallFoundationType, ByRef width As Double, ByRef thickness As Double) As Boolean
        Dim found As Boolean
        Dim bbox As BoundingBoxXYZ
        Dim param As Parameter

        found = False
        width = 0
        thickness = 0
        If Not cfoot Is Nothing Then

            bbox = cfoot.Geometry(Nothing).GetBoundingBox
            If Not bbox Is Nothing Then
                thickness = bbox.Max.Z - bbox.Min.Z
                found = True
            End If
            param = cfoot.Parameter(CType(-1001562, BuiltInParameter))
            If Not param Is Nothing Then
                width = param.AsDouble
                found = True
            End If
        End If

        GetContFootBearingDimsFromParams = found

    End Function
    ''' <summary>
    ''' Only the width parameter is written.
    ''' </summary>
    Public Sub SetContFootBearingDimsToParams(ByVal cfoot As WallFoundationType, ByRef width As Double, ByRef thickness As Double)
        Dim param As Parameter

        If Not cfoot Is Nothing Then

            param = cfoot.Parameter(CType(-1001562, BuiltInParameter))
            If Not param Is Nothing Then
                param.Set(width)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Thickness comes from the bounding-box height, heel and toe from fixed built-in parameter
    ''' numbers. Returns True if any was found.
    ''' </summary>
    Public Function GetContFootRetainingDimsFromParams(ByVal cfoot As WallFoundationType, ByRef toe As Double, ByRef heel As Double, ByRef thickness As Double) As Boolean
        Dim found As Boolean
        Dim bbox As BoundingBoxXYZ
        Dim param As Parameter

        found = False
        toe = 0
        heel = 0
        thickness = 0
        If Not cfoot Is Nothing Then

            bbox = cfoot.Geometry(Nothing).GetBoundingBox
            If Not bbox Is Nothing Then
                thickness = bbox.Max.Z - bbox.Min.Z
                found = True
            End If
            param = cfoot.Parameter(CType(-1001555, BuiltInParameter))
            If Not param Is Nothing Then
                heel = param.AsDouble
                found = True
            End If
            param = cfoot.Parameter(CType(-1001553, BuiltInParameter))
            If Not param Is Nothing Then
                toe = param.AsDouble
                found = True
            End If
        End If
        GetContFootRetainingDimsFromParams = found

    End Function
    ''' <summary>
    ''' Writes only a writable parameter and returns True only when the value read back equals
    ''' value, e.g. setting 5 and reading 5.
    ''' </summary>
    Public Function SetParameter(ByVal Element As Element, ByVal parNum As BuiltInParameter, ByVal parEnglishName As String, ByVal value As Integer) As Boolean
        Dim par As Parameter
        Dim conf As Integer
        SetParameter = False
        par = GetParameterByEnum(Element, parNum, parEnglishName)
        If Not par Is Nothing Then
            If Not par.IsReadOnly Then
                conf = par.AsInteger
                par.Set(value)
                If par.AsInteger = value Then
                    SetParameter = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same read-back check as SetParameter, comparing the stored ElementId's value with IDvalue.
    ''' </summary>
    Public Function SetIDParameter(ByVal Element As Element, ByVal parNum As BuiltInParameter, ByVal parEnglishName As String, ByVal IDvalue As Long) As Boolean
        Dim par As Parameter
        Dim conf As ElementId
        SetIDParameter = False
        par = GetParameterByEnum(Element, parNum, parEnglishName)
        If Not par Is Nothing Then
            If Not par.IsReadOnly Then
                conf = par.AsElementId()
                conf = New ElementId(IDvalue)
                par.Set(conf)
                If par.AsElementId.Value = IDvalue Then
                    SetIDParameter = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Width and length are written through fixed built-in numbers, thickness by the name
    ''' "Thickness". Missing or read-only parameters are skipped.
    ''' </summary>
    Public Sub SetFootingDimsToParams(ByVal symb As Element, ByRef width As Double, ByRef length As Double, ByRef thickness As Double)
        Dim param As Parameter

        param = symb.Parameter(CType(-1001568, BuiltInParameter))
        If Not param Is Nothing Then
            If Not param.IsReadOnly Then
                param.Set(width)
            End If
        End If

        param = symb.Parameter(CType(-1001569, BuiltInParameter))
        If Not param Is Nothing Then
            If Not param.IsReadOnly Then
                param.Set(length)
            End If
        End If

        param = GetParameterByFootingDim(symb, "Thickness")
        If Not param Is Nothing Then
            If Not param.IsReadOnly Then
                param.Set(thickness)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads each dimension by name and zeroes outputs that are not found. Thickness falls back to
    ''' "Epaisseur". If nothing is found on a FamilyInstance, it retries on its symbol; the symbol
    ''' is not a FamilyInstance, so the recursion stops there.
    ''' </summary>
    Public Function GetFootingDimsFromParams(ByVal elem As Element, ByRef width As Double, ByRef length As Double, ByRef thickness As Double, ByRef diameter As Double, ByRef radius As Double) As Boolean
        Dim found As Boolean
        Dim param As Parameter

        found = False
        width = 0
        param = GetParameterByFootingDim(elem, "Width")
        If Not param Is Nothing Then
            width = param.AsDouble
            found = True
        End If

        length = 0
        param = GetParameterByFootingDim(elem, "Length")
        If Not param Is Nothing Then
            length = param.AsDouble
            found = True
        End If

        thickness = 0
        param = GetParameterByFootingDim(elem, "Thickness")
        If param Is Nothing Then param = GetParameterByFootingDim(elem, "Epaisseur")
        If Not param Is Nothing Then
            thickness = param.AsDouble
            found = True
        End If


        diameter = 0
        param = GetParameterByFootingDim(elem, "Diameter")
        If Not param Is Nothing Then
            diameter = param.AsDouble
            found = True
        End If

        radius = 0
        param = GetParameterByFootingDim(elem, "Radius")
        If Not param Is Nothing Then
            radius = param.AsDouble
            found = True
        End If

        If Not found Then
            If TypeOf elem Is FamilyInstance Then
                found = GetFootingDimsFromParams(CType(elem, FamilyInstance).Symbol, width, length, thickness, diameter, radius)
            End If
        End If

        GetFootingDimsFromParams = found

    End Function
End Class
