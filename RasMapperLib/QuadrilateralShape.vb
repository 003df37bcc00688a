''' <summary>
''' Maps between a four-cornered cell and local coordinates cx, cy in [-1, 1] using bilinear shape
''' functions, where (-1,-1) is TopLeft, (1,-1) TopRight, (1,1) BottomRight and (-1,1) BottomLeft.
''' WeightedValue is the shared core: GlobalCoordinates applies it to the corner X and Y values.
''' ComputationCoordinates inverts it with Newton steps driven by Jacobian. InterpolationWeights
''' chains that inverse with WeightedValue on unit corner values to give one weight per corner for a
''' point p.
''' </summary>
Public Structure QuadrilateralShape

    Public TopLeft As PointM
    Public TopRight As PointM
    Public BottomRight As PointM
    Public BottomLeft As PointM

    Public Sub New(TopLeft As PointM, TopRight As PointM, BottomRight As PointM, BottomLeft As PointM)
        Me.TopLeft = TopLeft
        Me.TopRight = TopRight
        Me.BottomRight = BottomRight
        Me.BottomLeft = BottomLeft
    End Sub

    Public Sub Assign(TopLeft As PointM, TopRight As PointM, BottomRight As PointM, BottomLeft As PointM)
        Me.TopLeft = TopLeft
        Me.TopRight = TopRight
        Me.BottomRight = BottomRight
        Me.BottomLeft = BottomLeft
    End Sub

    Public Sub InterpolationWeights(p As PointM, ByRef TopLeftWeight As Double, ByRef TopRightWeight As Double, ByRef BottomRightWeight As Double, ByRef BottomLeftWeight As Double)

        'compute the local mesh coordinates cx and cy that represent p
        Dim cx As Double
        Dim cy As Double

        ComputationCoordinates(p, cx, cy)
        ' Passing 1 for one corner and 0 for the others isolates that corner's shape function.
        ' With TL(0,0), TR(2,0), BR(2,2), BL(0,2) and p=(1.5,1), the local coordinates are cx=0.5,
        ' cy=0, giving TL 0.125, TR 0.375 and BR 0.375.
        TopLeftWeight = WeightedValue(cx, cy, 1, 0, 0, 0)
        TopRightWeight = WeightedValue(cx, cy, 0, 1, 0, 0)
        BottomRightWeight = WeightedValue(cx, cy, 0, 0, 1, 0)
        ' The four shape functions sum to 1 everywhere, so the last weight is the remainder (0.125
        ' in the example). Points outside the cell can give negative weights.
        BottomLeftWeight = 1 - TopLeftWeight - TopRightWeight - BottomRightWeight

    End Sub

    Public Sub ComputationCoordinates(p As PointM, ByRef cx As Double, ByRef cy As Double)

        'begin the newton interation with an initial guess at the center of the quadrilateral in computational coordinates
        Dim eps As Double = 0.000001
        ' Starting at (0,0), the cell centre, where every corner weight is 0.25.
        cx = 0
        cy = 0

        'loop at most 1000 times then bail out
        Dim maxIterStep = 1000
        Dim dcx As Double
        Dim dcy As Double
        Dim iter As Integer = 0
        Do
            'solve the 2x2 system of unknown local mesh increments that relates to the form displacement
            Dim tx As Double = WeightedValue(cx, cy, TopLeft.X, TopRight.X, BottomRight.X, BottomLeft.X)
            Dim ty As Double = WeightedValue(cx, cy, TopLeft.Y, TopRight.Y, BottomRight.Y, BottomLeft.Y)
            Dim jxx As Double
            Dim jxy As Double
            Dim jyx As Double
            Dim jyy As Double
            Jacobian(cx, cy, jxx, jxy, jyx, jyy)
            ' Arguments go in Jacobian row order: dx/dcx, dx/dcy, dy/dcx, dy/dcy. The right-hand
            ' side is the residual between p and the currently mapped point.
            Utilities.Math.Solve2x2(jxx, jyx, jxy, jyy, (p.X - tx), (p.Y - ty), dcx, dcy)

            'improve the guess
            cx += dcx
            cy += dcy

            iter += 1
        Loop While iter <= maxIterStep AndAlso (Math.Abs(dcx) >= eps OrElse Math.Abs(dcy) >= eps)

    End Sub

    Public Function GlobalCoordinates(cx As Double, cy As Double) As PointM
        Dim retVal As PointM
        retVal.X = WeightedValue(cx, cy, TopLeft.X, TopRight.X, BottomRight.X, BottomLeft.X)
        retVal.Y = WeightedValue(cx, cy, TopLeft.Y, TopRight.Y, BottomRight.Y, BottomLeft.Y)
        Return retVal
    End Function

    Public Function WeightedValue(cx As Double, cy As Double, v0 As Double, v1 As Double, v2 As Double, v3 As Double) As Double

        Dim cxy As Double = cx * cy
        Dim w0 As Double = (1.0 - cx - cy + cxy) * v0
        Dim w1 As Double = (1.0 + cx - cy - cxy) * v1
        Dim w2 As Double = (1.0 + cx + cy + cxy) * v2
        Dim w3 As Double = (1.0 - cx + cy - cxy) * v3
        Return 0.25 * (w0 + w1 + w2 + w3)

    End Function


    Public Sub Jacobian(cx As Double, cy As Double, ByRef JXsee As Double, ByRef JYsee As Double, ByRef JXeta As Double, ByRef JYeta As Double)

        ' a and b weight the top and bottom edges for derivatives along cx; c and d weight the
        ' left and right edges for derivatives along cy.
        Dim a As Double = (1.0 - cy) * 0.25
        Dim b As Double = (1.0 + cy) * 0.25
        Dim c As Double = (1.0 - cx) * 0.25
        Dim d As Double = (1.0 + cx) * 0.25

        ' JXsee and JYsee are dx/dcx and dy/dcx; JXeta and JYeta are dx/dcy and dy/dcy.
        JXsee = a * (-TopLeft.X + TopRight.X) + b * (BottomRight.X - BottomLeft.X)
        JYsee = a * (-TopLeft.Y + TopRight.Y) + b * (BottomRight.Y - BottomLeft.Y)
        JXeta = c * (-TopLeft.X + BottomLeft.X) + d * (-TopRight.X + BottomRight.X)
        JYeta = c * (-TopLeft.Y + BottomLeft.Y) + d * (-TopRight.Y + BottomRight.Y)

    End Sub


    Public Overrides Function ToString() As String
        Return "p0:" & TopLeft.ToString & " p1:" & TopRight.ToString & " p2:" & BottomRight.ToString & " p3:" & BottomLeft.ToString
    End Function

End Structure
