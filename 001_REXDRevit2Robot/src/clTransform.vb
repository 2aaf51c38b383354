' Converts points, vectors, lengths, areas and elevations between RST values in feet and RSA
' values in metres, through one lazily created shared instance. A point goes to RSA by adding the
' offset and multiplying by 0.3048, and comes back by dividing and then subtracting. Vectors and
' lengths skip the offset, areas use the squared factor, and directions are copied unchanged. The
' offset is shared state set by SetRST2RSAOffset and starts at zero. Every point and elevation
' conversion made after it is set uses the new value.
Imports Autodesk.Revit.DB

Public Class clTransform 

    ''' <summary>
    ''' Offsets are held in RST units (feet) and added before scaling.
    ''' </summary>
    Private xOffsetRST2RSA As Double = 0.0 ' Coordinates updates
    Private yOffsetRST2RSA As Double = 0.0 ' Coordinates updates
    Private zOffsetRST2RSA As Double = 0.0 ' Coordinates updates
    Private scaleRST2RSA As Double = 0.3048 ' feet to mètres
    Private Shared inst As clTransform

    Public Shared ReadOnly Property Instance() As clTransform
        Get
            ' Uses lazy initialization.
            ' Note: this is not thread safe.
            If (inst Is Nothing) Then
                inst = New clTransform()
            End If
            Return inst
        End Get
    End Property


    ''' <summary>
    ''' Replaces the shift used by every later point and elevation conversion on the shared
    ''' instance.
    ''' </summary>
    Public Sub SetRST2RSAOffset(pointRST As XYZ)
        xOffsetRST2RSA = pointRST.X
        yOffsetRST2RSA = pointRST.Y
        zOffsetRST2RSA = pointRST.Z
    End Sub

    Public Sub PointRSA2RST(pointRSA As XYZ, ByRef xRST As Double, ByRef yRST As Double, ByRef zRST As Double)
        ' Inverse of PointRST2RSA. With an x offset of 10 ft, an RSA x of 6.096 m gives
        ' 6.096/0.3048 - 10 = 10 ft.
        xRST = pointRSA.X / scaleRST2RSA - xOffsetRST2RSA
        yRST = pointRSA.Y / scaleRST2RSA - yOffsetRST2RSA
        zRST = pointRSA.Z / scaleRST2RSA - zOffsetRST2RSA
    End Sub

    Public Sub PointRSA2RST(xRSA As Double, yRSA As Double, zRSA As Double, ByRef xRST As Double, ByRef yRST As Double, ByRef zRST As Double)
        xRST = xRSA / scaleRST2RSA - xOffsetRST2RSA
        yRST = yRSA / scaleRST2RSA - yOffsetRST2RSA
        zRST = zRSA / scaleRST2RSA - zOffsetRST2RSA
    End Sub

    Public Function PointRSA2RST(xRSA As Double, yRSA As Double, zRSA As Double) As XYZ
        ' XYZ division and subtraction work per component, giving the same numbers as the ByRef
        ' overloads.
        PointRSA2RST = New XYZ(xRSA, yRSA, zRSA) / scaleRST2RSA - New XYZ(xOffsetRST2RSA, yOffsetRST2RSA, zOffsetRST2RSA)
    End Function

    Public Function PointRSA2RST(pointRSA As XYZ) As XYZ
        PointRSA2RST = pointRSA / scaleRST2RSA - New XYZ(xOffsetRST2RSA, yOffsetRST2RSA, zOffsetRST2RSA)
    End Function

    Public Function VectorRSA2RST(xRSA As Double, yRSA As Double, zRSA As Double) As XYZ
        ' A vector is a difference of two points, so the offset cancels and only scaling applies.
        VectorRSA2RST = New XYZ(xRSA, yRSA, zRSA) / scaleRST2RSA
    End Function

    Public Sub VectorRSA2RST(xRSA As Double, yRSA As Double, zRSA As Double, ByRef xRST As Double, ByRef yRST As Double, ByRef zRST As Double)
        xRST = xRSA / scaleRST2RSA
        yRST = yRSA / scaleRST2RSA
        zRST = zRSA / scaleRST2RSA
    End Sub

    Public Function LengthRSA2RST(lengthRSA As Double) As Double
        LengthRSA2RST = lengthRSA / scaleRST2RSA
    End Function

    Public Function SurfaceRSA2RST(surfaceRSA As Double) As Double
        ' Areas scale by the square of the factor, so 1 m² gives about 10.764 ft².
        SurfaceRSA2RST = surfaceRSA / (scaleRST2RSA * scaleRST2RSA)
    End Function

    Public Function OffsetElevationRSA2RSTmeters(elevationRSAmeters As Double) As Double
        ' The offset is converted to metres before subtracting, so the result stays in metres.
        ' With a 10 ft offset, 6.096 m becomes 3.048 m.
        OffsetElevationRSA2RSTmeters = elevationRSAmeters - zOffsetRST2RSA * scaleRST2RSA
    End Function

    Public Function OffsetElevationRSA2RSTfeets(elevationRSAfeets As Double) As Double
        OffsetElevationRSA2RSTfeets = elevationRSAfeets - zOffsetRST2RSA
    End Function

    Public Function PointRST2RSA(pointRST As XYZ) As XYZ
        ' With zero offset, the RST point (10,0,0) gives (3.048,0,0).
        PointRST2RSA = (pointRST + New XYZ(xOffsetRST2RSA, yOffsetRST2RSA, zOffsetRST2RSA)) * scaleRST2RSA
    End Function

    Public Function VectorRST2RSA(pointRST As XYZ) As XYZ
        VectorRST2RSA = pointRST * scaleRST2RSA
    End Function

    Public Sub PointRST2RSA(pointRST As XYZ, ByRef xRSA As Double, ByRef yRSA As Double, ByRef zRSA As Double)
        xRSA = (pointRST.X + xOffsetRST2RSA) * scaleRST2RSA
        yRSA = (pointRST.Y + yOffsetRST2RSA) * scaleRST2RSA
        zRSA = (pointRST.Z + zOffsetRST2RSA) * scaleRST2RSA
    End Sub

    Public Sub PointRST2RSA(xRST As Double, yRST As Double, zRST As Double,
                            ByRef xRSA As Double, ByRef yRSA As Double, ByRef zRSA As Double)
        xRSA = (xRST + xOffsetRST2RSA) * scaleRST2RSA
        yRSA = (yRST + yOffsetRST2RSA) * scaleRST2RSA
        zRSA = (zRST + zOffsetRST2RSA) * scaleRST2RSA
    End Sub

    Public Sub VectorRST2RSA(xRST As Double, yRST As Double, zRST As Double,
                             ByRef xRSA As Double, ByRef yRSA As Double, ByRef zRSA As Double)
        xRSA = xRST * scaleRST2RSA
        yRSA = yRST * scaleRST2RSA
        zRSA = zRST * scaleRST2RSA
    End Sub

    Public Sub DirectionRST2RSA(directionRST As XYZ, ByRef xRSA As Double, ByRef yRSA As Double, ByRef zRSA As Double)
        ' Direction components are copied as given, with no scale or offset.
        xRSA = directionRST.X
        yRSA = directionRST.Y
        zRSA = directionRST.Z
    End Sub

    Public Function LengthRST2RSA(lengthRST As Double) As Double
        LengthRST2RSA = lengthRST * scaleRST2RSA
    End Function

    Public Function SurfaceRST2RSA(surfaceRST As Double, ByRef surfaceRSA As Double) As Double
        SurfaceRST2RSA = surfaceRST * (scaleRST2RSA * scaleRST2RSA)
    End Function

    Public Function OffsetElevationRST2RSAmeters(elevationRSTmeters As Double) As Double
        ' Mirror of OffsetElevationRSA2RSTmeters: adds the offset converted to metres.
        OffsetElevationRST2RSAmeters = elevationRSTmeters + zOffsetRST2RSA * scaleRST2RSA
    End Function

    Public Function OffsetElevationRST2RSAfeets(elevationRSTfeets As Double) As Double
        OffsetElevationRST2RSAfeets = elevationRSTfeets + zOffsetRST2RSA
    End Function

End Class
