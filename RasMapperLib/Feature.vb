' Defines an abstract geometric feature and one concrete kind, an unbounded straight line. The
' base class builds shared behaviour on the bounds and per-vertex values that each subclass
' supplies. It derives a box-centre centroid, inclusive bounding-box overlap tests, and Z/M ranges
' from per-vertex lists; removing Z or M goes through SetZAll or SetMAll with NaN. Line stores
' coefficients of Ax+By+C=0. Its bounds are infinite except along an axis it is aligned to, so its
' Intersects(extent) clips the line to the box with CreateLineSegment instead of using the box
' test, and it returns NaN Z/M ranges directly because its per-vertex methods throw.
Imports RasMapperLib.Utilities
Public MustInherit Class Feature : Implements IExtent
    Public MustOverride Overrides Function ToString() As String

    Public MustOverride ReadOnly Property SummaryText As String
    Public MustOverride Function LabelPoint(layer As FeatureLayer) As PointM

    'critical functions to avoid unnecessary casts to IPolygon, IPolyline, etc.
    Public MustOverride Function EqualXY(feature As Feature) As Boolean

    ''' <summary>
    ''' The default is the centre of the bounding box, not a mass centroid: a box spanning X 0..4
    ''' and Y 2..6 gives (2, 4).
    ''' </summary>
    Public Overridable Function Centroid() As PointM
        Return New PointM((MinX + MaxX) * 0.5, (MinY + MaxY) * 0.5)
    End Function
    Public Function GetExtent() As Extent
        Return New Extent(Me)
    End Function

    Public MustOverride ReadOnly Property HasZ As Boolean
    Public MustOverride ReadOnly Property HasM As Boolean

    Public MustOverride ReadOnly Property MaxX As Double Implements IExtent.MaxX
    Public MustOverride ReadOnly Property MinX As Double Implements IExtent.MinX
    Public MustOverride ReadOnly Property MaxY As Double Implements IExtent.MaxY
    Public MustOverride ReadOnly Property MinY As Double Implements IExtent.MinY
    Public MustOverride ReadOnly Property Count As Integer
    Public MustOverride ReadOnly Property MaxMinXYDefined As Boolean Implements IExtent.MaxMinXYDefined
    ''' <summary>
    ''' Builds the coordinate-dimension tag from the two flags, with Z before M: hasZ=False and
    ''' hasM=True gives "XYM".
    ''' </summary>
    Protected Function PointLabel(hasZ As Boolean, hasM As Boolean) As String
        If hasZ AndAlso hasM Then Return "XYZM"
        If hasZ Then Return "XYZ"
        Return If(hasM, "XYM", "XY")
    End Function
    ''' <summary>
    ''' NaN acts as the "no value" marker here, matching ValueRange, which skips NaN entries.
    ''' </summary>
    Public Function RemoveZAll() As Feature
        Return SetZAll(Double.NaN)
    End Function

    Public Function RemoveMAll() As Feature
        Return SetMAll(Double.NaN)
    End Function

    Public MustOverride Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
    ''' <summary>
    ''' Whether the feature touches the box; by default, whether the bounding boxes overlap.
    ''' </summary>
    Public Overridable Function Intersects(extent As Extent) As Boolean
        Return MBROverlaps(extent)
    End Function
    Public MustOverride Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)

    ' Used by most features
    Public MustOverride ReadOnly Property UsesPointSymbol As Boolean
    Public MustOverride ReadOnly Property UsesPen As Boolean
    Public MustOverride ReadOnly Property UsesBrush As Boolean
    Public MustOverride ReadOnly Property UsesSurfaceFill As Boolean

    'Bounding box overlap tests for an extent or points
    Public Function MBROverlaps(ext As IExtent) As Boolean
        If ext Is Nothing Then Return False

        If Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MinY) Then Return False
        If (Me.MaxX < ext.MinX) Then Return False
        If (Me.MinX > ext.MaxX) Then Return False
        If (Me.MinY > ext.MaxY) Then Return False
        If (Me.MaxY < ext.MinY) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Same inclusive test as the IExtent overload, reading the other feature's bounds directly.
    ''' </summary>
    Public Overridable Function MBROverlaps(Feature As Feature) As Boolean
        If Feature Is Nothing Then Return False

        If Double.IsNaN(Feature.MinX) OrElse Double.IsNaN(Feature.MinY) Then Return False
        If (Me.MaxX < Feature.MinX) Then Return False
        If (Me.MinX > Feature.MaxX) Then Return False
        If (Me.MinY > Feature.MaxY) Then Return False
        If (Me.MaxY < Feature.MinY) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True when the point lies inside or on the edge of this feature's bounding box; only X and Y
    ''' are compared.
    ''' </summary>
    Public Overridable Function MBROverlaps(PointM As PointM) As Boolean
        If (Me.MaxX < PointM.X) Then Return False
        If (Me.MinX > PointM.X) Then Return False
        If (Me.MinY > PointM.Y) Then Return False
        If (Me.MaxY < PointM.Y) Then Return False
        Return True
    End Function

    Public MustOverride Function GetZPerVertex() As IList(Of Double)
    Public MustOverride Function GetMPerVertex() As IList(Of Double)
    Public MustOverride Function SetZPerVertex(zs As IList(Of Double)) As Feature
    Public MustOverride Function SetMPerVertex(ms As IList(Of Double)) As Feature

    Public MustOverride Function SetZAll(z As Double) As Feature
    Public MustOverride Function SetMAll(m As Double) As Feature

    ''' <summary>
    ''' Range of the vertices' Z and M values; NaN when none is set.
    ''' </summary>
    Public Overridable ReadOnly Property MinZ As Double
        Get
            Return ValueRange(GetZPerVertex(), True)
        End Get
    End Property

    Public Overridable ReadOnly Property MaxZ As Double
        Get
            Return ValueRange(GetZPerVertex(), False)
        End Get
    End Property

    Public Overridable ReadOnly Property MinM As Double
        Get
            Return ValueRange(GetMPerVertex(), True)
        End Get
    End Property

    Public Overridable ReadOnly Property MaxM As Double
        Get
            Return ValueRange(GetMPerVertex(), False)
        End Get
    End Property

    ''' <summary>
    ''' A Nothing list is treated as empty, and NaN entries are dropped before taking the extreme.
    ''' For example, {NaN, 3, 1} gives 1 for min and 3 for max, while an empty or all-NaN list gives
    ''' NaN.
    ''' </summary>
    Private Shared Function ValueRange(values As IList(Of Double), min As Boolean) As Double
        Dim vals = If(values, New List(Of Double)).Where(Function(v) Not Double.IsNaN(v)).ToList()
        If vals.Count = 0 Then Return Double.NaN
        Return If(min, vals.Min(), vals.Max())
    End Function

    Public MustOverride Sub MD5HashAppend(hash As Hash)

    ''' <summary>
    ''' Only a feature that implements IEditableFeature is replaced, by the result of its Save; any
    ''' other feature is returned as is.
    ''' </summary>
    Public Function EnsureImmutable() As Feature
        If TypeOf Me Is IEditableFeature Then
            Return CType(Me, IEditableFeature).Save()
        End If
        Return Me
    End Function

    Public MustOverride Function GetMutableView() As IEditableFeature

End Class

#Region "Line Segment"
''' <summary>
''' The line is infinite, not a segment. A segment with concrete ends is produced only by clipping
''' it to a rectangle with CreateLineSegment.
''' </summary>
Public Class Line : Inherits Feature
    ' The line expressed by coefficients set for the formula 0=Ax+By+C
    Public ReadOnly A As Double
    Public ReadOnly B As Double
    Public ReadOnly C As Double
    ''' <summary>
    ''' sqrt(A²+B²) is cached so that each distance query costs one division.
    ''' </summary>
    Private ReadOnly _distanceDenominator As Double

    ''' <summary>
    ''' A = y0-y1 and B = x1-x0 give a normal to the direction from (x0,y0) to (x1,y1), and C is
    ''' chosen so that (x0,y0) satisfies the equation; (x1,y1) then satisfies it too. For (0,0) to
    ''' (10,10): A=-10, B=10, C=0. If the two points coincide, A, B, C and the denominator are all
    ''' zero.
    ''' </summary>
    Public Sub New(x0 As Double, y0 As Double, x1 As Double, y1 As Double)
        A = y0 - y1
        B = x1 - x0
        C = -(A * x0 + B * y0)
        _distanceDenominator = System.Math.Sqrt(A ^ 2 + B ^ 2)
    End Sub

    Public Sub New(pointA As Point, pointB As Point)
        Me.New(pointA.X, pointA.Y, pointB.X, pointB.Y)
    End Sub

    Public Sub New(ptA As PointM, ptB As PointM)
        Me.New(ptA.X, ptA.Y, ptB.X, ptB.Y)
    End Sub

    ''' <summary>
    ''' Line using coeeficients of the form Ax+By+C=0
    ''' </summary>
    Public Sub New(a As Double, b As Double, c As Double)
        Me.A = a
        Me.B = b
        Me.C = c
        _distanceDenominator = System.Math.Sqrt(a ^ 2 + b ^ 2)
    End Sub

    ''' <summary>
    ''' CDbl(True) is -1 in Visual Basic, so this yields -1 when A is zero and 0 otherwise. Callers
    ''' test it against 0.0 rather than against 1.
    ''' </summary>
    Public ReadOnly Property IsHorizontal As Double
        Get
            Return CDbl(A = 0.0)
        End Get
    End Property

    Public ReadOnly Property IsVertical As Double
        Get
            Return CDbl(B = 0.0)
        End Get
    End Property

    ''' <summary>
    ''' Tests what the shortest distance between the line and a point is.
    ''' </summary>
    Public Function DistanceToPoint(point As Point) As Double
        Return DistanceToPoint(point.X, point.Y)
    End Function

    Public Function DistanceToPoint(pt As PointM) As Double
        Return DistanceToPoint(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Normalised point-to-line distance. For the line through (0,0) and (10,10), the point (10,0)
    ''' gives |-100|/14.142 ≈ 7.07. For coincident construction points this is 0/0, which is NaN.
    ''' </summary>
    Public Function DistanceToPoint(x As Double, y As Double) As Double
        Return System.Math.Abs(A * x + B * y + C) / _distanceDenominator
    End Function

    ''' <summary>
    ''' Gets the X coordinate that intersects the given Y coordinate.
    ''' If the line is horizontal, the X is undefined, and NaN is
    ''' returned.
    ''' </summary>
    ''' <param name="y">Y coordinate to get X for.</param>
    Public Function X(y As Double) As Double
        ' When A is zero, no X solves the equation for a given Y, or every X does.
        If A = 0.0 Then Return Double.NaN
        Return -(B * y + C) / A
    End Function

    ''' <summary>
    ''' Gets the Y coordinate that intersects the given
    ''' X coordinate.  If the line is vertical, the Y is undefined,
    ''' and NaN will be returned.
    ''' </summary>
    ''' <param name="x">x coordinate to get y for.</param>
    Public Function Y(x As Double) As Double
        If B = 0.0 Then Return Double.NaN
        Return -(A * x + C) / B
    End Function

    ''' <summary>
    ''' Truncates a line so it goes from left to right of the bounds, regardless
    ''' of the slope.
    ''' </summary>
    ''' <param name="segment">OUT: line segment return.</param>
    ''' <returns><c>true</c>, if a segment of the line was created.  If the function
    ''' returns false, the line has no points within the raster.</returns>
    Public Function CreateLineSegment(raster As RasterM, ByRef segment As SegmentM) As Boolean
        Return CreateLineSegment(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY, segment)
    End Function

    Public Function CreateLineSegment(extent As Extent, ByRef segment As SegmentM) As Boolean
        Return CreateLineSegment(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, segment)
    End Function

    ''' <summary>
    ''' A horizontal or vertical line is kept only if its constant coordinate lies within the
    ''' bounds, and it then spans the full box. Any other line is evaluated at both X bounds,
    ''' rejected if both ends fall above or both fall below the Y range, and otherwise has each end
    ''' pulled back along the line to the Y bound it overshoots. Example: the line y=x with X 0..5
    ''' and Y 0..2 first gives (0,0)-(5,5), then B becomes (X(2), 2) = (2,2).
    ''' </summary>
    Public Function CreateLineSegment(rMinX As Double, rMaxX As Double, rMinY As Double, rMaxY As Double, ByRef segment As SegmentM) As Boolean
        ' For a horizontal line MaxY returns -C/B, the line's constant Y.
        If IsHorizontal <> 0.0 Then
            If Utilities.Math.IsInRange(Me.MaxY, rMinY, rMaxY) Then
                segment.A.X = rMinX
                segment.A.Y = Me.MaxY
                segment.B.X = rMaxX
                segment.B.Y = Me.MaxY
                Return True
            Else
                Return False
            End If
        ElseIf IsVertical <> 0.0 Then
            ' For a vertical line MaxX returns -C/A, the line's constant X.
            If Utilities.Math.IsInRange(Me.MaxX, rMinX, rMaxX) Then
                segment.A.X = Me.MaxX
                segment.A.Y = rMinY
                segment.B.X = Me.MaxX
                segment.B.Y = rMaxY
                Return True
            Else
                Return False
            End If
        Else 'Neither is horizontal or vertical.
            segment.A.X = rMinX
            segment.A.Y = Y(rMinX)
            segment.B.X = rMaxX
            segment.B.Y = Y(rMaxX)

            'Resolve Y problems.
            If (segment.A.Y > rMaxY) AndAlso (segment.B.Y > rMaxY) Then
                Return False
            End If
            If (segment.A.Y < rMinY) AndAlso (segment.B.Y < rMinY) Then
                Return False
            End If
            ' Moving an end to the Y bound it crossed keeps it on the line, because X inverts the
            ' same equation.
            If (segment.A.Y < rMinY) Then
                segment.A.X = X(rMinY)
                segment.A.Y = rMinY
            ElseIf (segment.A.Y > rMaxY) Then
                segment.A.X = X(rMaxY)
                segment.A.Y = rMaxY
            End If
            If (segment.B.Y < rMinY) Then
                segment.B.X = X(rMinY)
                segment.B.Y = rMinY
            ElseIf (segment.B.Y > rMaxY) Then
                segment.B.X = X(rMaxY)
                segment.B.Y = rMaxY
            End If

            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Return "Line"
    End Function

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return ToString()
        End Get
    End Property

    ''' <summary>
    ''' Coefficients are compared exactly, so the same geometric line can compare unequal. Built
    ''' from (0,0)-(10,10) it is (-10, 10, 0); built from the reversed points it is (10, -10, 0);
    ''' built from (0,0)-(5,5) it is (-5, 5, 0).
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        Dim aLine As Line = TryCast(feature, Line)
        If aLine IsNot Nothing Then
            Return A = aLine.A AndAlso
                    B = aLine.B AndAlso
                    C = aLine.C
        End If
        Return False
    End Function

    ''' <summary>
    ''' Strict comparison: a point exactly nearDistance away is not counted.
    ''' </summary>
    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        Return DistanceToPoint(PointM) < nearDistance
    End Function

    Public Overrides Function Intersects(extent As Extent) As Boolean
        ' The clipped segment is discarded; only whether any part of the line falls inside the box
        ' matters.
        Return CreateLineSegment(extent, New SegmentM)
    End Function

    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Throw New NotImplementedException
    End Function


    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The X bounds are finite only for a vertical line, where both equal the line's X. Every other
    ''' line reports the full Double range, so the base MBROverlaps almost always succeeds for it.
    ''' </summary>
    Public Overrides ReadOnly Property MaxX As Double
        Get
            If Me.B = 0.0 Then Return -Me.C / Me.A
            Return Double.MaxValue
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            If Me.B = 0.0 Then Return -Me.C / Me.A
            Return Double.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Likewise, the Y bounds are finite only for a horizontal line, where both equal the line's Y.
    ''' </summary>
    Public Overrides ReadOnly Property MaxY As Double
        Get
            If Me.A = 0.0 Then Return -Me.C / Me.B
            Return Double.MaxValue
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            If Me.A = 0.0 Then Return -Me.C / Me.B
            Return Double.MinValue
        End Get
    End Property

    ''' <summary>
    ''' The Z and M ranges are returned directly because the inherited versions would call
    ''' GetZPerVertex or GetMPerVertex, which throw here.
    ''' </summary>
    Public Overrides ReadOnly Property MaxZ As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public Overrides ReadOnly Property MinZ As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public Overrides ReadOnly Property MaxM As Double
        Get
            Return Double.NaN
        End Get
    End Property

    Public Overrides ReadOnly Property MinM As Double
        Get
            Return Double.NaN
        End Get
    End Property

    ''' <summary>
    ''' Reports False because the bounds are not a finite box in general.
    ''' </summary>
    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property
    Private _UsesPointSymbol As Boolean = False

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return _UsesPen
        End Get
    End Property
    Private _UsesPen As Boolean = True

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property
    Private _UsesBrush As Boolean = False

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = False

    ''' <summary>
    ''' Counts the two defining points, even for a line built from coefficients.
    ''' </summary>
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _Count
        End Get
    End Property
    Private _Count As Integer = 2

    ''' <summary>
    ''' The cached denominator is hashed along with the coefficients, so lines that are scalar
    ''' multiples of each other hash differently.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As Hash)
        hash.Add(A, B, C, _distanceDenominator)
    End Sub

    Public Overrides Function GetMutableView() As IEditableFeature
        Throw New NotImplementedException
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overrides Function SetZAll(z As Double) As Feature
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Throw New NotImplementedException
    End Function
End Class
#End Region
