Option Strict On
Option Explicit On
Option Infer Off

Imports Geospatial

''' <summary>
''' Holds two planes over the same X and Y: A to D give Z, and E to H give M.
''' </summary>
Public Structure PlaneM

    Public A As Double
    Public B As Double
    Public C As Double
    Public D As Double

    Public E As Double
    Public F As Double
    Public G As Double
    Public H As Double

    Public Sub SetCoeffientsPtPtPt(pt0 As PointM, pt1 As PointM, pt2 As PointM)
        '=(A22-A20)*(B11-B9)-(A11-A9)*(B22-B20)
        '=(A11-A9)*(C22-C20)-(A22-A20)*(C11-C9)
        '=(B22-B20)*(C11-C9)-(B11-B9)*(C22-C20)

        Dim delta01 As PointM = pt0.Delta(pt1)
        Dim delta02 As PointM = pt0.Delta(pt2)
        ' The sign of the cross product depends on the delta direction, but Z and M divide it out.
        Call SetCoeffientsPtDeltaDelta(pt0, delta01, delta02)

    End Sub

    Public Sub SetCoeffientsPtDeltaDelta(pt0 As PointM, delta01 As PointM, delta02 As PointM)
        'We use the cross product between the tangent vector of two segments perpendicular to each other to 
        'find the normal vector of a given plane.
        'The cross product of two vectors results in a vector perpendicular to both.
        'Then, the dot product between the computed perpendicular vector and (x,y,z) of a plane's point
        'results on the perpendicular distance to the plane from the origin.
        'Finally,  since the perpendicular distance to the plane is the same for the points in question,
        'we can equal the formulas and find the coefficiencts

        'Generally A,B,C
        A = delta01.Y * delta02.Z - delta01.Z * delta02.Y
        B = delta01.Z * delta02.X - delta01.X * delta02.Z
        ' C is twice the signed XY area of the triangle. When the points are collinear in XY, C is
        ' 0 and Z returns 0.
        C = delta01.X * delta02.Y - delta01.Y * delta02.X

        D = -A * pt0.X - B * pt0.Y - C * pt0.Z

        ' If pt0.M is NaN, E to H keep their previous values.
        If Double.IsNaN(pt0.M) = False Then

            'Generally E,F,G
            E = delta01.Y * delta02.M - delta01.M * delta02.Y
            F = delta01.M * delta02.X - delta01.X * delta02.M
            ' The M plane uses the same X and Y deltas, so its last component equals C.
            G = C

            H = -E * pt0.X - F * pt0.Y - G * pt0.M
        End If
    End Sub

    ''' <summary>
    ''' With C = -1 and D = z, Z returns z at every X and Y; M behaves the same with m.
    ''' </summary>
    Public Sub SetForFlatBottom(z As Double, m As Double)
        A = 0
        B = 0
        C = -1
        D = z

        E = 0
        F = 0
        G = -1
        H = m
    End Sub

    Public Function Z(X As Double, y As Double) As Double
        If C = 0 Then Return 0
        Return (-D - A * X - B * y) / C
    End Function

    Public Function M(X As Double, y As Double) As Double
        If G = 0 Then Return 0
        Return (-H - E * X - F * y) / G
    End Function

    Public Function dZ_dX() As Double
        Return -A / C
    End Function

    Public Function dM_dX() As Double
        Return -E / G
    End Function

    ''' <summary>
    ''' Compares coefficients exactly, without tolerance.
    ''' </summary>
    Public Function Equal(plane As PlaneM) As Boolean
        If A <> plane.A OrElse B <> plane.B OrElse C <> plane.C OrElse D <> plane.D Then Return False

        If E <> plane.E OrElse F <> plane.F OrElse G <> plane.G OrElse H <> plane.H Then Return False

        Return True

    End Function

End Structure
