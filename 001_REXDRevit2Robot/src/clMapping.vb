''' <summary>
''' Keeps id correspondences between RM and RS numbering in dictionaries: a one-to-one pair kept in
''' both directions, a list of many RM ids per RS id, and a node-to-bar lookup. Each Insert method
''' adds an entry only when its key is new and returns whether it did.
''' </summary>
Friend Class clMapping
  Public Enum RMIdType
    RUID = 0
    UNUM
  End Enum
  Public RMId2RSId As Dictionary(Of Integer, Integer)
  Public RSId2RMId As Dictionary(Of Integer, Integer)
  Public RSId2ManyRMId As Dictionary(Of Integer, List(Of Integer))
  Public RMNodeId2RMBarId As Dictionary(Of Integer, Integer)
  Public RobotIdType As RMIdType = RMIdType.RUID

  Public Function InsertNode2BarEntry(ByVal node As Integer, ByVal bar As Integer) As Boolean
    InsertNode2BarEntry = False
    If Not RMNodeId2RMBarId.ContainsKey(node) Then
      RMNodeId2RMBarId.Add(node, bar)
      InsertNode2BarEntry = True
    End If
  End Function

  ''' <summary>
  ''' The pair is added only if neither id is mapped yet, which keeps RMId2RSId and RSId2RMId exact
  ''' inverses. For example, after (5,9) is added, both (5,10) and (6,9) return False.
  ''' </summary>
  Public Function InsertRMRSEntries(ByVal RMId As Integer, ByVal RSId As Integer) As Boolean
    InsertRMRSEntries = False
    Dim existsRM As Boolean = RMId2RSId.ContainsKey(RMId)
    Dim existsRS As Boolean = RSId2RMId.ContainsKey(RSId)
    If Not existsRM And Not existsRS Then
      RMId2RSId.Add(RMId, RSId)
      RSId2RMId.Add(RSId, RMId)
      InsertRMRSEntries = True
    End If
  End Function

  Public Function InsertManyRMToOneRSEntry(ByVal RMIds As List(Of Integer), ByVal RSId As Integer) As Boolean
    InsertManyRMToOneRSEntry = False
    If Not RSId2ManyRMId.ContainsKey(RSId) Then
      ' Copies the ids, so later changes to the caller's list do not alter the stored mapping.
      Dim L As New List(Of Integer)
      For Each RMId As Integer In RMIds
        L.Add(RMId)
      Next
      RSId2ManyRMId.Add(RSId, L)
      InsertManyRMToOneRSEntry = True
    End If
  End Function

  Public Sub New()
    RMId2RSId = New Dictionary(Of Integer, Integer)
    RSId2RMId = New Dictionary(Of Integer, Integer)
    RSId2ManyRMId = New Dictionary(Of Integer, List(Of Integer))
    RMNodeId2RMBarId = New Dictionary(Of Integer, Integer)
  End Sub

End Class
