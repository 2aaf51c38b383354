' Tracks, for each Revit element id, the analysis unique id the element had before a transfer and
' the one it has after, so an old id can be turned into the new one. Both tables are filled only
' when the COM version number is above 20; they keep the first value recorded per element and
' never store zero. Old ids come from the element's update parameter or are passed in. New ids
' come from its unique-id parameter or are passed in. Old2New joins the two tables on the element
' id.
Imports Autodesk.Revit.DB
Imports syspathsLib

Public Class clRobotRUIDSynchronizer
    ''' <summary>
    ''' Element id value to the unique id before the transfer.
    ''' </summary>
    Private OldRUIDsDict As Scripting.Dictionary
    ''' <summary>
    ''' Element id value to the unique id after the transfer.
    ''' </summary>
    Private NewRUIDsDict As Scripting.Dictionary


    '-------------------------------------------------------------------------------------------------------
    Public Sub SetOldRUID(ByVal Elem As Element)
        Dim RUID As Integer
        If RobotCOMVersion.RM_COMVersion > 20 Then
            If Not OldRUIDsDict.Exists(Elem.Id.Value) Then
                ' Reads the id from the element's update parameter. It is 0 when the parameter is
                ' absent, and then nothing is stored.
                RUID = UniqueIdUpdate(Elem)
                If RUID > 0 Then
                    Call OldRUIDsDict.Add(Elem.Id.Value, RUID)
                    Return
                End If
            Else
                RUID = 0
            End If
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------
    Public Sub SetOldRUID(ByVal Elem As Element, ByVal RobotUniqueId As Integer)
        If RobotCOMVersion.RM_COMVersion > 20 Then
            If Not OldRUIDsDict.Exists(Elem.Id.Value) Then
                If RobotUniqueId > 0 Then
                    Call OldRUIDsDict.Add(Elem.Id.Value, RobotUniqueId)
                    Return
                End If
            Else
                RobotUniqueId = 0
            End If
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------
    Public Sub SetNewRUID(ByVal Elem As Element)
        ' 0 when the parameter is missing, which the overload below refuses to store.
        Dim RUID As Integer = UniqueId(Elem)
        Call SetNewRUID(Elem.Id, RUID)
    End Sub
    '-------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Records the new unique id given to the element in the analysis model, under the same rules
    ''' as SetOldRUID: above COM version 20 only, first value kept, zero not stored.
    ''' </summary>
    Public Sub SetNewRUID(ByVal ElemId As ElementId, ByVal RobotUniqueId As Integer)
        If RobotCOMVersion.RM_COMVersion > 20 Then
            If Not NewRUIDsDict.Exists(ElemId.Value) AndAlso RobotUniqueId > 0 Then
                Call NewRUIDsDict.Add(ElemId.Value, RobotUniqueId)
            End If
        End If
    End Sub
    '-------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The new unique id of the element whose old id is OldRUID, or 0 when no element had it or
    ''' the element got no new id.
    ''' </summary>
    Public Function Old2New(ByVal OldRUID As Integer) As Integer
        ' Linear scan over the old values; if two elements share an old id, the first one found
        ' decides. For example, with old {7→40} and new {7→55}, Old2New(40) returns 55.
        For Each Key In OldRUIDsDict.Keys()
            If OldRUIDsDict.Item(Key) = OldRUID Then
                If NewRUIDsDict.Exists(Key) Then Return NewRUIDsDict.Item(Key)
                Exit For
            End If
        Next
        Return 0
    End Function
    '-------------------------------------------------------------------------------------------------------
    Public Function OldExists(ByVal OldRUID As Integer) As Integer
        If NewRUIDsDict.Exists(OldRUID) Then
            Return True
        Else
            Return False
        End If
    End Function

    '---------------------------------------
    Private Function UniqueId(ByVal Elem As Element) As Integer
        Dim Result As Integer = 0
        Dim p As Parameter

        p = TheRevitParameters.GetUniqueIDParameterByGUID(Elem)
        If p IsNot Nothing Then
            ' The parameter is read as an integer, and the result stays 0 when the element lacks
            ' it.
            Result = p.AsInteger()
        End If
        Return Result
    End Function
    '---------------------------------------
    Private Function UniqueIdUpdate(ByVal Elem As Element) As Integer
        Dim Result As Integer = 0
        Dim p As Parameter

        p = TheRevitParameters.GetUniqueIDUpdateParameterByGUID(Elem)
        If p IsNot Nothing Then
            Result = p.AsInteger()
        End If
        Return Result
    End Function

    '---------------------------------------
    Public Sub New()
        OldRUIDsDict = CreateObject("Scripting.Dictionary")
        NewRUIDsDict = CreateObject("Scripting.Dictionary")

    End Sub
End Class
