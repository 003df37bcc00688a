''' <summary>
''' Represents the infinite straight line through two points in the general form A*x + B*y + C = 0,
''' with A = y0 - y1 and B = x1 - x0. Assign sets the three coefficients together with the normal
''' length sqrt(A² + B²), and the constructor also runs it, so every distance and axis query reads
''' the same cached values. A shared helper intersects the lines through two SegmentM values, and
''' Point2DCollection uses it to find where a line crosses a polyline.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Structure LineM

    Private _a As Double
    Private _b As Double
    Private _c As Double
    ''' <summary>
    ''' Length of the normal vector (A, B), which equals the distance between the two defining
    ''' points; distances are divided by it, and it is zero when both points coincide.
    ''' </summary>
    Private _distanceDenominator As Double

    Public Sub New(x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        Call Me.Assign(x0, y0, x1, y1)
        _a = y0 - y1
        _b = x1 - x0
        _c = -_a * x0 - _b * y0
        _distanceDenominator = Math.Sqrt((_a ^ 2) + (_b ^ 2))
    End Sub

    Public Sub Assign(A As PointM, B As PointM)
        Me.Assign(A.X, A.Y, B.X, B.Y)
    End Sub
    ''' <summary>
    ''' C is chosen so the first point satisfies A*x0 + B*y0 + C = 0; the second satisfies it too,
    ''' because A*(x1 - x0) + B*(y1 - y0) cancels. Example: (0,0) to (4,3) gives A = -3, B = 4, C =
    ''' 0 and a normal length of 5.
    ''' </summary>
    Public Sub Assign(x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        _a = y0 - y1
        _b = x1 - x0
        _c = -_a * x0 - _b * y0
        _distanceDenominator = Math.Sqrt((_a ^ 2) + (_b ^ 2))
    End Sub


    ReadOnly Property A As Double
        Get
            Return _a
        End Get
    End Property

    ReadOnly Property B As Double
        Get
            Return _b
        End Get
    End Property

    ReadOnly Property C As Double
        Get
            Return _c
        End Get
    End Property

    ''' <summary>
    ''' A is zero only when both defining points share the same Y, so the line runs parallel to the
    ''' X axis; the test is exact, with no tolerance.
    ''' </summary>
    ReadOnly Property IsHorizontal() As Boolean
        Get
            Return (_a = 0I)
        End Get
    End Property

    ''' <summary>
    ''' B is zero only when both defining points share the same X.
    ''' </summary>
    ReadOnly Property IsVertical() As Boolean
        Get
            Return (_b = 0I)
        End Get
    End Property

    Public Function DistanceToPoint(point As Point) As Double
        Return DistanceToPoint(point.X, point.Y)
    End Function
    Public Function DistanceToPoint(pt As PointM) As Double
        Return DistanceToPoint(pt.X, pt.Y)
    End Function
    ''' <summary>
    ''' Takes the absolute value of the line equation at the point and divides by the normal length
    ''' to get the perpendicular distance. Example: line (0,0)-(4,3) and point (4,0) give |-12 + 0 +
    ''' 0| / 5 = 2.4. When the defining points coincide, the divisor is zero and the result is NaN
    ''' or infinity.
    ''' </summary>
    Public Function DistanceToPoint(x As Double, y As Double) As Double
        ' http://en.wikipedia.org/wiki/Distance_from_a_point_to_a_line
        Return Math.Abs(_a * x + _b * y + _c) / _distanceDenominator
    End Function

    ''' <summary>
    ''' Solves the line equation for x at the given y; a horizontal line has no single x, so NaN is
    ''' returned.
    ''' </summary>
    Public Function X(y As Double) As Double
        If (_a = 0I) Then
            Return Double.NaN
        Else
            Return -(_b * y + Me.C) / _a
        End If
    End Function

    ''' <summary>
    ''' Solves the line equation for y at the given x; a vertical line has no single y, so NaN is
    ''' returned.
    ''' </summary>
    Public Function Y(x As Double) As Double
        If (_b = 0I) Then
            Return Double.NaN
        Else
            Return -(_a * x + Me.C) / _b
        End If
    End Function

    ''' <summary>
    ''' Intersects the infinite lines through the two segments using the determinant form; no test
    ''' keeps the result within either segment's extent.
    ''' </summary>
    Public Shared Function LineLineIntersection(segA As SegmentM, segB As SegmentM) As PointM
        Dim pt As New PointM()

        ' Get the segments' parameters.
        Dim dx12 As Double = segA.DeltaX()
        Dim dy12 As Double = segA.DeltaY()
        Dim dx34 As Double = segB.DeltaX()
        Dim dy34 As Double = segB.DeltaY()

        ' Zero when the segments are parallel or collinear, and then the divisions below give
        ' infinite or NaN coordinates; GetPointsOfIntersection drops such results.
        Dim denominator As Double = (dx12 * dy34 - dy12 * dx34)
        Dim crossA As Double = segA.B.X * segA.A.Y - segA.B.Y * segA.A.X
        Dim crossB As Double = segB.B.X * segB.A.Y - segB.B.Y * segB.A.X

        ' Find the point of intersection.
        pt.X = (crossA * dx34 - dx12 * crossB) / denominator
        pt.Y = (crossA * dy34 - dy12 * crossB) / denominator
        Return pt

    End Function
End Structure
