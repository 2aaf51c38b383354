''' <summary>
''' Holds a pair of 3D corner points, min and max, each with its own flag recording whether it has
''' been assigned. Reading a corner that was never assigned throws instead of returning the default
''' origin. AreSet is true only once both setters have run.
''' </summary>
Friend Class clExtents

    ''' <summary>
    ''' Starts as the default origin, which the getter never returns until IsMinSet is true.
    ''' </summary>
    Private Min_ As System.Windows.Media.Media3D.Point3D = Nothing
    Private Max_ As System.Windows.Media.Media3D.Point3D = Nothing
    Private IsMinSet As Boolean = False
    Private IsMaxSet As Boolean = False

    Public Function AreSet() As Boolean
        'Returns true if min and max vertex are set/computed
        If IsMinSet And IsMaxSet Then AreSet = True Else AreSet = False
    End Function
    Public Property Min() As System.Windows.Media.Media3D.Point3D
        Get
            'Returns the Min vertex. If not defined, an exception is thrown
            If Not IsMinSet Then
                Throw New Exception("Extents not set")
            Else
                Min = Min_
            End If
        End Get

        Set(ByVal value As System.Windows.Media.Media3D.Point3D)
            ' Point3D is a value type, so later changes to the caller's point do not reach the
            ' stored corner.
            Min_.X = value.X
            Min_.Y = value.Y
            Min_.Z = value.Z
            IsMinSet = True
        End Set
    End Property

    Public Property Max() As System.Windows.Media.Media3D.Point3D
        Get
            If Not IsMaxSet Then
                Throw New Exception("Extents not set")
            Else
                Max = Max_
            End If
        End Get

        Set(ByVal value As System.Windows.Media.Media3D.Point3D)
            Max_.X = value.X
            Max_.Y = value.Y
            Max_.Z = value.Z
            IsMaxSet = True
        End Set
    End Property

End Class
