' Reads and writes string parameters in a custom schema of the analysis model, either on the
' project (unique id 0) or on a single object. RobotParametersInit opens the server and schema
' lazily, and every get or set goes through it, so callers need no setup. The send routines store
' the source project path, a selection flag and two parallel space-separated lists of element ids
' and unique ids. PartialSendInfoInit later parses those lists once into a dictionary that
' RSTId2RMRuid queries.
Option Compare Text
Imports Autodesk.Revit.DB
Imports System.Collections.Generic
Imports RobotOM

Friend Class clRobotParameters
   ''' <summary>
   ''' Schema name under which every parameter below is created.
   ''' </summary>
   Public Const PAR_DRevit2Robot_SCHEMA As String = "www.tordelix.com/DRevit2Robot"
   Public Const PAR_DRevit2Robot_REVIT_PROJECT_NAME As String = "Revit Project Name"
   Public Const PAR_DRevit2Robot_SEND_SELECTION As String = "Send Selection"
   Public Const PAR_DRevit2Robot_SEND_SELECTION_ID_LIST As String = "Send Selection Id List"
   Public Const PAR_DRevit2Robot_SEND_SELECTION_RUID_LIST As String = "Send Selection Ruid List"
   Public Const PAR_DRevit2Robot_SEND_CURTAIN_WALLS As String = "Revit Curtain Walls"
   Public Const PAR_DRevit2Robot_SEND_REVIT_SUPER_BARS As String = "Revit Super Bars"
   Public Const PAR_DRevit2Robot_LINK_SESSION_ID As String = "R2R Link Session ID"
   Public Const PAR_DRevit2Robot_OriginOffset As String = "R2R Origin Offset"
   Public Const PAR_DRevit2Robot_BAR_PHYSICAL_POSITION As String = "BarPhysicalPosition"
   '-----------------------------------------------------------------
   Public Server As RobotOM.IRobotParamServer = Nothing
   Public Schema As RobotOM.IRobotParamSchema = Nothing
   '-----------------------------------------------------------------
   Public Sub RobotParametersInit()
      ' Initialises only once, and only when the COM interface supports attributes. Otherwise the
      ' fields stay Nothing.
      If Server Is Nothing AndAlso RobotCOMVersion.RM_IsCOMWithAttributes Then
         InitServerAndSchema()
      End If
   End Sub
   '-----------------------------------------------------------------
   Public Sub RobotParametersReInit()
      ' Refreshes the server and schema only when they were set up before, so a never-used
      ' instance stays uninitialised.
      If Server IsNot Nothing AndAlso RobotCOMVersion.RM_IsCOMWithAttributes Then
         Call InitServerAndSchema()
      End If
   End Sub
   '-----------------------------------------------------------------
   Private Sub InitServerAndSchema()
      Server = TheRobotStructure.ExtParams
      If Not (Server Is Nothing) Then
         Schema = Server.Schemas().Create(PAR_DRevit2Robot_SCHEMA)
      End If
   End Sub
   '-----------------------------------------------------------------
   Public Function SetProjectParameter(ByVal ParamName As String, ByVal ParamValue As String) As Boolean
      ' Unique id 0 addresses the project rather than an object.
      Return SetParameter(0, ParamName, ParamValue)

   End Function
   '-----------------------------------------------------------------
   Public Function SetParameter(ByVal ruid As Integer, ByVal ParamName As String, ByVal ParamValue As String) As Boolean
      Dim Result As Boolean = False

      RobotParametersInit()
      If Not (Schema Is Nothing) Then
         SetParameter1(ruid, ParamName, ParamValue)
         ' True means the value was handed to the schema. Nothing is read back to confirm it was
         ' stored.
         Result = True

      End If
      Return Result
   End Function
   '-----------------------------------------------------------------
   Private Sub SetParameter1(ByVal ruid As Integer, ByVal ParamName As String, ByVal ParamValue As String)
      Dim ParamDef As RobotOM.IRobotParamDef

      ' The definition is rebuilt and added on every set, as a read-only string shown in the user
      ' interface.
      ParamDef = New RobotOM.RobotParamDefClass
      ParamDef.Name = ParamName
      ParamDef.ValueType = IRobotParamValueType.I_PVT_STRING
      ParamDef.GuiReadOnly = True
      ParamDef.GuiVisible = True
      Schema.Def.AddParam(ParamDef)

      Schema.SetParam(ruid, ParamName, ParamValue)
   End Sub
   '-----------------------------------------------------------------
   Public Function GetProjectParameter(ByVal ParamName As String) As String
      Return GetParameter(0, ParamName)
   End Function
   '-----------------------------------------------------------------
   Public Function GetParameter(ByVal ruid As Integer, ByVal ParamName As String) As String
      Dim Result As String = ""

      RobotParametersInit()
      If Not (Schema Is Nothing) Then
         Result = GetParameter1(ruid, ParamName)
      End If
      Return Result
   End Function
   '-----------------------------------------------------------------
   Private Function GetParameter1(ByVal ruid As Integer, ByVal ParamName As String) As String
      Dim ParamExist As Boolean

      ' A missing parameter, or any exception from the schema, yields an empty string.
      Dim RetValue As String = ""
      Try
         ParamExist = Schema.GetParam(ruid, ParamName, RetValue)
         If Not ParamExist Then
            RetValue = "???"
            RetValue = ""
         End If

      Catch ex As Exception
         RetValue = "???"
         RetValue = ""
      End Try
      GetParameter1 = RetValue
   End Function
   '-----------------------------------------------------------------
   Public Sub SetSendParameters(ByVal SendSelection As Boolean)
      Call SetProjectParameter(PAR_DRevit2Robot_REVIT_PROJECT_NAME, RevitUtl.TheRevitDocument.PathName)
      ' The Boolean converts to the text "True" or "False", which
      ' IsRMProjectCreatedFromRevitSelection compares against.
      Dim val As String = False
      If SendSelection Then
         val = True
      End If
      Call SetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION, val)

   End Sub

   '-----------------------------------------------------------------
   Public Sub SetComplexSendParameters(ByVal SendSelection As Boolean,
                  ByRef nElem2Process As Integer, ByRef vElem2Process() As ElementId, ByRef vElem2ProcessRobotRuid() As Integer,
                  ByRef nObj2Process As Integer, ByRef vObj2Process() As ElementId, ByRef vObj2ProcessRobotRuid() As Integer)
      Dim sIds As String
      Dim sRUIDs As String

      SetSendParameters(SendSelection)
      ' Element ids and then object ids go into one id list and one unique-id list in the same
      ' order, so ParseIdsAndRuids can pair the i-th id with the i-th unique id.
      Call SprintfIds(sIds, nElem2Process, vElem2Process)
      Call SprintfIds(sRUIDs, nElem2Process, vElem2ProcessRobotRuid)
      Call SprintfIds(sIds, nObj2Process, vObj2Process)
      Call SprintfIds(sRUIDs, nObj2Process, vObj2ProcessRobotRuid)

      LoadIdsToString(sIds)
      LoadRuidsToString(sRUIDs)
      ' The lists are written only when both are non-empty; otherwise any lists already stored are
      ' left untouched.
      If Len(sIds) > 0 And Len(sRUIDs) > 0 Then
         Call SetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION_ID_LIST, sIds)
         Call SetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION_RUID_LIST, sRUIDs)
      End If

   End Sub

   '---------------------------------------------------------------------------------------------------------------
   Public Function IsRMProjectCreatedFromRevitSelection() As Boolean
      Dim Result As Boolean = False

      Dim s As String = GetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION)
      ' Option Compare Text makes this comparison case-insensitive.
      If s = "True" Then
         Result = True
      End If

      Return Result

   End Function
   '---------------------------------------------------------------------------------------------------------------
   Public Sub SprintfIds(ByRef s As String, ByVal vSize As Integer, ByRef v() As ElementId)
      Dim i, Len0 As Integer
      ' A separator goes before the first value only when s already holds text, so calls chain: ""
      ' with [5, 9] gives "5 9", and then [3] makes "5 9 3".
      Len0 = Len(s)

      For i = 0 To vSize - 1
         If (i > 0 Or Len0 > 0) Then s = s & " "
         s = s & Trim(Str(v(i).Value))
      Next i


   End Sub
   '---------------------------------------------------------------------------------------------------------------
   Public Sub SprintfIds(ByRef s As String, ByVal vSize As Integer, ByRef v() As Integer)
      ' Param\Project shows ":Send Selection Id List" using the Ids
      ' and ":Send Selection Ruid List" using the Ruids

      Dim i, Len0 As Integer
      ' Same format as the ElementId overload, writing the integers directly.
      Len0 = Len(s)

      For i = 0 To vSize - 1
         If (i > 0 Or Len0 > 0) Then s = s & " "
         s = s & Trim(Str(v(i)))
      Next i
   End Sub

    '---------------------------------------------------------------------------------------------------------------
    Private Sub ParseIdsAndRuids(ByVal m_RSTId2RMRuid As Dictionary(Of Integer, Integer), ByVal sId As String, ByVal sRuid As String)
        ' Walks both space-separated lists in step. lastLabel is set as soon as either list runs
        ' out, so extra entries in the longer list are ignored.
        Dim strSeparator As String = " "
        Dim lenId As Integer = Len(sId)
        Dim lenRuid As Integer = Len(sRuid)
        Dim posId As Integer = 1, posRuid As Integer = 1
        Dim nextPosId As Integer = 0, nextPosRuid As Integer = 0
        Dim sRuid1, sId1 As String
        Dim id, ruid As Integer
        Dim lastLabel As Boolean = False
        Do
            ' First Get Id
            nextPosId = InStr(posId, sId, strSeparator)
            If nextPosId <= 0 Then
                nextPosId = lenId + 1
                lastLabel = True
            End If
            sId1 = Mid(sId, posId, nextPosId - posId)
            posId = nextPosId + 1

            ' Then get Ruid
            nextPosRuid = InStr(posRuid, sRuid, strSeparator)
            If nextPosRuid <= 0 Then
                nextPosRuid = lenRuid + 1
                lastLabel = True
            End If
            sRuid1 = Mid(sRuid, posRuid, nextPosRuid - posRuid)
            posRuid = nextPosRuid + 1
            ' Val gives 0 for empty or non-numeric tokens, such as those from empty lists or
            ' double spaces, and such pairs are skipped below.
            id = Val(sId1)
            ruid = Val(sRuid1)

            'and update dictionary
            If (id > 0 And ruid > 0) Then
                ' A repeated id keeps its first unique id. For example, sId "10 11" with sRuid "5
                ' 6" gives 10→5 and 11→6.
                If Not m_RSTId2RMRuid.ContainsKey(id) Then
                    m_RSTId2RMRuid.Add(id, ruid)
                End If

            End If

        Loop Until lastLabel
    End Sub

   '-----------------------------------------------------------------------
   Private m_PartialSendInfoInit As Boolean = False
   ''' <summary>
   ''' Maps a Revit element id value to an analysis unique id, filled from the stored send lists.
   ''' </summary>
   Private m_RSTId2RMRuid As New Dictionary(Of Integer, Integer)
   Public Sub PartialSendInfoInit()
      If Not m_PartialSendInfoInit Then
         m_PartialSendInfoInit = True
         If m_RSTId2RMRuid IsNot Nothing Then
            Dim sIds As String
            Dim sRuids As String
            sIds = GetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION_ID_LIST)
            sRuids = GetProjectParameter(PAR_DRevit2Robot_SEND_SELECTION_RUID_LIST)
            Call ParseIdsAndRuids(m_RSTId2RMRuid, sIds, sRuids)
         End If
      End If

   End Sub

   '----------------------------------------------------------------------------------------
   Public Function IsPartialSendInfo() As Boolean
      Dim Result As Boolean = False
      Call PartialSendInfoInit()
      ' True only when the stored lists produced at least one valid pair.
      If m_RSTId2RMRuid.Count > 0 Then
         Result = True

      End If
      Return Result
   End Function

   '-------------------------------------------------------------------------------------------------
   Public Function RSTId2RMRuid(ByVal Element As Element) As Integer
      Return RSTId2RMRuid(Element.Id.Value)
   End Function
   '-------------------------------------------------------------------------------------------------
   Public Function RSTId2RMRuid(ByVal id As Integer) As Integer
      RSTId2RMRuid = 0

      On Error Resume Next
      Call PartialSendInfoInit()
      ' An id missing from the dictionary makes the indexer raise, and Resume Next then leaves the
      ' 0 set above.
      RSTId2RMRuid = m_RSTId2RMRuid(id)


   End Function

End Class
