Imports Geospatial.GDALAssist
''' <summary>
''' SegmentM is a value type. Assignment and ByVal passing copy A, B and Index, so the mutating
''' members (Assign, SwapAB, Extend, ExtendA, ExtendB, Scale, Move, MoveMidpointTo,
''' ClipToExtent) change only the variable they are called on, and calling one on a temporary
''' copy leaves the source as it was.
''' </summary>
Public Structure SegmentM
    Implements IExtent
    Public A As PointM
    Public B As PointM
    ''' <summary>
    ''' Length below which two points on a line count as one (the TIN tolerance of perimeter tests).
    ''' </summary>
    Public Const eps As Double = 0.000001
    ''' <summary>
    ''' Index is set only by the three-argument constructor and the three-argument Assign. Every
    ''' other constructor and every derived segment (Reverse, Translate, Offset, Portion,
    ''' StepForward and the like) leaves it 0.
    ''' </summary>
    Public Index As Integer

    ''' <summary>
    ''' Constructor for a new segment.
    ''' </summary>
    ''' <param name="pA"></param>
    ''' <param name="pB"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pA As PointM, ByVal pB As PointM)
        Me.A = pA
        Me.B = pB
    End Sub
    ''' <summary>
    ''' Constructor for a new segment.
    ''' </summary>
    ''' <param name="pA"></param>
    ''' <param name="pB"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pA As Point2D, ByVal pB As Point2D)
        Me.A = New PointM(pA.X, pA.Y)
        Me.B = New PointM(pB.X, pB.Y)
    End Sub

    Public Sub New(ByVal pA As PointM, ByVal pB As PointM, argIndex As Integer)
        Me.A = pA
        Me.B = pB
        Me.Index = argIndex
    End Sub

    Public Sub New(ByVal pA As Point2Double, ByVal pB As Point2Double)
        Me.A = New PointM(pA)
        Me.B = New PointM(pB)
    End Sub

    ''' <summary>
    ''' Constructor for a new segment; accepts the X and Y values of the endpoints
    ''' </summary>
    ''' <param name="aX"></param>
    ''' <param name="aY"></param>
    ''' <param name="bX"></param>
    ''' <param name="bY"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aX As Double,
                   ByVal aY As Double,
                   ByVal bX As Double,
                   ByVal bY As Double)
        ' Only X and Y are assigned here. Z and M keep the default PointM values.
        Me.A.X = aX
        Me.A.Y = aY
        Me.B.X = bX
        Me.B.Y = bY
    End Sub

    ''' <summary>
    ''' Null if either endpoint is null, so a half-set segment is treated as null.
    ''' </summary>
    Public Function IsNull() As Boolean
        If A.IsNull OrElse B.IsNull Then Return True
        Return False
    End Function

    Public Shared Function NullSegment() As SegmentM
        Return New SegmentM(PointM.NullPoint, PointM.NullPoint)
    End Function


    ''' <summary>
    ''' Assign the endpoints of this segment
    ''' </summary>
    ''' <param name="pA"></param>
    ''' <param name="pB"></param>
    ''' <remarks></remarks>
    Public Sub Assign(ByVal pA As PointM,
                    ByVal pB As PointM)
        Me.A = pA
        Me.B = pB
    End Sub

    Public Sub Assign(ByVal pA As Point2Double, ByVal pB As Point2Double)
        Me.A = New PointM(pA)
        Me.B = New PointM(pB)
    End Sub

    Public Sub Assign(pA As PointM, pB As PointM, argIndex As Integer)
        Me.A = pA
        Me.B = pB
        Me.Index = argIndex
    End Sub

    ''' <summary>
    ''' Swap A and B endpoint vertices of this segment. 
    ''' </summary>
    Public Sub SwapAB()
        Dim t As PointM = A
        A = B
        B = t
    End Sub
    ''' <summary>
    ''' Check for equality with another segment
    ''' </summary>
    Public Function EqualXY(ByVal seg As SegmentM) As Boolean
        ' Direction matters: a segment and its reverse are not equal here; EqualXYReversed
        ' covers that case.
        If Me.A.EqualXY(seg.A) AndAlso Me.B.EqualXY(seg.B) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Check if this segment is the reverse of another segment
    ''' </summary>
    Public Function EqualXYReversed(ByVal seg As SegmentM) As Boolean
        If Me.A.EqualXY(seg.B) AndAlso Me.B.EqualXY(seg.A) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maximum of x coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MaxX() As Double Implements IExtent.MaxX
        Get
            Return Math.Max(Me.A.X, Me.B.X)
        End Get
    End Property

    ''' <summary>
    ''' Minimum of x coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MinX() As Double Implements IExtent.MinX
        Get
            Return System.Math.Min(Me.A.X, Me.B.X)
        End Get
    End Property

    ''' <summary>
    ''' Maximum of y coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MaxY() As Double Implements IExtent.MaxY
        Get
            Return Math.Max(Me.A.Y, Me.B.Y)
        End Get
    End Property

    ''' <summary>
    ''' Minimum of y coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MinY() As Double Implements IExtent.MinY
        Get
            Return Math.Min(Me.A.Y, Me.B.Y)
        End Get
    End Property

    ''' <summary>
    ''' Maximum of z coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MaxZ() As Double
        Get
            Return Math.Max(Me.A.Z, Me.B.Z)
        End Get
    End Property

    ''' <summary>
    ''' Minimum of z coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MinZ() As Double
        Get
            Return Math.Min(Me.A.Z, Me.B.Z)
        End Get
    End Property

    ''' <summary>
    ''' Maximum of m coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MaxM() As Double
        Get
            Return Math.Max(Me.A.M, Me.B.M)
        End Get
    End Property

    ''' <summary>
    ''' Minimum of m coords of the two endpoints
    ''' </summary>
    Public ReadOnly Property MinM() As Double
        Get
            Return Math.Min(Me.A.M, Me.B.M)
        End Get
    End Property

    ''' <summary>
    ''' True if x and y maximum and minimum values have been defined.
    ''' </summary>
    Public ReadOnly Property MaxMinXYDefined() As Boolean Implements IExtent.MaxMinXYDefined
        Get
            ' Math.Max and Math.Min return NaN when either argument is NaN, so one NaN x or y
            ' at either endpoint makes this False.
            If Double.IsNaN(Me.MaxX) OrElse Double.IsNaN(Me.MinX) _
                OrElse Double.IsNaN(Me.MaxY) OrElse Double.IsNaN(Me.MinY) Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Change in x from point A to point B
    ''' </summary>
    Public Function DeltaX() As Double
        Return Me.B.X - Me.A.X
    End Function

    ''' <summary>
    ''' Change in y from point A to point B
    ''' </summary>
    Public Function DeltaY() As Double
        Return Me.B.Y - Me.A.Y
    End Function

    ''' <summary>
    ''' Change in z from point A to point B
    ''' </summary>
    Public Function DeltaZ() As Double
        Return Me.B.Z - Me.A.Z
    End Function

    ''' <summary>
    ''' Change in m from point A to point B
    ''' </summary>
    Public Function DeltaM() As Double
        Return Me.B.M - Me.A.M
    End Function

    ''' <summary>
    ''' True if MBR of this segment overlaps the MBR of another feature
    ''' </summary>
    Public Function MBROverlaps(ByVal ext As IExtent) As Boolean
        ' The comparisons are strict, so boxes that only touch at an edge or corner count as
        ' overlapping.
        If Me.MaxX < ext.MinX Then
            Return False
        ElseIf Me.MinX > ext.MaxX Then
            Return False
        ElseIf Me.MinY > ext.MaxY Then
            Return False
        ElseIf Me.MaxY < ext.MinY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True if MBR of this segment overlaps the MBR defined by the given xy values
    ''' </summary>
    Public Function MBROverlaps(ByVal mbrMinX As Double,
                                ByVal mbrMaxX As Double,
                                ByVal mbrMinY As Double,
                                ByVal mbrMaxY As Double) As Boolean
        If Me.MaxX < mbrMinX Then
            Return False
        ElseIf Me.MinX > mbrMaxX Then
            Return False
        ElseIf Me.MinY > mbrMaxY Then
            Return False
        ElseIf Me.MaxY < mbrMinY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True if MBR of this segment overlaps the MBR of another segment
    ''' </summary>
    Public Function MBROverlaps(ByVal seg As SegmentM) As Boolean
        If Me.MaxX < seg.MinX Then
            Return False
        ElseIf Me.MinX > seg.MaxX Then
            Return False
        ElseIf Me.MinY > seg.MaxY Then
            Return False
        ElseIf Me.MaxY < seg.MinY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' When double comparisons are involved, MBR checks could fail because of floating-point rounding.
    ''' In those cases, it's best to expand the MBR check a bit to avoid false negatives. Use this method to
    ''' check for MBR overlaps, with user-specified tolerance to cover
    ''' small floating-point differences. 
    ''' </summary>
    Public Function MBROverlaps(ByVal seg As SegmentM, ByVal tolerance As Double) As Boolean
        ' The tolerance widens only this segment's box, on every side. With tolerance 0.001, a
        ' segment whose MinX is 0.0005 past this MaxX still overlaps.
        If Me.MaxX + tolerance < seg.MinX Then
            Return False
        ElseIf (Me.MinX - tolerance > seg.MaxX) Then
            Return False
        ElseIf Me.MinY - tolerance > seg.MaxY Then
            Return False
        ElseIf Me.MaxY + tolerance < seg.MinY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True if MBR of this segment overlaps the MBR of a polygon, line, etc
    ''' </summary>
    Public Function MBROverlaps(ByVal feature As Feature) As Boolean
        If Me.MaxX < feature.MinX Then
            Return False
        ElseIf Me.MinX > feature.MaxX Then
            Return False
        ElseIf Me.MinY > feature.MaxY Then
            Return False
        ElseIf Me.MaxY < feature.MinY Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Length of segment
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Length() As Double
        Get
            Return A.DistanceTo(B)
        End Get
    End Property

    ''' <summary>
    ''' Get the angle of the segment, in radians, from horizontal.
    ''' See GeometryOperators.Angle2D functions to get the angle between 2 segments. 
    ''' </summary>
    Public Function Bearing() As Double
        Dim brg As Double = Math.Atan2(Me.DeltaY(), Me.DeltaX())
        ' Atan2 gives -π..π, and negative values are shifted so the result runs from 0 to 2π
        ' counterclockwise from +x. Example: a segment pointing south gives -π/2, returned as
        ' 3π/2.
        If brg < 0 Then
            brg += 2 * Math.PI
        End If
        Return brg
    End Function

    ''' <summary>
    ''' Slope of the segment
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Slope() As Double
        ' A vertical segment gives ±Infinity, and a zero-length one gives NaN.
        Return Me.DeltaY() / Me.DeltaX()
    End Function

    ''' <summary>
    ''' True if both endpoints have valid z values
    ''' </summary>
    Public Function HasZ() As Boolean
        Return Me.A.HasZ And Me.B.HasZ
    End Function

    ''' <summary>
    ''' True if both endpoints have valid m values
    ''' </summary>
    Public Function HasM() As Boolean
        Return Me.A.HasM And Me.B.HasM
    End Function

    ''' <summary>
    ''' Higher y value of the two endpoints
    ''' </summary>
    Public Function HigherPoint() As PointM
        ' On equal y this returns A while LowerPoint returns B, so the two never return the
        ' same endpoint.
        If Me.A.Y >= Me.B.Y Then
            Return Me.A
        Else
            Return Me.B
        End If
    End Function

    ''' <summary>
    ''' Lower y value of the two endpoints
    ''' </summary>
    Public Function LowerPoint() As PointM
        If Me.A.Y >= Me.B.Y Then
            Return Me.B
        Else
            Return Me.A
        End If
    End Function

    ''' <summary>
    ''' Higher x value of the two endpoints
    ''' </summary>
    Public Function RighterPoint() As PointM
        ' On equal x this returns A while LefterPoint returns B.
        If Me.A.X >= Me.B.X Then
            Return Me.A
        Else
            Return Me.B
        End If
    End Function

    ''' <summary>
    ''' Lower x value of the two endpoints
    ''' </summary>
    Public Function LefterPoint() As PointM
        If Me.A.X >= Me.B.X Then
            Return Me.B
        Else
            Return Me.A
        End If
    End Function

    ''' <summary>
    ''' Return a portion of the original segment. 
    ''' </summary>
    Public Function Portion(ByVal t0 As Double,
                            ByVal t1 As Double) As SegmentM
        ' t0 and t1 are not clamped and may come in either order; t0 > t1 gives a reversed
        ' piece.
        Dim seg As SegmentM = Nothing
        seg.A = PointAtFraction(t0)
        seg.B = PointAtFraction(t1)
        Return seg
    End Function

    ''' <summary>
    ''' Return a point that is a fraction (0 to 1 typically) along a segment.
    ''' A fraction of 0 returns point A and a fraction of 1 returns point B.
    ''' </summary>
    Public Function PointAtFraction(ByVal t As Double) As PointM
        ' t is not clamped, so values below 0 or above 1 extrapolate beyond A or B.
        Dim pt As PointM
        pt.X = Me.A.X + t * Me.DeltaX()
        pt.Y = Me.A.Y + t * Me.DeltaY()
        ' Z and M are interpolated only when both endpoints carry them and are NaN otherwise,
        ' so one missing value never gives a half-valid result.
        If HasZ() Then
            pt.Z = A.Z + t * DeltaZ()
        Else
            pt.Z = Double.NaN
        End If
        If HasM() Then
            pt.M = A.M + t * DeltaM()
        Else
            pt.M = Double.NaN
        End If
        Return pt
    End Function

    ''' <summary>
    ''' Return a point along this segment at the given distance from this segment's A point, measured
    ''' as a fraction of the segment length.
    ''' Basically, return this.A + (distanceFromA/Segment_Length) * this.Vector()
    ''' </summary>
    ''' <param name="distance"></param>
    Public Function PointAtDistance(ByVal distance As Double) As PointM
        ' For a zero-length segment this division gives an infinite or NaN t, so the point is
        ' not finite.
        Dim t As Double = distance / Length
        Return PointAtFraction(t)
    End Function

    ''' <summary>
    ''' Get a point at the midpoint of this segment. It's OK if z or m values are NaN
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MidPoint() As PointM
        Dim pt As PointM
        pt.X = Me.A.X + 0.5 * Me.DeltaX()
        pt.Y = Me.A.Y + 0.5 * Me.DeltaY()
        If HasZ() Then
            pt.Z = A.Z + 0.5 * DeltaZ()
        Else
            pt.Z = Double.NaN
        End If
        If HasM() Then
            pt.M = A.M + 0.5 * DeltaM()
        Else
            pt.M = Double.NaN
        End If
        Return pt
    End Function

    ''' <summary>
    ''' The XY midpoint, however short the segment.
    ''' </summary>
    Public ReadOnly Property VerySmallLengthMidPoint As PointM
        Get
            Return MidPointXY()
        End Get
    End Property

    ''' <summary>
    ''' Get a point at the midpoint of this segment. Ignores z and m values if part of this segment. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MidPointXY() As PointM
        Dim pt As PointM
        pt.X = Me.A.X + 0.5 * Me.DeltaX()
        pt.Y = Me.A.Y + 0.5 * Me.DeltaY()
        pt.Z = Double.NaN
        pt.M = Double.NaN
        Return pt
    End Function

    ''' <summary>
    ''' Return a z value at a given point between A and B on the segment, where a t value of zero
    ''' represents point A and a t value of 1 represents point B. The z value is only
    ''' valid if both A and B are valid. This function is equivalent to computing
    '''   Me.A.Z + Me.DeltaZ() * t
    ''' </summary>
    ''' <param name="t">A value from 0 to 1 representing the relative position of the point of interest between A (t=0) and B (t=1). </param>
    ''' <returns>The z value at the location of interest.</returns>
    ''' <remarks>No error is thrown if either A or B have invalid Z values.</remarks>
    Public Function ZAtFraction(ByVal t As Double) As Double
        ' Unlike PointAtFraction, HasZ is not checked and t is not clamped.
        Return Me.A.Z + Me.DeltaZ() * t
    End Function

    ''' <summary>
    ''' Return an m value at a given point between A and B on the segment, where a t value of zero
    ''' represents point A and a t value of 1 represents point B. The m value is only
    ''' valid if both A and B are valid. This function is equivalent to computing
    '''   Me.A.M + Me.DeltaM() * t
    ''' </summary>
    ''' <param name="t">A value from 0 to 1 representing the relative position of the point of interest between A (t=0) and B (t=1). </param>
    ''' <returns>The m value at the location of interest.</returns>
    ''' <remarks>No error is thrown if either A or B have invalid M values.</remarks>
    Public Function MAtFraction(ByVal t As Double) As Double
        Return Me.A.M + Me.DeltaM() * t
    End Function

    ''' <summary>
    ''' Sometimes the segments are long and skinny, and it's convenient to add intervening points
    ''' spaced regularly along the segment. Use this method to return a collection of added points.
    ''' Neither of the original segment's endpoints is returned; only the "in-between" points.
    ''' </summary>
    ''' <param name="maxLength">Maximum desired length of a segment</param>
    ''' <remarks></remarks>
    Public Function AddDensifyPoints(ByVal maxLength As Double) As PointMs
        Dim addedPoints As New PointMs

        Dim length As Double = Me.Length
        ' A segment no longer than maxLength gets no points, so the returned collection can be
        ' empty.
        If length > maxLength Then
            ' Example: length 10 with maxLength 3 gives numSegs = ceiling(3.33) = 4, and
            ' points at t = 0.25, 0.5 and 0.75, spaced 2.5 apart. A maxLength of 0 makes the
            ' quotient infinite, and CInt throws OverflowException.
            Dim numSegs As Integer = CInt(Math.Ceiling(length / maxLength))
            For i As Integer = 1 To numSegs - 1
                Dim t As Double = CDbl(i) / CDbl(numSegs)
                addedPoints.Add(PointAtFraction(t))
            Next
        End If
        Return addedPoints
    End Function

    ''' <summary>
    ''' Compute the z value in reference to this segment, at a given XY location
    ''' </summary>
    Public Function Z(ByVal pt As PointM,
                      ByVal constrainToStartEndValues As Boolean) As Double

        Dim t As Double = Me.FractionAlong(pt)
        ' Unconstrained, a t outside 0..1 extrapolates the z gradient past the endpoints. When
        ' constrained, t is passed through GetInRange with bounds 0 and 1.
        If constrainToStartEndValues Then
            t = Utilities.Math.GetInRange(t, 0, 1)
        End If
        ' There is no HasZ check here, so a NaN z at either end gives NaN.
        Return Me.A.Z * (1 - t) + Me.B.Z * t
    End Function


    ''' <summary>
    ''' Compute the y value at a given x value on the segment. If value is outside the range of the segment,
    ''' return Double.NaN
    ''' </summary>
    ''' <param name="x"></param>
    Public Function InterpolatedY(ByVal x As Double) As Double
        Dim dx As Double = Me.B.X - Me.A.X
        ' A vertical segment has no single y for a given x, so it returns NaN, even at its own
        ' x.
        If dx <> 0 Then
            ' t is measured from B here: t = 1 at A and t = 0 at B, matching the weights
            ' below. Example: (0,0)-(10,20) at x = 2.5 gives t = 0.75 and y = 20 × 0.25 = 5.
            Dim t As Double = (Me.B.X - x) / dx
            If t < 0 OrElse t > 1.0# Then
                Return Double.NaN
            Else
                Return Me.A.Y * t + Me.B.Y * (1 - t)
            End If
        Else
            Return Double.NaN
        End If
    End Function

    ''' <summary>
    ''' Compute the x value at a given y value on the segment. If the value is outside the range of the segment,
    ''' return Double.NaN
    ''' </summary>
    ''' <param name="y"></param>
    Public Function InterpolatedX(ByVal y As Double) As Double
        Dim dy As Double = Me.B.Y - Me.A.Y
        If dy <> 0 Then
            ' As in InterpolatedY, t is measured from B, so t = 1 gives A.X and t = 0 gives
            ' B.X.
            Dim t As Double = (Me.B.Y - y) / dy
            If t < 0 OrElse t > 1.0# Then
                Return Double.NaN
            Else
                Return Me.A.X * t + Me.B.X * (1 - t)
            End If
        Else
            Return Double.NaN
        End If
    End Function

    ''' <summary>
    ''' Fraction of the distance along the segment of the closest point. 0 for
    ''' point A and 1 for point B. This function will return values outside the range of 0 and 1
    ''' if PointM is outside the range of this segment.
    ''' </summary>
    ''' <param name="PointM"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FractionAlong(ByVal PointM As PointM) As Double
        Dim Ax2PointM As Double = PointM.X - Me.A.X
        Dim Ay2PointM As Double = PointM.Y - Me.A.Y
        Dim segLength As Double = Me.Length
        ' This is the projection onto AB divided by the squared length, and it is not clamped.
        ' Example: (0,0)-(10,0) with point (4,3) gives 40 / 100 = 0.4. A zero-length segment
        ' gives 0 / 0, which is NaN.
        Return (Me.DeltaX() * Ax2PointM + Me.DeltaY() * Ay2PointM) / Math.Pow(segLength, 2)
    End Function

    ''' <summary>
    ''' Distance from the point to the nearest point on the segment. If the segment has length 0, the
    ''' distance to point A will be returned. 
    ''' Upon return, RelativePosition has been set to indicate whether the point lies
    ''' before point A, after point B, or adjacent to line segment AB.
    ''' </summary>
    ''' <param name="pt">The point</param>
    ''' <param name="relativePosition">Returned indicating if the point lies before point A, after point B, or adjacent to AB</param>
    ''' <returns>Distance</returns>
    ''' <remarks></remarks>
    Public Function DistanceToPoint(ByVal pt As PointM, Optional ByRef relativePosition As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined) As Double
        Return DistanceToPoint(pt.X, pt.Y, relativePosition)
    End Function

    Public Enum RelativePosition
        Undefined = 0
        BeforeA = 1
        BetweenAandB = 2
        AfterB = 3
    End Enum

    ''' <summary>
    ''' Distance from the point to the nearest point on the segment. If the segment has length 0, the
    ''' distance to point A will be returned. 
    ''' Upon return, RelativePosition has been set to indicate whether the point lies
    ''' before point A, after point B, or adjacent to line segment AB.
    ''' </summary>
    ''' <param name="px">The x value of the point of interest</param>
    ''' <param name="py">The y value of the point of interest</param>
    ''' <param name="relativePosition">Returned indicating if the point lies before point A, after point B, or adjacent to AB</param>
    ''' <returns>Distance</returns>
    ''' <remarks></remarks>
    Public Function DistanceToPoint(ByVal px As Double, ByVal py As Double, Optional ByRef relativePosition As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined) As Double
        Dim v_length As Double = Me.Length
        ' A zero length would divide by zero below, so the distance to A is returned and the
        ' position is Undefined.
        If v_length = 0 Then
            relativePosition = SegmentM.RelativePosition.Undefined
            Return Me.A.DistanceTo(px, py)
        End If
        Dim Ax2Pt As Double = px - Me.A.X
        Dim Ay2Pt As Double = py - Me.A.Y
        ' PrjPt is the signed distance along AB from A to the foot of the perpendicular. It is
        ' a length, not a fraction, and is compared against the segment length below.
        Dim PrjPt As Double = (Me.DeltaX() * Ax2Pt + Me.DeltaY() * Ay2Pt) / v_length

        ' Points beyond either end are measured to the nearest endpoint, not to the extended
        ' line.
        If PrjPt < 0 Then
            relativePosition = SegmentM.RelativePosition.BeforeA
            Return Me.A.DistanceTo(px, py)
        ElseIf PrjPt > v_length Then
            relativePosition = SegmentM.RelativePosition.AfterB
            Return Me.B.DistanceTo(px, py)
        End If

        Dim h As Double = Me.A.DistanceTo(px, py)
        ' Pythagoras on the triangle A, foot, point. Example: (0,0)-(10,0) with point (4,3)
        ' gives PrjPt 4, h 5, d_sq 25 - 16 = 9, distance 3.
        Dim d_sq As Double = h * h - (PrjPt * PrjPt)
        relativePosition = SegmentM.RelativePosition.BetweenAandB
        ' Rounding can make d_sq slightly negative for points on the segment, so it is floored
        ' at 0 before the square root.
        If d_sq > 0 Then
            Return Math.Sqrt(d_sq)
        Else
            Return 0.0#
        End If
    End Function

    ''' <summary>
    ''' Move A so that the segment has the given length, keeping B fixed
    ''' </summary>
    ''' <param name="newSegLength">New length</param>
    Public Sub ExtendA(ByVal newSegLength As Double)
        Dim currentLength As Double = Me.Length
        Dim ux As Double = Me.DeltaX / currentLength
        Dim uy As Double = Me.DeltaY / currentLength
        ' This is the unit vector of AB times the new length, measured back from B. Example:
        ' (0,0)-(3,4) with ExtendA(10) puts A at (-3,-4). The new point is built from X and Y
        ' only, so A's Z and M are not carried over.
        Me.A = New PointM(Me.B.X - ux * newSegLength, Me.B.Y - uy * newSegLength)
    End Sub

    ''' <summary>
    ''' Move B so that the segment has the given length, keeping A fixed
    ''' </summary>
    ''' <param name="newSegLength">New length</param>
    Public Sub ExtendB(ByVal newSegLength As Double)
        Dim currentLength As Double = Me.Length
        Dim ux As Double = Me.DeltaX / currentLength
        Dim uy As Double = Me.DeltaY / currentLength
        ' Example: (0,0)-(3,4) with ExtendB(10) gives B at (6,8). As in ExtendA, only X and Y
        ' are carried over.
        Me.B = New PointM(Me.A.X + ux * newSegLength, Me.A.Y + uy * newSegLength)
    End Sub

    ''' <summary>
    ''' Extend both ends (A and B) by the given total length. Ex, if extendDistance=1.0,
    ''' then A and B are both moved 0.5 away from the center of the segment.
    ''' </summary>
    ''' <param name="extendDistance">Total extension distance</param>
    Public Sub Extend(ByVal extendDistance As Double)
        ' Half of extendDistance is added at each end, so (0,0)-(4,0) with Extend(2) becomes
        ' (-1,0)-(5,0). Negative values shorten the segment. Both endpoints are rebuilt from X
        ' and Y only.
        Dim extDistBy2 As Double = extendDistance / 2
        Dim currentLength As Double = Me.Length
        Dim ux As Double = Me.DeltaX / currentLength
        Dim uy As Double = Me.DeltaY / currentLength
        Dim newA As New PointM(Me.A.X - ux * extDistBy2, Me.A.Y - uy * extDistBy2)
        Dim newB As New PointM(Me.B.X + ux * extDistBy2, Me.B.Y + uy * extDistBy2)
        Me.A = newA
        Me.B = newB
    End Sub

    ''' <summary>
    ''' If this segment is imagined as an infinite line, and you are standing on the line at point A, and PointM is to your left, the result is positive;
    ''' to your right the result is negative. 'Left' is defined with respect to a map, where +x values point east and +y values
    ''' point north. If the world is rotated such that +x values point west and +y values point north, then signs change and 'left'
    ''' becomes 'right', and vice versa.
    ''' If PointM is on the line, the result is zero.
    ''' </summary>
    Public Function PerpendicularSignedDistance(ByVal p As PointM) As Double
        Dim segDx As Double = Me.DeltaX()
        Dim segDy As Double = Me.DeltaY()
        Dim v_length As Double = Math.Pow(segDx * segDx + segDy * segDy, 0.5)
        ' Zero length returns the unsigned distance to A, so the sign says nothing about side
        ' in that case.
        If v_length = 0 Then Return Me.A.DistanceTo(p.X, p.Y)
        Dim dx As Double = p.X - Me.A.X
        Dim dy As Double = p.Y - Me.A.Y
        ' This is the 2D cross product of AB with A→P divided by the length, positive on the
        ' left. Example: (0,0)-(1,0) with P (0,2) gives 2.
        Return (-dx * segDy + dy * segDx) / v_length
    End Function


    ''' <summary>
    ''' Get the point on a segment nearest to an offset point. The parametric t value, from 0 to 1 along the length of the segment, is optionally returned.
    ''' If the returned t value is 0, the returned point is point A. If the t value is 1, the returned point is point B.
    ''' </summary>
    Public Function NearestPoint(ByVal pt As PointM, Optional ByRef t As Double = 0.0#) As PointM
        Dim v_length As Double = Me.Length
        If v_length = 0 Then
            t = 0
            Return Me.A
        End If
        Dim dx As Double = pt.X - Me.A.X
        Dim dy As Double = pt.Y - Me.A.Y
        ' proj is a distance along AB. It is converted to a fraction only when it falls
        ' between 0 and the length.
        Dim proj As Double = (Me.DeltaX() * dx + Me.DeltaY() * dy) / v_length

        If proj < 0 Then
            t = 0.0#
            Return Me.A
        ElseIf proj > v_length Then
            t = 1.0#
            Return Me.B
        Else
            t = proj / Length
            Return PointAtFraction(t)
        End If
    End Function

    ''' <summary>
    ''' Return true if point is closer than tolerance to this segment
    ''' </summary>
    Public Function CloseTo(ByVal pt As PointM, ByVal tolerance As Double, Optional ByRef distance As Double = 0.0) As Boolean
        'First, check the mbr
        If (pt.X < Me.MinX - tolerance) OrElse (pt.X > Me.MaxX + tolerance) _
                OrElse (pt.Y < Me.MinY - tolerance) OrElse (pt.Y > Me.MaxY + tolerance) Then
            Return False
        End If
        ' The box test above rejects far points cheaply. When it rejects, distance is not
        ' written and keeps the caller's value. The comparison below is strict, so a point
        ' exactly tolerance away is not close.
        distance = Me.DistanceToPoint(pt, Nothing)
        Return (distance < tolerance)
    End Function

    ''' <summary>
    ''' If this segment is imagined as an infinite line, and you are standing on the line at point A, the result is True if
    ''' PointM is to the left of the line. 'Left' is defined with respect to a map, where +x values point east and +y values
    ''' point north. If the world is rotated such that +x values point west and +y values point north, then signs change and 'left'
    ''' becomes 'right', and vice versa.
    ''' </summary>
    ''' <remarks>This function will return FALSE for points on the line (neither left nor right.)</remarks>
    Public Function PointIsLeft(ByVal p As PointM) As Boolean
        ' This is the same cross product as PerpendicularSignedDistance without the division,
        ' so only its sign matters. A zero-length segment gives 0 and therefore False.
        Return ((Me.DeltaX() * (p.Y - Me.A.Y)) - (Me.DeltaY * (p.X - Me.A.X))) > 0
    End Function

    ''' <summary>
    ''' If this segment is imagined as an infinite line, and you are standing on the line at point A, the result is True if
    ''' PointM is to the left of the line. 'Left' is defined with respect to a map, where +x values point east and +y values
    ''' point north. If the world is rotated such that +x values point west and +y values point north, then signs change and 'left'
    ''' becomes 'right', and vice versa.
    ''' </summary>
    ''' <remarks>This function will return FALSE for points on the line (neither left nor right.)</remarks>
    Public Function PointIsLeft(ByVal p As Point2D) As Boolean
        Return ((Me.DeltaX() * (p.Y - Me.A.Y)) - (Me.DeltaY * (p.X - Me.A.X))) > 0
    End Function


    ''' <summary>
    ''' If this segment is imagined as an infinite line, and you are standing on the line at point A, the result is True if
    ''' PointM is to the right of the line. 'Left' is defined with respect to a map, where +x values point east and +y values
    ''' point north. If the world is rotated such that +x values point west and +y values point north, then signs change and 'left'
    ''' becomes 'right', and vice versa.
    ''' </summary>
    ''' <remarks>This function will return FALSE for points on the line (neither left nor right.)</remarks>
    Public Function PointIsRight(ByVal p As PointM) As Boolean
        Return ((Me.DeltaX() * (p.Y - Me.A.Y)) - (Me.DeltaY * (p.X - Me.A.X))) < 0
    End Function

    ''' <summary>
    ''' If this segment is imagined as an infinite line, and you are standing on the line at point A, the result is True if
    ''' PointM is to the right of the line. 'Left' is defined with respect to a map, where +x values point east and +y values
    ''' point north. If the world is rotated such that +x values point west and +y values point north, then signs change and 'left'
    ''' becomes 'right', and vice versa.
    ''' </summary>
    ''' <remarks>This function will return FALSE for points on the line (neither left nor right.)</remarks>
    Public Function PointIsRight(ByVal p As Point2D) As Boolean
        Return ((Me.DeltaX() * (p.Y - Me.A.Y)) - (Me.DeltaY * (p.X - Me.A.X))) < 0
    End Function

    ''' <summary>
    ''' True if two segments cross
    ''' </summary>
    ''' <param name="seg2"></param>
    ''' <param name="Epsilon"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Intersects(ByVal seg2 As SegmentM, Optional ByVal Epsilon As Double = 0.01) As Boolean
        Dim t1 As Double, t2 As Double, x As Double, y As Double
        Return Me.Intersects(seg2, x, y, t1, t2, 0.000001)
    End Function

    ''' <summary>
    ''' Return true if two segments intersect.
    ''' If they intersect, x and y contain the intersection point.
    ''' </summary>
    Public Overloads Function Intersects(ByVal seg2 As SegmentM,
                                         ByRef x As Double,
                                         ByRef y As Double,
                                         Optional ByVal Epsilon As Double = 0.01) As Boolean
        Dim t1 As Double, t2 As Double
        Return Me.Intersects(seg2, x, y, t1, t2, 0.000001)
    End Function

    ''' <summary>
    ''' Return true if two segments intersect.
    ''' The values of t1 and t2 are the fractions of the distance along each segment
    ''' of the intersection point. For example, if t1=0.4, then the intersection point
    ''' is 0.4 of the way from A to B along segment 1. If the segments do not intersect,
    ''' t1 and t2 are left as computed or unchanged.
    ''' </summary>
    Public Overloads Function Intersects(ByVal seg2 As SegmentM,
                                         ByRef x As Double,
                                         ByRef y As Double,
                                         ByRef t1 As Double,
                                         ByRef t2 As Double,
                                         Optional ByVal Epsilon As Double = 0.000001) As Boolean


        'first test the bounding values
        If Me.MBROverlaps(seg2, Epsilon) Then

            ' Epsilon widens the bounding boxes as an absolute coordinate tolerance. The t
            ' range test below uses the same number as a fraction of each segment.
            Dim Ax As Double = Me.DeltaX
            Dim Ay As Double = Me.DeltaY
            Dim Bx As Double = seg2.DeltaX
            Dim By As Double = seg2.DeltaY

            ' This is the cross product of the two direction vectors. It is zero for parallel
            ' or collinear segments, or when either has zero length, and all those cases
            ' return False even when the segments overlap.
            Dim denomenator As Double = (By * Ax - Bx * Ay)
            If denomenator <> 0 Then

                ' Cx holds the y offset and Cy the x offset between the two start points. The
                ' formulas below are written for that pairing.
                Dim Cx As Double = Me.A.Y - seg2.A.Y
                Dim Cy As Double = Me.A.X - seg2.A.X

                ' This solves A1 + t1·a = A2 + t2·b with cross products. Example: (0,0)-(2,2)
                ' against (0,2)-(2,0) gives denominator -8, t1 = t2 = 0.5 and the point (1,1).
                t1 = (Bx * Cx - By * Cy) / denomenator
                t2 = (Ax * Cx - Ay * Cy) / denomenator


                ' x and y are written whenever the boxes overlap and the lines are not
                ' parallel, even when False is returned because the crossing lies outside a
                ' segment.
                x = Me.A.X + t1 * Ax
                y = Me.A.Y + t1 * Ay

                ' Crossings inside both 0..1 ranges pass unchanged. Otherwise t values less
                ' than Epsilon outside a range are accepted and clamped to 0 or 1.
                If t1 >= 0 AndAlso t1 <= 1 AndAlso
                            t2 >= 0 AndAlso t2 <= 1 Then
                    Return True

                ElseIf t1 > -Epsilon AndAlso t1 < 1 + Epsilon AndAlso
                                    t2 > -Epsilon AndAlso t2 < 1 + Epsilon Then

                    'Corrects for tiny miscalculations because of double precision limits:
                    't values within Epsilon of an endpoint are rounded to 0 or 1.
                    If t1 < 0 Then
                        t1 = 0
                    ElseIf t1 > 1 Then
                        t1 = 1
                    End If
                    If t2 < 0 Then
                        t2 = 0
                    ElseIf t2 > 1 Then
                        t2 = 1
                    End If
                    ' x and y still come from the unclamped t1, so a snapped hit does not move
                    ' the reported point onto the endpoint.
                    Return True
                End If
            End If
        End If

        ' This is reached when the boxes miss, the lines are parallel, or a t lies beyond
        ' Epsilon. In the last case t1 and t2 hold the out-of-range values.
        Return False

    End Function

    ''' <summary>
    ''' Return true if this segment intersects any segment of the given feature.
    ''' </summary>
    Public Overloads Function Intersects(ByVal poly As ISegments,
                                         Optional ByVal epsilon As Double = 0.000001) As Boolean

        Dim t1 As Double, t2 As Double, x As Double, y As Double
        ' The loop stops at the first crossing segment, and a feature with no segments returns
        ' False.
        For s As Integer = 0 To poly.SegmentCount - 1
            If Me.Intersects(poly.Segment(s), x, y, t1, t2, epsilon) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Get the first and second intersection points of this segment with a circle, over the X and Y dimensions only. 
    ''' If the segment does not touch the circle at all, False is returned. If the segment
    ''' intersects the circle, the t0 and t1 values represent the fractions along the segment of the first 
    ''' and second intersection points respectively, clamped to 0 and 1 where the segment ends inside the circle;
    ''' P0 and P1 are the corresponding points.
    ''' See also: CircleM.ChordFromSegment method.
    ''' </summary>
    Public Overloads Function Intersects(ByVal circle As CircleM,
                                         ByRef t0 As Double,
                                         ByRef P0 As PointM,
                                         ByRef t1 As Double,
                                         ByRef P1 As PointM) As Boolean
        Dim v_length As Double = Me.Length
        Dim circleCenter As PointM = circle.Center
        Dim dx As Double = circleCenter.X - Me.A.X
        Dim dy As Double = circleCenter.Y - Me.A.Y
        ' projection is the distance along AB from A to the foot of the perpendicular from the
        ' circle center. Dividing by the length again turns it into a fraction, which may lie
        ' outside 0..1.
        Dim projection As Double = (Me.DeltaX() * dx + Me.DeltaY() * dy) / v_length
        Dim xPoint As PointM = Me.PointAtFraction(projection / v_length)

        ' A line that only touches the circle (d equal to R) counts as no intersection. On any
        ' False, t0, t1, P0 and P1 are left unchanged.
        Dim d As Double = circleCenter.DistanceTo(xPoint)
        'First, check to see if the segment comes close to the center
        If d >= circle.R Then Return False
        ' This is half the chord on the infinite line, by Pythagoras from the radius and the
        ' center's distance to the line.
        Dim td As Double = Math.Sqrt(Math.Pow(circle.R, 2) - Math.Pow(d, 2))
        'Now, check to see if segment intersects the circle
        Dim intOne As Double = projection - td
        ' intOne and intTwo are the two crossings as distances from A. Example: (0,0)-(10,0)
        ' with radius 5 at (5,3) gives projection 5, d 3, td 4, so crossings fall at 1 and 9,
        ' and t0 = 0.1, t1 = 0.9.
        Dim intTwo As Double = projection + td
        ' Both crossings beyond B, or both before A, mean the segment lies wholly outside the
        ' circle.
        If intOne >= v_length Then Return False
        If intTwo <= 0 Then Return False

        ' An endpoint inside the circle becomes the clipped end with t set to 0 or 1. Because
        ' td is not negative, t0 <= t1 always holds on True.
        If intOne < 0 Then
            t0 = 0.0#
            P0 = Me.A
        Else
            t0 = intOne / v_length
            P0 = Me.PointAtFraction(t0)
        End If
        If intTwo >= v_length Then
            t1 = 1.0#
            P1 = Me.B
        Else
            t1 = intTwo / v_length
            P1 = Me.PointAtFraction(t1)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Return true if two segments intersect. If they intersect, the x and y parameters will
    ''' contain the intersection point. If the segments intersect, but at a point outside
    ''' the range of the segments, the x,y coordinates of the intersection point is returned.
    ''' However, the method will return FALSE. Parallel segments return FALSE.
    ''' </summary>
    Public Overloads Function IntersectPoint(ByVal seg2 As SegmentM,
                                         ByRef x As Double,
                                         ByRef y As Double,
                                         ByRef t1 As Double,
                                         ByRef t2 As Double,
                                         Optional ByVal Epsilon As Double = 0.01) As Boolean


        ' Unlike Intersects, there is no bounding-box pretest, so the line crossing is
        ' computed for any pair of segments.
        Dim dx1 As Double = Me.DeltaX()
        Dim dy1 As Double = Me.DeltaY()
        Dim dx2 As Double = seg2.DeltaX()
        Dim dy2 As Double = seg2.DeltaY()


        ' Parallel, collinear or zero-length inputs make this zero and fall through to False
        ' with x, y, t1 and t2 untouched.
        Dim denomenator As Double = (dy2 * dx1 - dx2 * dy1)
        If denomenator <> 0.0 Then

            ' Same pairing as in Intersects: Ax holds the y offset and Ay the x offset between
            ' the start points.
            Dim Ax As Double = Me.A.Y - seg2.A.Y
            Dim Ay As Double = Me.A.X - seg2.A.X

            t1 = (dx2 * Ax - dy2 * Ay) / denomenator
            t2 = (dx1 * Ax - dy1 * Ay) / denomenator

            x = Me.A.X + t1 * dx1
            y = Me.A.Y + t1 * dy1

            ' A crossing inside both ranges is returned directly. Otherwise it can still be
            ' accepted when it lies within Epsilon, in x and in y separately, of one of the
            ' four endpoints.
            If (t1 >= 0 AndAlso t1 <= 1 AndAlso t2 >= 0) And t2 <= 1 Then
                Return True
            End If

            ' These snaps compare coordinates, so Epsilon here is a distance in map units, not
            ' a fraction. The first matching endpoint wins, only its t is set to 0 or 1, and
            ' the other t keeps its computed value.
            If Math.Abs(x - Me.A.X) < Epsilon AndAlso Math.Abs(y - Me.A.Y) < Epsilon Then
                t1 = 0
                Return True
            End If

            If Math.Abs(x - Me.B.X) < Epsilon AndAlso Math.Abs(y - Me.B.Y) < Epsilon Then
                t1 = 1
                Return True
            End If

            If Math.Abs(x - seg2.A.X) < Epsilon AndAlso Math.Abs(y - seg2.A.Y) < Epsilon Then
                t2 = 0
                Return True
            End If

            If Math.Abs(x - seg2.B.X) < Epsilon AndAlso Math.Abs(y - seg2.B.Y) < Epsilon Then
                t2 = 1
                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Return if the segment is within nearDistance of the point
    ''' </summary>
    Public Overloads Function Intersects(ByVal PointM As PointM, ByVal nearDistance As Double) As Boolean
        ' This test is inclusive: a point exactly nearDistance away counts, unlike CloseTo,
        ' which is strict.
        If Me.DistanceToPoint(PointM, Nothing) <= nearDistance Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True if this segment overlaps or crosses the extent
    ''' </summary>
    Public Overloads Function Intersects(ByVal extent As Extent) As Boolean
        If Me.MBROverlaps(extent) Then
            ' A copy is clipped because ClipToExtent moves the endpoints. This segment stays
            ' unchanged and only the True/False result is used.
            Dim seg As SegmentM = Me
            Return seg.ClipToExtent(extent)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Translate a segment to a new location
    ''' </summary>
    ''' <param name="delta">PointM by which to translate</param>
    ''' <returns></returns>
    Public Function Translate(ByVal delta As PointM) As SegmentM

        Dim tSeg As SegmentM
        tSeg.A = Me.A.Translate(delta)
        tSeg.B = Me.B.Translate(delta)
        Return tSeg

    End Function

    ''' <summary>
    ''' Translate a segment to a new location
    ''' </summary>
    ''' <returns></returns>
    Public Function Translate(ByVal dx As Double, ByVal dy As Double) As SegmentM

        Dim tSeg As SegmentM
        tSeg.A = Me.A.Translate(New PointM(dx, dy))
        tSeg.B = Me.B.Translate(New PointM(dx, dy))
        Return tSeg

    End Function

    ''' <summary>
    ''' Transform a segment in place
    ''' </summary>
    ''' <param name="transformer">Transform object</param>
    Public Sub Transform(ByVal transformer As Transform)
        transformer.TransformPointM(Me.A)
        transformer.TransformPointM(Me.B)
    End Sub

    ''' <summary>
    ''' Scale the segment to a new segment having new point A and new point B
    ''' </summary>
    ''' <param name="tA">Fraction along the segment: 0 to 1</param>
    ''' <param name="tB">Fraction along the segment: 0 to 1</param>
    ''' <remarks></remarks>
    Public Sub Scale(ByVal tA As Double, ByVal tB As Double)
        ' Both points are taken from the original segment before either is assigned, since
        ' assigning A first would change where pB falls. Example: Scale(0.25, 0.75) on a
        ' segment of length 8 keeps the middle 4.
        Dim pA As PointM = Me.PointAtFraction(tA)
        Dim pB As PointM = Me.PointAtFraction(tB)
        Me.A = pA
        Me.B = pB
    End Sub


    ''' <summary>
    ''' Create an arrow visualization in a points object. The arrow runs from the segment's
    ''' A endpoint to the B endpoint, with its head at B.
    ''' </summary>
    Public Function CreateArrow() As PointMs
        ' Capacity 7 covers the shaft ends A and B plus the five arrowhead points.
        Dim arrowPts As New PointMs(7)
        arrowPts.Add(Me.A)
        arrowPts.Add(Me.B)
        ' The head is built on the last fifth of the shaft, so its size scales with the
        ' segment length.
        Dim sArrow As New SegmentM(PointAtFraction(0.8), B)
        sArrow.AddArrowHeadPoints(arrowPts)
        Return arrowPts
    End Function

    ''' <summary>
    ''' This appends a closed five-point loop: the head base, a left barb, the tip, a right
    ''' barb, and the base again.
    ''' </summary>
    Private Sub AddArrowHeadPoints(ByVal pts As PointMs)
        Dim dx As Double = Me.DeltaX / 3
        Dim dy As Double = Me.DeltaY / 3
        pts.Add(Me.A)
        ' Barbs sit one third of the head length behind the base and one third to each side.
        ' Example: base (8,0) and tip (10,0) give barbs at (7.33, 0.67) and (7.33, -0.67).
        pts.Add(New PointM(Me.A.X - dx - dy, Me.A.Y - dy + dx))
        pts.Add(Me.B)
        pts.Add(New PointM(Me.A.X - dx + dy, Me.A.Y - dy - dx))
        pts.Add(Me.A)
    End Sub

    ''' <summary>
    ''' Create an arc with an arrowhead to visualize direction along a path.
    ''' The arc is centered on a point offset from the midpoint by length * sqrt(3)/2,
    ''' has a radius equal to the segment length, and is drawn in 13 points spaced 5° apart.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateArcArrow() As PointMs

        Dim chordLength As Double = Me.Length
        ' With the center L·√3/2 from the midpoint, A and B are each L from it (√(L²/4 +
        ' 3L²/4) = L). Both therefore lie on an arc of radius L, 60° apart as seen from the
        ' center.
        Dim bulgeHeight As Double = chordLength * Math.Sqrt(3) / 2
        Dim pUnitPerp As PointM = Me.PerpendicularUnitVector

        'Now, we need to add
        'bulgeHeight * pUnitPerp to the midpoint of Me.
        Dim bulgePoint As PointM = Me.MidPoint.Translate(pUnitPerp.Ratio(-bulgeHeight))
        Dim arcPoints As New PointMs(13)
        Dim tSeg As New SegmentM(bulgePoint, Me.A)
        Dim brg As Double = tSeg.Bearing
        ' π/36 is 5°. Thirteen points give 12 steps, a 60° sweep, and the bearing decreases,
        ' so the arc turns clockwise from A.
        Dim tAngle As Double = Math.PI / 36.0#
        For i As Integer = 0 To 12
            arcPoints.Add(bulgePoint.X + chordLength * Math.Cos(brg), bulgePoint.Y + chordLength * Math.Sin(brg))
            brg -= tAngle
        Next
        ' The head is built on the last 5° chord. Indices 11 and 12 assume the 13-point loop
        ' above.
        tSeg = New SegmentM(arcPoints(11), arcPoints(12))
        tSeg.AddArrowHeadPoints(arcPoints)
        Return arcPoints
    End Function

    ''' <summary>
    ''' Reverse the order of the segment's endpoints.
    ''' </summary>
    ''' <returns></returns>
    Public Function Reverse() As SegmentM
        Dim rev As New SegmentM
        rev.A = Me.B
        rev.B = Me.A
        Return rev
    End Function

    Public Function ClipToExtent(ByVal extent As Extent) As Boolean
        Return Me.ClipToExtent(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY)
    End Function

    Public Function ClipToExtent(ByVal extent As IExtent) As Boolean
        Return Me.ClipToExtent(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY)
    End Function

    Public Function ClipToExtent(raster As RasterM) As Boolean
        Return Me.ClipToExtent(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY)
    End Function

    Public Function ClipToExtent(raster As RasterM, ByRef t0 As Double, ByRef t1 As Double) As Boolean
        Return Me.ClipToExtent(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY, t0, t1)
    End Function

    ''' <summary>
    ''' Clip this segment to the given x,y extent. If A is outside the extent, its x,y coords will be adjusted to 
    ''' be on the extent boundary; same with B. The t0 and t1 values are the fractions of the
    ''' distance along the original segment of the new A and B points, respectively.
    ''' Z and M coords are not adjusted.
    ''' If the result is False, the segment does not cross the extent and A and B are unchanged.
    ''' </summary>
    Public Function ClipToExtent(ByVal extentMinX As Double,
                                        ByVal extentMaxX As Double,
                                        ByVal extentMinY As Double,
                                        ByVal extentMaxY As Double,
                                        Optional ByRef t0 As Double = 0.0#,
                                        Optional ByRef t1 As Double = 1.0#) As Boolean

        If Me.MBROverlaps(extentMinX, extentMaxX, extentMinY, extentMaxY) = False Then Return False
        ' t0 and t1 are reset only after the box test passes. On that early False they keep
        ' the values the caller passed, and A and B are untouched on every False.
        t0 = 0.0#
        t1 = 1.0#
        'find t values for x min
        Dim dx As Double = Me.DeltaX
        ' Worked example: clipping (0,0)-(10,0) to x 2..5, the min-x test gives r = -2 / -10 =
        ' 0.2, so t0 = 0.2. The max-x test gives r = 5 / 10 = 0.5, so t1 = 0.5. The result is
        ' (2,0)-(5,0).
        If Clip_Parametric(-dx, Me.A.X - extentMinX, t0, t1) = False Then Return False
        'find t's for x max
        If Clip_Parametric(dx, extentMaxX - Me.A.X, t0, t1) = False Then Return False
        'repeat for y
        Dim dy As Double = Me.DeltaY()
        If Clip_Parametric(-dy, Me.A.Y - extentMinY, t0, t1) = False Then Return False
        'find t's for y max
        If Clip_Parametric(dy, extentMaxY - Me.A.Y, t0, t1) = False Then Return False

        ' B is moved first because both new endpoints are computed from the original A. Moving
        ' A first would shift B a second time.
        If (t1 < 1.0#) Then
            Me.B.X = Me.A.X + t1 * dx
            Me.B.Y = Me.A.Y + t1 * dy
        End If

        ' An endpoint already inside (t0 = 0 or t1 = 1) is not rewritten, so it keeps its
        ' exact coordinates.
        If (t0 > 0.0#) Then
            Me.A.X = Me.A.X + t0 * dx
            Me.A.Y = Me.A.Y + t0 * dy
        End If

        Return True
    End Function

    ''' <summary>
    ''' This is one Liang–Barsky edge test. p is the signed change across the edge as t goes
    ''' from 0 to 1, and q is how far A lies inside that edge. When p &lt; 0 the line enters
    ''' through this edge and can raise t0. When p &gt; 0 it leaves and can lower t1. When p = 0
    ''' it runs parallel and is rejected only if A is outside (q &lt; 0). False means the
    ''' visible range t0..t1 has become empty.
    ''' </summary>
    Private Function Clip_Parametric(ByVal p As Double, ByVal q As Double,
                                             ByRef t0 As Double,
                                             ByRef t1 As Double) As Boolean
        If p < 0.0 Then
            Dim r As Double = q / p
            If r > t1 Then Return False
            If r > t0 Then t0 = r
        ElseIf p > 0.0 Then
            Dim r As Double = q / p
            If r < t0 Then Return False
            If r < t1 Then t1 = r
        ElseIf q < 0.0 Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Get a new segment, offset a given distance from this segment. If you imagine standing on this segment
    ''' at point A looking towards B, a positive distance will create an offset segment on your left, and
    ''' a negative distance will create an offset segment that is to your right.
    ''' On a map, left/right is defined such that positive x is to the map right, and
    ''' positive y is to the top of the map; due north.
    ''' </summary>
    ''' <param name="distance">Offset distance</param>
    ''' <remarks></remarks>
    Overloads Function Offset(ByVal distance As Double) As SegmentM
        Return Offset(distance, distance)
    End Function

    ''' <summary>
    ''' Get a new segment that is offset a given distance to the Left or Right from
    ''' this segment, based on a view of standing on this segment at point A and looking
    ''' towards B. In addition, the offsets for A and B can be different. In that case, the distance to the left or right can change along the length of the segment.
    ''' </summary>
    ''' <param name="Adistance">Offset distance at point A, a positive distance is to the left of this segment, a negative distance is to the right side</param>
    ''' <param name="Bdistance">Offset distance at point B, a positive distance is to the left of this segment, a negative distance is to the right side</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Overloads Function Offset(ByVal Adistance As Double, ByVal Bdistance As Double) As SegmentM
        Dim p As PointM = Me.PerpendicularUnitVector()
        Dim pAOffset As PointM = p.Ratio(Adistance)
        Dim pBOffset As PointM = p.Ratio(Bdistance)
        Dim t As New SegmentM(Me.A.Translate(pAOffset), Me.B.Translate(pBOffset))
        Return t
    End Function

    ''' <summary>
    ''' Return a segment having its A and B pts moved in the direction A->B by the segment length.
    ''' The returned segment is coincident with and adjacent to this segment, but in the direction
    ''' of B.
    ''' </summary>
    Public Function StepForward() As SegmentM
        Dim t As New SegmentM
        t.A = Me.B
        ' Only X and Y of the new B are set. Example: (0,0)-(2,1) steps to (2,1)-(4,2).
        t.B.X = Me.B.X + Me.DeltaX
        t.B.Y = Me.B.Y + Me.DeltaY
        Return t
    End Function

    ''' <summary>
    ''' Return a segment having its A and B pts moved in the direction B->A by the segment length.
    ''' The returned segment is coincident with and adjacent to this segment, but in the direction
    ''' of A.
    ''' </summary>
    Public Function StepBack() As SegmentM
        Dim t As New SegmentM
        t.B = Me.A
        t.A.X = Me.A.X - Me.DeltaX
        t.A.Y = Me.A.Y - Me.DeltaY
        Return t
    End Function

    ''' <summary>
    ''' Get the vector from A to B
    ''' </summary>
    Public Function Vector() As PointM
        Dim pM As PointM
        pM.Assign(Me.DeltaX, Me.DeltaY, Me.DeltaZ, Me.DeltaM)
        Return pM
    End Function

    ''' <summary>
    ''' Get a unit vector in the direction from A to B
    ''' </summary>
    Public Function UnitVector() As PointM
        Dim pUnit As PointM = Me.Vector.UnitVector
        Return pUnit
    End Function

    ''' <summary>
    ''' Return a unit vector 90° to the left of the line AB direction if one is standing on point A and facing point B,
    ''' where +x=east and +y=north.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PerpendicularUnitVector() As PointM

        Dim unitVect As PointM
        Dim dx As Double = Me.DeltaX
        Dim dy As Double = Me.DeltaY
        Dim perp As PointM
        ' Axis-aligned cases are set directly with exact ±1 or 0 components. A zero-length
        ' segment also takes this branch, and Sign(0) = 0 returns the zero vector, so Offset
        ' then leaves the points where they are.
        If dx = 0 Then
            unitVect.Assign(Math.Sign(-dy), 0, 0, 0)
        ElseIf dy = 0 Then
            unitVect.Assign(0, Math.Sign(dx), 0, 0)
        Else
            ' (-dy, dx) is AB turned 90° counterclockwise, which is the left side when +y is
            ' north. Example: (0,0)-(1,0) gives (0,1).
            perp.Assign(-dy, dx, 0, 0)
            unitVect = perp.UnitVector
        End If
        Return unitVect
    End Function

    ''' <summary>
    ''' Uses PerpendicularUnitVector to quickly create a 4-sided polygon to represent an
    ''' offset polygon.
    ''' </summary>
    ''' <param name="width">Offset distance on each side of this segment</param>
    Public Function GetOffsetPolygon(ByVal width As Single) As Polygon

        Dim pts As New PointMs(4)
        Dim sRt As SegmentM = Me.Offset(width)
        Dim sLt As SegmentM = Me.Offset(-width)
        ' Corners run out along the positive-offset edge from A to B and back along the
        ' negative-offset edge from B to A, so the ring does not cross itself. Example:
        ' (0,0)-(10,0) with width 1 gives (0,1), (10,1), (10,-1), (0,-1).
        pts.Add(sRt.A)
        pts.Add(sRt.B)
        pts.Add(sLt.B)
        pts.Add(sLt.A)
        Return New Polygon(pts)
    End Function

    ''' <summary>
    ''' Uses PerpendicularUnitVector to quickly create a 4-sided polygon to represent an
    ''' offset polygon.
    ''' </summary>
    ''' <param name="distRight">Distance to the right of this segment to be included in the Polygon</param>
    ''' <param name="distLeft">Distance to the left of this segment to be included in the polygon.</param>
    Public Function GetOffsetPolygon(ByVal distLeft As Single, ByVal distRight As Single) As Polygon

        ' distLeft sets the left edge and distRight the right edge. The ring order matches the
        ' single-width overload.
        Dim pts As New PointMs(4)
        Dim sRt As SegmentM = Me.Offset(distLeft)
        Dim sLt As SegmentM = Me.Offset(-distRight)
        pts.Add(sRt.A)
        pts.Add(sRt.B)
        pts.Add(sLt.B)
        pts.Add(sLt.A)
        Return New Polygon(pts)
    End Function

    ''' <summary>
    ''' Each polygon uses this segment as its inner edge, so the two share the edge A–B and meet
    ''' without a gap.
    ''' </summary>
    Public Sub GetOffsetPolygons(ByVal distLeft As Single,
                                            ByVal distRight As Single,
                                            ByRef leftPolygon As Polygon,
                                            ByRef rightPolygon As Polygon)
        Dim pts As New PointMs(4)
        Dim sLt As SegmentM = Me.Offset(distLeft)
        Dim sRt As SegmentM = Me.Offset(-distRight)
        ' The left ring is offset A, offset B, then back along this segment from B to A.
        pts.Add(sLt.A)
        pts.Add(sLt.B)
        pts.Add(Me.B)
        pts.Add(Me.A)
        leftPolygon = New Polygon(pts)
        pts = New PointMs(4)
        pts.Add(Me.A)
        pts.Add(Me.B)
        pts.Add(sRt.B)
        pts.Add(sRt.A)
        rightPolygon = New Polygon(pts)
    End Sub

    ''' <summary>
    ''' Extend this segment at the A end and at the B end before creating the left and right offset polygons.
    ''' The left polygon uses a copy extended by distLeft, the right polygon a copy extended by distRight.
    ''' </summary>
    Public Sub GetOffsetPolygonsExtended(ByVal distLeft As Single, ByVal distRight As Single, ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)

        Dim s1 As SegmentM = Me
        ' Extend takes a total, so each end of s1 grows by distLeft / 2 and each end of s2 by
        ' distRight / 2. Because s1 and s2 are copies, this segment is unchanged. Example:
        ' length 10 with distLeft 2 gives a left polygon 12 long and 2 wide.
        s1.Extend(distLeft)
        Dim s2 As SegmentM = Me
        s2.Extend(distRight)
        Dim sLt As SegmentM = s1.Offset(distLeft)
        Dim sRt As SegmentM = s2.Offset(-distRight)
        Dim pts As New PointMs(4)
        pts.Add(sLt.A)
        pts.Add(sLt.B)
        ' The inner edge is the extended copy, so the left and right polygons differ in length
        ' when distLeft and distRight differ.
        pts.Add(s1.B)
        pts.Add(s1.A)
        leftPolygon = New Polygon(pts)
        pts = New PointMs(4)
        pts.Add(s2.A)
        pts.Add(s2.B)
        pts.Add(sRt.B)
        pts.Add(sRt.A)
        rightPolygon = New Polygon(pts)
    End Sub



    ''' <summary>
    ''' Create left and right offset polygons whose outer edges come from extended copies of this segment,
    ''' while the inner edges stay on this segment, giving trapezoidal shapes.
    ''' </summary>
    ''' <param name="distLeft"></param>
    ''' <param name="distRight"></param>
    ''' <param name="leftPolygon"></param>
    ''' <param name="rightPolygon"></param>
    Public Sub GetOffsetPolygonsExtendedTrapezoidal(ByVal distLeft As Single, ByVal distRight As Single, ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim s1 As SegmentM = Me
        s1.Extend(distLeft)
        Dim s2 As SegmentM = Me
        s2.Extend(distRight)
        Dim sLt As SegmentM = s1.Offset(distLeft)
        Dim sRt As SegmentM = s2.Offset(-distRight)
        Dim pts As New PointMs(4)
        pts.Add(sLt.A)
        pts.Add(sLt.B)
        ' The inner edge stays on this segment while the outer edge is extended, giving a
        ' trapezoid. Example: length 10 with distLeft 2 gives an outer edge of 12 and an inner
        ' edge of 10, 2 apart.
        pts.Add(Me.B)
        pts.Add(Me.A)
        leftPolygon = New Polygon(pts)
        pts = New PointMs(4)
        pts.Add(Me.A)
        pts.Add(Me.B)
        pts.Add(sRt.B)
        pts.Add(sRt.A)
        rightPolygon = New Polygon(pts)
    End Sub

    ''' <summary>
    ''' Create a perpendicular segment of the same length that is centered on the midpoint of the original segment.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PerpendicularSegment() As SegmentM
        Dim t As New SegmentM
        Dim dx As Double = Me.DeltaX * 0.5
        Dim dy As Double = Me.DeltaY * 0.5
        Dim pm As PointM = Me.MidPoint
        ' (-dy, dx) is the half-vector turned 90° counterclockwise, so A lands on the left
        ' side. Example: (0,0)-(2,0) gives (1,1)-(1,-1).
        t.A.Assign(pm.X - dy, pm.Y + dx)
        t.B.Assign(pm.X + dy, pm.Y - dx)
        Return (t)
    End Function


    ''' <summary>
    ''' Create a perpendicular segment of the same length that is centered on the given point.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PerpendicularSegment(ByVal point As PointM) As SegmentM
        Dim t As New SegmentM
        Dim dx As Double = Me.DeltaX * 0.5
        Dim dy As Double = Me.DeltaY * 0.5
        t.A.Assign(point.X - dy, point.Y + dx)
        t.B.Assign(point.X + dy, point.Y - dx)
        Return (t)
    End Function

    ''' <summary>
    ''' Create a new perpendicular segment that is centered on the midpoint of the original segment. The length
    ''' of the returned segment is defined by the newLength parameter.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The perpendicular segment has a length given by newLength</remarks>
    Public Function PerpendicularSegment(ByVal newLength As Double) As SegmentM
        Dim t As New SegmentM
        ' The half-vector is scaled below by newLength / Length. Example: (0,0)-(2,0) with
        ' newLength 4 gives ratio 2 and the result (1,2)-(1,-2). A zero-length segment makes
        ' the ratio non-finite.
        Dim legDx As Double = Me.DeltaX * 0.5
        Dim legDy As Double = Me.DeltaY * 0.5
        'First, compute ratio of input length to segment length
        Dim ratio As Double = newLength / Me.Length
        'Now, adjust leg deltas by ratio
        legDx *= ratio
        legDy *= ratio
        Dim pm As PointM = Me.MidPoint
        t.A.Assign(pm.X - legDy, pm.Y + legDx)
        t.B.Assign(pm.X + legDy, pm.Y - legDx)
        Return (t)
    End Function

    ''' <summary>
    ''' Move the line so that its midpoint is at a given location. Only X and Y coords are translated. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MoveMidpointTo(ByVal point As PointM)
        ' Only X and Y move; the Z and M of both endpoints stay as they were.
        Dim pm As PointM = MidPoint()
        Me.Move(point.X - pm.X, point.Y - pm.Y)
    End Sub

    ''' <summary>
    ''' Move the line by dx and dy
    ''' </summary>
    Public Sub Move(ByVal dx As Double, ByVal dy As Double)
        Me.A.X += dx
        Me.A.Y += dy
        Me.B.X += dx
        Me.B.Y += dy
    End Sub

    ''' <summary>
    ''' Return the unit vector of the sum of this segment's vector and segOther's vector, where segOther
    ''' can be considered to be "adjacent" to this segment. 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AveragedUnitSegment(segOther As SegmentM) As PointM
        ' The raw vectors are summed before normalizing, so the longer segment pulls the
        ' direction more. Example: (3,0) and (0,1) sum to (3,1), not the 45° bisector.
        Dim avgSeg = New PointM(Me.DeltaX + segOther.DeltaX, Me.DeltaY + segOther.DeltaY)
        Dim avgSegUnit As PointM = avgSeg.UnitVector()
        Return avgSegUnit
    End Function

    Public Sub ToImmediateWindow()
    End Sub

    Public Overrides Function ToString() As String
        Return Me.A.ToCSString & " to " & Me.B.ToCSString
    End Function

End Structure
