Imports OGLmain.ClassFunction3D

''' <summary>
''' The vector rules that the drawing rests on.
''' </summary>
Public Class GeometryTests

    ''' <summary>
    ''' Shorthand so each case below reads as a plain coordinate triple.
    ''' </summary>
    Private Shared Function P(x As Double, y As Double, z As Double) As Point3D
        Return New Point3D(x, y, z)
    End Function

    <Fact>
    Public Sub Point3D_Rotate_TurnsAboutAnyLengthOfAxisByTheRightHandRule()
        ' A quarter turn of the x unit vector about a z axis of length 5 gives the y unit vector,
        ' so the axis length does not scale the turn and a positive angle turns counterclockwise
        ' seen from the axis tip.
        Dim r = P(1, 0, 0).Rotate(P(0, 0, 5), Math.PI / 2)
        Assert.Equal({0.0, 1.0, 0.0}, {r.X, r.Y, r.Z})

        r = P(0, 1, 0).Rotate(P(2, 0, 0), Math.PI / 2)
        Assert.Equal({0.0, 0.0, 1.0}, {r.X, r.Y, r.Z})

        ' A half turn about y negates x and z and keeps y, so (1, 2, 3) becomes (-1, 2, -3).
        r = P(1, 2, 3).Rotate(P(0, 1, 0), Math.PI)
        Assert.Equal({-1.0, 2.0, -3.0}, {r.X, r.Y, r.Z})
    End Sub

    <Fact>
    Public Sub Point3D_Angle_LiesBetweenZeroAndPi()
        ' Angle is unsigned and ignores length: parallel vectors give 0, opposite ones pi, and
        ' (-1, 1, 0) gives 3pi/4 rather than a negative value.
        Assert.Equal(0.0, P(1, 0, 0).Angle(P(3, 0, 0)))
        Assert.Equal(Math.PI / 2, P(1, 0, 0).Angle(P(0, 0, 2)), 10)
        Assert.Equal(Math.PI / 4, P(1, 0, 0).Angle(P(1, 1, 0)), 10)
        Assert.Equal(3 * Math.PI / 4, P(1, 0, 0).Angle(P(-1, 1, 0)), 10)
        Assert.Equal(Math.PI, P(1, 0, 0).Angle(P(-2, 0, 0)), 10)
    End Sub

    <Fact>
    Public Sub Point3D_Angle360_GoesRoundTheWholeTurnAboutTheNormal()
        Dim n = P(0, 0, 1)
        ' Angle360 is in degrees, unlike Angle, and runs counterclockwise about n, so minus y
        ' gives 270 rather than -90.
        Assert.Equal(0.0, P(1, 0, 0).Angle360(P(1, 0, 0), n))
        Assert.Equal(90.0, P(1, 0, 0).Angle360(P(0, 1, 0), n))
        Assert.Equal(180.0, P(1, 0, 0).Angle360(P(-1, 0, 0), n))
        Assert.Equal(270.0, P(1, 0, 0).Angle360(P(0, -1, 0), n))
        Assert.InRange(P(1, 0, 0).Angle360(P(1, 1, 0).Normalize(), n), 44.9, 45.1)
        Assert.InRange(P(1, 0, 0).Angle360(P(1, -1, 0).Normalize(), n), 314.9, 315.1)
        ' About the opposite normal the turn runs the other way.
        Assert.Equal(90.0, P(1, 0, 0).Angle360(P(0, -1, 0), P(0, 0, -1)))
    End Sub

    <Fact>
    Public Sub Point2D_Angle_IsSignedCounterclockwiseFromMinusHalfPiToThreeHalvesPi()
        ' Point2D.Angle is in radians and signed, but only down to -pi/2: (-1, -1) gives 5pi/4,
        ' not -3pi/4.
        Dim x As New ClassFunction2D.Point2D(1, 0)
        Assert.Equal(0.0, x.Angle(New ClassFunction2D.Point2D(5, 0)))
        Assert.Equal(Math.PI / 2, x.Angle(New ClassFunction2D.Point2D(0, 1)), 8)
        Assert.Equal(-Math.PI / 2, x.Angle(New ClassFunction2D.Point2D(0, -1)), 8)
        Assert.Equal(3 * Math.PI / 4, x.Angle(New ClassFunction2D.Point2D(-1, 1)), 8)
        Assert.Equal(5 * Math.PI / 4, x.Angle(New ClassFunction2D.Point2D(-1, -1)), 8)
        Assert.Equal(Math.PI, x.Angle(New ClassFunction2D.Point2D(-2, 0)), 8)
        ' Two zero-length vectors give 0 rather than NaN.
        Assert.Equal(0.0, New ClassFunction2D.Point2D(0, 0).Angle(New ClassFunction2D.Point2D(0, 0)))
    End Sub

End Class
