''' <summary>
''' Decimal-coordinate XY point for distance work that needs more precision than Double. It
''' holds only X and Y.
''' </summary>
<DebuggerDisplay("({X}, {Y}, {Z}, {M})")>
Public Structure BigPointM

    Public X As Decimal
    Public Y As Decimal

    Public Sub New(ax As Decimal, ay As Decimal)
        X = ax
        Y = ay
    End Sub

    Public Sub New(ax As Double, ay As Double)
        ' CDec throws OverflowException for NaN, infinity or magnitudes beyond the Decimal
        ' range. A PointM with undefined (NaN) X or Y therefore cannot be converted.
        X = CDec(ax)
        Y = CDec(ay)
    End Sub

    Public Sub New(ByVal pt2D As Point2Double)
        Me.New(pt2D.X, pt2D.Y)
    End Sub
    Public Sub New(ByVal ptm As PointM)
        Me.New(ptm.X, ptm.Y)
    End Sub

    Public Function DistanceTo(ptB As BigPointM) As Decimal
        Return DistanceTo(ptB.X, ptB.Y)
    End Function

    Public Function DistanceTo(ax As Decimal, ay As Decimal) As Decimal

        Dim dx, dy As Decimal
        dx = X - ax
        dy = Y - ay

        Return DecimalLength(dx, dy)

    End Function

    ''' <summary>
    ''' Returns true if the point is within the stated distance.  A pass will be made eliminating points that exceed the specified distance in either x or y direction (cuts SqRt calls).
    ''' Then a direct computation of the distance is made.
    ''' </summary>
    ''' <param name="point">Point to be considered</param>
    ''' <param name="distance">Distance tolerance</param>
    Public Function CloseTo(ByVal point As BigPointM, ByVal distance As Decimal) As Boolean
        Return CloseTo(point.X, point.Y, distance)
    End Function

    Public Function CloseTo(ByVal px As Decimal, ByVal py As Decimal, ByVal distance As Decimal) As Boolean
        Dim Dx As Decimal
        Dim Dy As Decimal

        ' Reject on each axis before the square root. A point exactly at the distance counts
        ' as close.
        Dx = Math.Abs(X - px)
        If Dx > distance Then Return False
        Dy = Math.Abs(Y - py)
        If Dy > distance Then Return False

        If DecimalLength(Dx, Dy) > distance Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Newton iteration seeded with the Double square root, so it usually settles within a few
    ''' steps. With the default epsilon of 0 it stops only when two successive guesses are
    ''' equal. A negative X makes the seed NaN, which CDec rejects with OverflowException.
    ''' </summary>
    Public Shared Function DecimalSQRT(ByVal X As Decimal, Optional epsilon As Decimal = 0.0D) As Decimal
        ' SquareRoot function for Decimal types
        ' Difference to new Guess should be less than epsilon
        Dim NewGuess As Decimal = CDec(Math.Sqrt(X)) ' use Double SquareRoot for first iteration
        Dim OldGuess As Decimal = 0
        Do
            OldGuess = NewGuess
            ' Only an input of 0 gives a zero guess. Returning here avoids dividing by zero on
            ' the next line.
            If OldGuess = 0.0D Then
                Return 0
            End If
            NewGuess = (OldGuess + X / OldGuess) / 2
        Loop While Math.Abs(OldGuess - NewGuess) > epsilon
        Return NewGuess
    End Function

    Public Shared Function DecimalLength(ByVal dx As Decimal, ByVal dy As Decimal) As Decimal
        ' Decimal overflows near 7.9E28, so squaring throws once |dx| or |dy| passes about
        ' 2.8E14.
        Dim sq_dx As Decimal = dx * dx 'calculate the square of dx
        Dim sq_dy As Decimal = dy * dy 'calculate the square of dy
        Return DecimalSQRT(sq_dx + sq_dy) 'get the square root of the sum
    End Function

End Structure
