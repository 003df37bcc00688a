' PointM is a value type that holds planar X and Y plus optional Z and M, where NaN marks an
' ordinate that is absent. Constructors and Assign set any ordinate they are not given to NaN, and
' HasZ, HasM, IsNull and IsDefined all test for NaN. Most geometric methods return new points and
' leave this one unchanged; only Assign, SetToNaN and RemoveZM change it in place. Text conversion
' runs through ToSString, Assign, TryParse and FromSString, and a comma delimiter selects the
' invariant culture. The binary Stream pair writes and reads only X and Y, so Z and M do not
' survive a round trip.
Imports System.Globalization
Imports Utility.Systems

<DebuggerDisplay("({X}, {Y}, {Z}, {M})")>
Public Structure PointM

    Public X As Double
    Public Y As Double
    ''' <summary>
    ''' Z and M are NaN when absent, and that NaN flows through arithmetic: adding, averaging or
    ''' measuring with an absent Z gives NaN.
    ''' </summary>
    Public Z As Double
    Public M As Double

    ''' <summary>
    ''' Returns the same value as Undefined: X and Y are NaN, and the two-argument constructor makes
    ''' Z and M NaN as well.
    ''' </summary>
    Public Shared Function NullPoint() As PointM
        Return New PointM(Double.NaN, Double.NaN)
    End Function

    ''' <summary>
    ''' Checks only X and Y, so a point with valid XY and NaN Z or M is not null.
    ''' </summary>
    Public Function IsNull() As Boolean
        Return Double.IsNaN(X) OrElse Double.IsNaN(Y)
    End Function

    ''' <summary>
    ''' Z and M are set to NaN here, so HasZ and HasM return False for points built from XY alone.
    ''' </summary>
    Public Sub New(ByVal ax As Double, ByVal ay As Double)
        X = ax
        Y = ay
        Z = Double.NaN
        M = Double.NaN
    End Sub
    Public Sub New(ByVal pt2D As Point2Double)
        Me.New(pt2D.X, pt2D.Y)
    End Sub
    Public Sub New(ByVal pt2D As Point2D)
        Me.New(pt2D.X, pt2D.Y)
    End Sub

    Public Sub New(ByVal ax As Double, ByVal ay As Double, ByVal az As Double)
        X = ax
        Y = ay
        Z = az
        M = Double.NaN
    End Sub
    Public Sub New(ByVal px As Double, ByVal py As Double, ByVal pz As Double, ByVal pm As Double)
        X = px
        Y = py
        Z = pz
        M = pm
    End Sub

    ''' <summary>
    ''' Assign changes this instance in place, whereas SetZ, SetM and SetZM return new points.
    ''' </summary>
    Public Sub Assign(ByVal ax As Double, ByVal ay As Double)
        X = ax
        Y = ay
        Z = Double.NaN
        M = Double.NaN
    End Sub

    Public Sub Assign(ByVal ax As Double, ByVal ay As Double, ByVal az As Double)
        X = ax
        Y = ay
        Z = az
        M = Double.NaN
    End Sub

    Public Sub Assign(ByVal px As Double, ByVal py As Double, ByVal pz As Double, ByVal pm As Double)
        X = px
        Y = py
        Z = pz
        M = pm
    End Sub

    Public Sub Assign(ByVal delimitedString As String, ByVal delimeter As Char)

        ' Fewer than two fields throws IndexOutOfRangeException. A field that is not a number
        ' throws FormatException. Parsing uses the current culture, or the invariant culture
        ' when the delimiter is a comma, and fields after the fourth are ignored.
        Dim vals() As String = delimitedString.Split(delimeter)
        ' In cultures that use a comma as the decimal mark, a comma delimiter would collide with
        ' the number text, so the invariant culture is used for comma input.
        Dim provider As IFormatProvider = If(delimeter = ","c, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)

        Me.X = Double.Parse(vals(0), provider)
        Me.Y = Double.Parse(vals(1), provider)
        ' Missing fields reset Z and M to NaN, so values from an earlier Assign do not carry over;
        ' "1;2" split on ';' leaves Z and M NaN.
        If vals.Length > 2 Then
            Me.Z = Double.Parse(vals(2), provider)
        Else
            Me.Z = Double.NaN
        End If
        If vals.Length > 3 Then
            Me.M = Double.Parse(vals(3), provider)
        Else
            Me.M = Double.NaN
        End If
    End Sub

    ''' <summary>
    ''' Returns False before point is assigned, so on failure the caller's variable keeps its prior
    ''' value. Only X and Y must parse; a bad or missing Z or M quietly becomes NaN, so "1,2,abc"
    ''' returns True with Z NaN.
    ''' </summary>
    Public Shared Function TryParse(commaDelimitedStr As String, ByRef point As PointM) As Boolean

        If String.IsNullOrEmpty(commaDelimitedStr) Then Return False

        Dim vals = commaDelimitedStr.Split(","c)

        If vals.Length < 2 Then Return False

        Dim dblX As Double
        If Not Double.TryParse(vals(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblX) Then
            Return False
        End If

        Dim dblY As Double
        If Not Double.TryParse(vals(1), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblY) Then
            Return False
        End If

        Dim dblZ As Double
        ' OrElse short-circuits, so vals(2) is only indexed when a third field exists.
        If vals.Length <= 2 OrElse Not Double.TryParse(vals(2), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblZ) Then
            dblZ = Double.NaN
        End If
        Dim dblM As Double
        If vals.Length <= 3 OrElse Not Double.TryParse(vals(3), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dblM) Then
            dblM = Double.NaN
        End If

        point = New PointM(dblX, dblY, dblZ, dblM)

        Return True

    End Function

    ''' <summary>
    ''' After this call IsNull, IsUndefined and HasZ/HasM all report the point as empty.
    ''' </summary>
    Public Sub SetToNaN()
        X = Double.NaN
        Y = Double.NaN
        Z = Double.NaN
        M = Double.NaN
    End Sub
    Public Sub RemoveZM()
        Z = Double.NaN
        M = Double.NaN
    End Sub

    Public Shared Function Undefined() As PointM
        Return New PointM(Double.NaN, Double.NaN)
    End Function

    Public Function IsDefined() As Boolean
        If Double.IsNaN(X) OrElse Double.IsNaN(Y) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function IsUndefined() As Boolean
        If Double.IsNaN(X) OrElse Double.IsNaN(Y) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns true if all values are equal.
    ''' </summary>
    ''' <param name="PointM">Point to be considered</param>
    Public Function Equal(ByVal PointM As PointM) As Boolean

        ' Plain = comparison means NaN never equals NaN, so New PointM(1, 2).Equal(New PointM(1,
        ' 2)) is False because both Z values are NaN; EqualXYZMWithNaN handles that case.
        If PointM.X = X AndAlso PointM.Y = Y AndAlso PointM.Z = Z AndAlso
            PointM.M = M Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns true only if the XY values are equal.
    ''' </summary>
    ''' <param name="PointM">Point to be considered</param>
    Public Function EqualXY(ByVal PointM As PointM) As Boolean

        If Me.X = PointM.X AndAlso Me.Y = PointM.Y Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function EqualXYZ(ByVal ptm As PointM) As Boolean
        If X = ptm.X AndAlso Y = ptm.Y AndAlso Z = ptm.Z Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Treats a pair of NaNs as equal for Z and for M only; X and Y still use =, so a NaN X or Y
    ''' always gives False.
    ''' </summary>
    Public Function EqualXYZMWithNaN(ByVal ptm As PointM) As Boolean
        If X = ptm.X AndAlso Y = ptm.Y Then
            If Z = ptm.Z OrElse (Double.IsNaN(Z) AndAlso Double.IsNaN(ptm.Z)) Then
                If M = ptm.M OrElse (Double.IsNaN(M) AndAlso Double.IsNaN(ptm.M)) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Function EqualXY(ByVal x1 As Double, ByVal y1 As Double) As Boolean

        If Me.X = x1 AndAlso Me.Y = y1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Planar distance that ignores Z; from (0,0) to (3,4) it gives 5.
    ''' </summary>
    Public Function DistanceTo(ptM As PointM) As Double
        Return ((X - ptM.X) ^ 2 + (Y - ptM.Y) ^ 2) ^ 0.5
    End Function
    Public Function DistanceTo(point As Point2Double) As Double
        Return Math.Sqrt((X - point.X) ^ 2 + (Y - point.Y) ^ 2)
    End Function
    Public Function DistanceTo(ByVal px As Double, ByVal py As Double) As Double
        Return Math.Sqrt((X - px) ^ 2 + (Y - py) ^ 2)
    End Function

    Public Function DistanceZTo(ByVal ptM As PointM) As Double
        Return DistanceZTo(ptM.X, ptM.Y, ptM.Z)
    End Function

    ''' <summary>
    ''' Three-dimensional distance; if either Z is NaN, as with any point built from XY alone, the
    ''' result is NaN.
    ''' </summary>
    Public Function DistanceZTo(px As Double, py As Double, pz As Double) As Double
        Return Math.Sqrt((px - X) ^ 2 + (py - Y) ^ 2 + (pz - Z) ^ 2)
    End Function

    ''' <summary>
    ''' Linear interpolation of XY: t = 0 gives this point, t = 1 gives ptB, and t outside 0..1
    ''' extrapolates. From (0,0) to (10,20) with t = 0.25 it returns (2.5,5), with Z and M NaN.
    ''' </summary>
    Public Function AtFractionBetween(ByVal ptB As PointM, ByVal t As Double) As PointM
        Return New PointM(X + (ptB.X - X) * t, Y + (ptB.Y - Y) * t)
    End Function

    ''' <summary>
    ''' Atan2 gives the direction from this point to ptM, counterclockwise from +X in the range -180
    ''' to 180. A target straight above returns 90, and an identical point returns 0.
    ''' </summary>
    Public Function GetAngleDegreesTo(ByVal ptM As PointM) As Double
        Dim daX As Double = ptM.X - Me.X
        Dim daY As Double = ptM.Y - Me.Y
        Dim t As Double = Math.Atan2(daY, daX)
        Return t * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Returns true if the point is within the stated distance.  A pass will be made eliminating points that exceed the specified distance in either x or y direction (cuts SqRt calls).
    ''' Then a direct computation of the distance is made.
    ''' </summary>
    ''' <param name="point">Point to be considered</param>
    ''' <param name="distance">Distance tolerance</param>
    Public Function CloseTo(ByVal point As PointM, ByVal distance As Double) As Boolean
        Return CloseTo(point.X, point.Y, distance)
    End Function

    ''' <summary>
    ''' Both axis checks and the final test are inclusive. With distance 5 and an offset of (3,4),
    ''' neither axis exceeds 5 and the length is exactly 5, so the result is True.
    ''' </summary>
    Public Function CloseTo(ByVal px As Double, ByVal py As Double, ByVal distance As Double) As Boolean
        Dim Dx As Double
        Dim Dy As Double

        Dx = Math.Abs(X - px)
        If Dx > distance Then Return False
        Dy = Math.Abs(Y - py)
        If Dy > distance Then Return False

        If Math.Sqrt(Dx ^ 2 + Dy ^ 2) > distance Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Box test with separate X and Y tolerances and no square root; points on the box edge count
    ''' as close.
    ''' </summary>
    Public Function CloseTo(ByVal px As Double, ByVal py As Double, ByVal distanceX As Double, ByVal distanceY As Double) As Boolean
        If Math.Abs(X - px) > distanceX Then
            Return False
        End If
        If Math.Abs(Y - py) > distanceY Then
            Return False
        End If
        Return True
    End Function

    Public Function HasZ() As Boolean
        Return Not double.IsNaN(Me.Z)
    End Function
    Public Function HasM() As Boolean
        Return Not double.IsNaN(Me.M)
    End Function

    ''' <summary>
    ''' Scales all four ordinates, so a NaN Z or M stays NaN.
    ''' </summary>
    Public Function Ratio(ByVal factor As Double) As PointM

        Return New PointM(X * factor, Y * factor, Z * factor, M * factor)

    End Function
    Public Function SwapZM() As PointM
        Return New PointM(X, Y, M, Z)
    End Function
    Public Function SetZ(newZ As Double) As PointM
        Return New PointM(X, Y, newZ, M)
    End Function
    Public Function SetM(newM As Double) As PointM
        Return New PointM(X, Y, Z, newM)
    End Function
    Public Function SetZM(newZ As Double, newM As Double) As PointM
        Return New PointM(X, Y, newZ, newM)
    End Function

    ''' <summary>
    ''' Returns ptM minus this point, which is the opposite sign of Subtract. From (1,1) to (4,5)
    ''' the result is (3,4), with Z and M combined the same way.
    ''' </summary>
    Public Function Delta(ByVal ptM As PointM) As PointM

        Return New PointM(ptM.X - X, ptM.Y - Y, ptM.Z - Z, ptM.M - M)

    End Function
    ''' <summary>
    ''' Returns a copy of this point after applying delta x and delta y to the respective ordinates.
    ''' </summary>
    Public Function Translate(ByVal deltaX As Double, ByVal deltaY As Double) As PointM

        Return New PointM(X + deltaX, Y + deltaY, Z, M)

    End Function
    ''' <summary>
    ''' Unlike the XY overload, which copies Z and M unchanged, this overload adds Z and M, so a NaN
    ''' in either point makes the result's Z or M NaN.
    ''' </summary>
    Public Function Translate(ByVal delta As PointM) As PointM
        Return New PointM(X + delta.X, Y + delta.Y, Z + delta.Z, M + delta.M)
    End Function

    ''' <summary>
    ''' Averages all four ordinates; if either point lacks Z or M, that ordinate of the midpoint is
    ''' NaN.
    ''' </summary>
    Public Function MidPoint(ByVal ptm As PointM) As PointM

        Return New PointM((X + ptm.X) * 0.5, (Y + ptm.Y) * 0.5, (Z + ptm.Z) * 0.5, (M + ptm.M) * 0.5)

    End Function

    Public Function NegateXY() As PointM

        Return New PointM(-X, -Y, Z, M)

    End Function

    ''' <summary>
    ''' Returns the length of this point from (0,0).
    ''' </summary>
    Public Function VectorLength() As Double
        Return Math.Pow(X ^ 2 + Y ^ 2, 0.5)
    End Function

    ''' <summary>
    ''' For (3,4), D is 5 and the result is (0.6,0.8). A zero-length vector returns (0,0). Z and M
    ''' are set to 0 rather than NaN, so HasZ is True on the result.
    ''' </summary>
    Public Function UnitVector() As PointM

        ' Returns the point as a unit vector in the XY plane.

        Dim D As Double, PtX As Double, PtY As Double

        D = VectorLength()

        If D > 0 Then
            PtX = X / D
            PtY = Y / D
        Else
            PtX = 0
            PtY = 0
        End If

        Return New PointM(PtX, PtY, 0, 0)

    End Function

    ''' <summary>
    ''' If Z is NaN, D is NaN and D &gt; 0 is False, so the zero vector is returned instead of a NaN
    ''' vector.
    ''' </summary>
    Public Function UnitVectorZ() As PointM

        ' Returns the point as a unit vector in 3D space.

        Dim D As Double, PtX As Double, PtY As Double, PtZ As Double

        D = Math.Pow(X ^ 2 + Y ^ 2 + Z ^ 2, 0.5)

        If D > 0 Then
            PtX = X / D
            PtY = Y / D
            PtZ = Z / D
        Else
            PtX = 0
            PtY = 0
            PtZ = 0
        End If

        Return New PointM(PtX, PtY, PtZ, 0)

    End Function

    Public Function Add(ByVal vector As PointM) As PointM

        Return New PointM(X + vector.X, Y + vector.Y, Z + vector.Z, M + vector.M)

    End Function

    Public Function Subtract(ByVal vector As PointM) As PointM

        Return New PointM(X - vector.X, Y - vector.Y, Z - vector.Z, M - vector.M)

    End Function

    ''' <summary>
    ''' Checks the six possible orders in turn, and each trailing comment names the order the
    ''' preceding line handles. With Y values a=3, b=1, c=2 the 'bca' line runs: Swap(a,b) gives
    ''' 1,3,2, then Swap(b,c) gives 1,2,3.
    ''' </summary>
    Public Shared Sub Sort3PointsByY(ByRef a As PointM, ByRef b As PointM, ByRef c As PointM)
        'Ras section interpolated stations are sorted by Y order
        If a.Y <= b.Y AndAlso b.Y <= c.Y Then Return
        'abc
        If a.Y <= c.Y AndAlso c.Y <= b.Y Then Swap(b, c) : Return
        'acb
        If b.Y <= a.Y AndAlso a.Y <= c.Y Then Swap(a, b) : Return
        'bac
        If b.Y <= c.Y AndAlso c.Y <= a.Y Then Swap(a, b) : Swap(b, c) : Return
        'bca
        If c.Y <= a.Y AndAlso a.Y <= b.Y Then Swap(a, b) : Swap(a, c) : Return
        'cab
        Swap(a, c)
        'cba
    End Sub

    Public Shared Sub Swap(ByRef a As PointM, ByRef b As PointM)
        Dim t As PointM = a
        a = b
        b = t
    End Sub

    Public Overrides Function ToString() As String
        Return ToCSString()
    End Function

    ''' <summary>
    ''' Comma-Delimited String output.
    ''' </summary>
    Public Function ToCSString() As String
        ' An empty format string uses the default Double formatting of the invariant culture.
        Return ToSString(",", "", "")
    End Function
    ''' <summary>
    ''' Comma-Delimited String output.
    ''' </summary>
    Public Function ToCSString(xyFormat As String, zmFormat As String) As String
        Return ToSString(",", xyFormat, zmFormat)
    End Function

    ''' <summary>
    '''  Space-Delimited String outpu
    ''' </summary>
    Public Function ToSSString() As String
        Return ToSString(" ", "", "")
    End Function
    ''' <summary>
    '''  Space-Delimited String output
    ''' </summary>
    Public Function ToSSString(xyFormat As String, zmFormat As String) As String
        Return ToSString(" ", xyFormat, zmFormat)
    End Function

    ''' <summary>
    ''' Tab-Delimited String output.
    ''' </summary>
    Public Function ToTabSString() As String
        Return ToSString(vbTab, "", "")
    End Function

    ''' <summary>
    ''' X_seperatorVal_Y
    ''' </summary>
    Public Function ToSString(seperatorCharacter As String, xyFormat As String, zmFormat As String,
                              Optional includeZ As Boolean = True, Optional includeM As Boolean = True) As String
        ' For a comma separator the invariant culture keeps the decimal mark a period so it cannot
        ' collide with the delimiter; any other separator uses the current culture.
        Dim provider As IFormatProvider = If(seperatorCharacter = ",", CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)
        Dim s As String = X.ToString(xyFormat, provider) & seperatorCharacter & Y.ToString(xyFormat, provider)
        Dim hasZ As Boolean = False
        If Me.HasZ Then
            If includeZ Then
                s &= seperatorCharacter & Z.ToString(zmFormat, provider)
                hasZ = True
            End If
        End If
        If Me.HasM Then
            If includeM Then
                ' When M is written but Z is absent or excluded, an extra separator leaves an
                ' empty Z field so M stays in fourth place. X=1, Y=2, Z=NaN, M=5 gives "1,2,,5",
                ' which TryParse reads back with Z NaN and M 5.
                If hasZ = False Then s &= seperatorCharacter
                s &= seperatorCharacter & M.ToString(zmFormat, provider)
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' After spaces are removed, runs of digits, '-' and '.' are collected, and each run is parsed
    ''' in the current culture when a non-numeric character ends it. The first four runs fill X, Y,
    ''' Z and M in order, so "(1,2)" becomes X=1 when ',' is reached and Y=2 when ')' is reached. A
    ''' run that does not parse, such as "1-2", still uses up its slot as NaN.
    ''' </summary>
    Public Shared Function FromSString(str As String) As PointM
        str = str.Replace(" ", String.Empty)
        Dim isDouble As Boolean = False
        Dim u As Integer = 0
        Dim da As New System.Text.StringBuilder("")
        Dim mathChars As String = "-.0123456789"
        Dim x1 As Double = Double.NaN
        Dim y1 As Double = Double.NaN
        Dim z1 As Double = Double.NaN
        Dim m1 As Double = Double.NaN
        For i As Integer = 0 To str.Length - 1 Step 1
            If mathChars.Contains(str(i)) Then
                isDouble = True
            End If
            If isDouble Then
                If mathChars.Contains(str(i)) = False Then
                    isDouble = False
                    If u = 0 Then
                        If Double.TryParse(da.ToString, x1) = False Then
                            x1 = Double.NaN
                        End If
                    ElseIf u = 1 Then
                        If Double.TryParse(da.ToString, y1) = False Then
                            y1 = Double.NaN
                        End If
                    ElseIf u = 2 Then
                        If Double.TryParse(da.ToString, z1) = False Then
                            z1 = Double.NaN
                        End If
                    ElseIf u = 3 Then
                        If Double.TryParse(da.ToString, m1) = False Then
                            m1 = Double.NaN
                        End If
                    End If
                    u += 1
                    da.Clear()
                Else
                    da.Append(str(i))
                End If
            End If
        Next i
        Return New PointM(x1, y1, z1, m1)
    End Function

    ''' <summary>
    ''' Returns -1, 0 or 1 for use as a sort comparison. Every comparison with NaN is False, so NaN
    ''' on either side, including both, falls through to 1; CompareZ behaves the same way.
    ''' </summary>
    Public Shared Function CompareM(a As PointM, b As PointM) As Integer
        If a.M < b.M Then
            Return -1
        ElseIf a.M = b.M Then
            Return 0
        Else
            Return 1
        End If
    End Function
    Public Shared Function CompareZ(a As PointM, b As PointM) As Integer
        If a.Z < b.Z Then
            Return -1
        ElseIf a.Z = b.Z Then
            Return 0
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Nothing is written as an empty array so the reader still finds a length-prefixed array.
    ''' </summary>
    Public Shared Sub Stream(bw As System.IO.BinaryWriter, ptms As IList(Of PointM))
        If ptms Is Nothing Then
            Dim empty(-1) As Double
            Pipe.WriteArray(bw, empty)
            Exit Sub
        End If
        ' X and Y are interleaved as x0,y0,x1,y1, and so on. An empty list sizes the array with
        ' upper bound -1, which means zero length.
        Dim vals(ptms.Count * 2 - 1) As Double
        For i As Integer = 0 To ptms.Count - 1 Step 1
            vals(i * 2) = ptms(i).X
            vals(i * 2 + 1) = ptms(i).Y
        Next
        Pipe.WriteArray(bw, vals)
    End Sub

    ''' <summary>
    ''' Rebuilds points from consecutive pairs: [1,2,3,4] becomes (1,2) and (3,4). The two-argument
    ''' constructor leaves Z and M NaN.
    ''' </summary>
    Public Shared Function Stream(br As System.IO.BinaryReader) As PointM()
        Dim allVals() As Double = Pipe.ReadArray(Of Double)(br)
        If allVals.Count = 0 Then Return New PointM() {}
        Dim ptms(CInt(allVals.Count / 2) - 1) As PointM
        For i As Integer = 0 To ptms.Count - 1 Step 1
            ptms(i) = New PointM(allVals(i * 2), allVals(i * 2 + 1))
        Next
        Return ptms
    End Function

End Structure
