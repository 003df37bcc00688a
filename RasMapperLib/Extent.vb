''' <summary>
''' Bounding box of features and layers, with optional Z and M ranges. Constructors take the
''' bounds in max/min order (maxX, minX, maxY, minY). NaN bounds mean "not defined".
''' </summary>
Public Class Extent
    Inherits Feature

    ''' <summary>
    ''' The four XY bounds all start as NaN for an empty extent. IncludeXY takes a NaN _minX to mean
    ''' nothing has been included yet, and it copies the first bounds it is given instead of merging
    ''' them.
    ''' </summary>
    Private _maxX, _minX, _maxY, _minY As Double
    ''' <summary>
    ''' HasZ and HasM test only the minimum, so these pairs are set together by IncludeZM and by the
    ''' constructors that take Z and M.
    ''' </summary>
    Public MaxZ As Double = Double.NaN
    Public MinZ As Double = Double.NaN
    Public MaxM As Double = Double.NaN
    Public MinM As Double = Double.NaN

    ''' <summary>
    ''' A new instance is built on each read, so changing the public Z or M fields of one null
    ''' extent leaves every other one as it was.
    ''' </summary>
    Public Shared ReadOnly Property NullExtent As Extent
        Get
            Return New Extent(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        End Get
    End Property

    Public Shared ReadOnly Property Infinite As Extent
        Get
            ' CenterPointM and RatioAboutCenter give NaN here, because (+∞ + −∞) / 2 is NaN.
            ' IsValid still accepts this box, while IsNullOrInfinite reports it.
            Return New Extent(Double.PositiveInfinity, Double.NegativeInfinity, Double.PositiveInfinity, Double.NegativeInfinity)
        End Get
    End Property

    ''' <summary>
    ''' Large but finite, so widths and centres can still be computed.
    ''' </summary>
    Public Shared ReadOnly Property PracticallyInfinite As Extent
        Get
            ' Widths come out as 2E+30 and the centre as (0, 0), so centre-based methods such as
            ' EnforceMinDimensions still give finite results.
            Return New Extent(1.0E+30, -1.0E+30, 1.0E+30, -1.0E+30)
        End Get
    End Property

    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double)
        ' The arguments are stored as given and not checked. Passing a minimum before its maximum
        ' gives an inverted box, which IsValid rejects and whose DeltaX or DeltaY is negative.
        _maxX = maxX : _minX = minX : _maxY = maxY : _minY = minY
    End Sub

    Public Sub New(maxX As Double, minX As Double, maxY As Double, minY As Double, maxZ As Double, minZ As Double, maxM As Double, minM As Double)
        Me.New(maxX, minX, maxY, minY)
        ' Chains to the XY constructor first, then replaces the NaN Z and M defaults with the
        ' given values.
        Me.MaxZ = maxZ : Me.MinZ = minZ : Me.MaxM = maxM : Me.MinM = minM
    End Sub

    ''' <summary>
    ''' A box of half-sizes dx and dy around the point.
    ''' </summary>
    Public Sub New(center As PointM, dx As Double, dy As Double)
        ' Example: centre (10, 20) with dx 3 and dy 1 gives X 7 to 13 and Y 19 to 21. A negative
        ' half-size gives an inverted box.
        Me.New(center.X + dx, center.X - dx, center.Y + dy, center.Y - dy)
    End Sub

    Public Sub New(ext As IExtent)
        ' Wraps the single extent in an array, so it gets the same skipping and Z/M handling as a
        ' union. A Nothing argument yields a null extent.
        Me.New(New IExtent() {ext})
    End Sub

    ''' <summary>
    ''' Union of the given extents; undefined ones are skipped. Z and M come along from features
    ''' and extents that carry them.
    ''' </summary>
    Public Sub New(ParamArray exts As IExtent())
        ' Starting from all NaN lets the first defined extent be copied as it is. If no extent is
        ' defined, the result stays null.
        Me.New(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        If exts Is Nothing Then Return
        For Each e In exts
            If e Is Nothing OrElse Not e.MaxMinXYDefined Then Continue For
            IncludeXY(e.MaxX, e.MinX, e.MaxY, e.MinY)
            ' Z and M are taken only from Extent instances and from non-empty MultiPoints. Any
            ' other IExtent adds its XY bounds only.
            Dim ee = TryCast(e, Extent)
            If ee IsNot Nothing Then
                IncludeZM(ee.MaxZ, ee.MinZ, ee.MaxM, ee.MinM)
            Else
                Dim mp = TryCast(e, MultiPoint)
                If mp IsNot Nothing AndAlso mp.Count > 0 Then IncludeZM(mp.MaxZ, mp.MinZ, mp.MaxM, mp.MinM)
            End If
        Next
    End Sub

    Public Sub New(points As IEnumerable(Of PointM))
        Me.New(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        ' Each point is passed as both its own maximum and minimum. A point with NaN X or Y is
        ' skipped by IncludeXY, and an empty sequence leaves the extent null.
        For Each p In points
            IncludeXY(p.X, p.X, p.Y, p.Y)
            IncludeZM(p.Z, p.Z, p.M, p.M)
        Next
    End Sub

    Public Sub New(points As IEnumerable(Of Point2Double))
        Me.New(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        ' Plain XY points, so Z and M stay NaN and HasZ and HasM are False.
        For Each p In points
            IncludeXY(p.X, p.X, p.Y, p.Y)
        Next
    End Sub

    Private Sub IncludeXY(maxX As Double, minX As Double, maxY As Double, minY As Double)
        ' Only the minimums are tested for NaN. Each caller here passes either bounds already
        ' known to be defined or a point's coordinates twice.
        If Double.IsNaN(minX) OrElse Double.IsNaN(minY) Then Return
        If Double.IsNaN(_minX) Then
            _maxX = maxX : _minX = minX : _maxY = maxY : _minY = minY
        Else
            ' Widening step. Example: a box spanning X 0 to 5 that includes 3 to 8 becomes 0 to 8.
            _maxX = Math.Max(_maxX, maxX) : _minX = Math.Min(_minX, minX)
            _maxY = Math.Max(_maxY, maxY) : _minY = Math.Min(_minY, minY)
        End If
    End Sub

    Private Sub IncludeZM(maxZ As Double, minZ As Double, maxM As Double, minM As Double)
        ' Z and M are merged separately. The NaN checks are needed because Math.Max and Math.Min
        ' return NaN whenever either argument is NaN, so an unset bound is replaced outright
        ' instead of compared.
        If Not Double.IsNaN(minZ) Then
            Me.MaxZ = If(Double.IsNaN(Me.MaxZ), maxZ, Math.Max(Me.MaxZ, maxZ))
            Me.MinZ = If(Double.IsNaN(Me.MinZ), minZ, Math.Min(Me.MinZ, minZ))
        End If
        If Not Double.IsNaN(minM) Then
            Me.MaxM = If(Double.IsNaN(Me.MaxM), maxM, Math.Max(Me.MaxM, maxM))
            Me.MinM = If(Double.IsNaN(Me.MinM), minM, Math.Min(Me.MinM, minM))
        End If
    End Sub

    Public Overrides ReadOnly Property MaxX As Double
        Get
            Return _maxX
        End Get
    End Property
    Public Overrides ReadOnly Property MinX As Double
        Get
            Return _minX
        End Get
    End Property
    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return _maxY
        End Get
    End Property
    Public Overrides ReadOnly Property MinY As Double
        Get
            Return _minY
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            ' A single NaN bound makes the whole XY box undefined, and the union constructor then
            ' skips it.
            Return Not (Double.IsNaN(_maxX) OrElse Double.IsNaN(_minX) OrElse Double.IsNaN(_maxY) OrElse Double.IsNaN(_minY))
        End Get
    End Property

    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return Not Double.IsNaN(MinZ)
        End Get
    End Property
    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return Not Double.IsNaN(MinM)
        End Get
    End Property

    Public ReadOnly Property DeltaX As Double
        Get
            ' There is no absolute value, so an inverted box gives a negative size and an
            ' undefined one gives NaN.
            Return _maxX - _minX
        End Get
    End Property
    Public ReadOnly Property DeltaY As Double
        Get
            Return _maxY - _minY
        End Get
    End Property
    Public ReadOnly Property Width As Double
        Get
            Return DeltaX
        End Get
    End Property
    Public ReadOnly Property Height As Double
        Get
            Return DeltaY
        End Get
    End Property
    Public ReadOnly Property UpperLeft As PointM
        Get
            Return New PointM(_minX, _maxY)
        End Get
    End Property
    Public ReadOnly Property LowerLeft As PointM
        Get
            Return New PointM(_minX, _minY)
        End Get
    End Property

    ''' <summary>
    ''' Order written to files: MinX, MaxX, MinY, MaxY.
    ''' </summary>
    Public ReadOnly Property MinXMaxXMinYMaxY As Double()
        Get
            ' This is the reverse of the constructor's max/min order. The Double() constructor
            ' reads this order back.
            Return {_minX, _maxX, _minY, _maxY}
        End Get
    End Property

    Public Shared Function IsValid(ext As Extent) As Boolean
        ' A zero-size box, such as one from a single point, passes. Infinite is also valid because
        ' +∞ ≥ −∞.
        Return ext IsNot Nothing AndAlso ext.MaxMinXYDefined AndAlso ext._maxX >= ext._minX AndAlso ext._maxY >= ext._minY
    End Function

    Public Shared Function IsNullOrInfinite(ext As Extent) As Boolean
        ' Returns True for Nothing, for undefined bounds and for any infinite bound.
        ' PracticallyInfinite is finite, so it returns False.
        If ext Is Nothing OrElse Not ext.MaxMinXYDefined Then Return True
        Return Double.IsInfinity(ext._maxX) OrElse Double.IsInfinity(ext._minX) OrElse Double.IsInfinity(ext._maxY) OrElse Double.IsInfinity(ext._minY)
    End Function

    Public Shared Function Union(a As Extent, b As Extent) As Extent
        ' Either argument may be Nothing or undefined and is then skipped. Unlike UnionXY, Z and M
        ' are merged too.
        Return New Extent(New IExtent() {a, b})
    End Function

    ''' <summary>
    ''' XY union only; Z and M are dropped.
    ''' </summary>
    Public Function UnionXY(other As IExtent) As Extent
        ' Starts empty, so if this extent is undefined the result is the other extent alone.
        Dim u As New Extent(Double.NaN, Double.NaN, Double.NaN, Double.NaN)
        u.IncludeXY(_maxX, _minX, _maxY, _minY)
        If other IsNot Nothing AndAlso other.MaxMinXYDefined Then u.IncludeXY(other.MaxX, other.MinX, other.MaxY, other.MinY)
        Return u
    End Function

    Public Function Translate(dx As Double, dy As Double) As Extent
        ' Z and M are copied unchanged, since only X and Y move.
        Return New Extent(_maxX + dx, _minX + dx, _maxY + dy, _minY + dy, MaxZ, MinZ, MaxM, MinM)
    End Function

    Public Function Overlaps(other As IExtent) As Boolean
        ' Overlaps and Intersects(Extent) both defer to the inherited MBROverlaps test.
        Return MBROverlaps(other)
    End Function


    Public Function Contains(pt As PointM) As Boolean
        ' The edges count as inside. Any NaN bound makes a comparison False, so a null extent
        ' contains no point.
        Return pt.X >= _minX AndAlso pt.X <= _maxX AndAlso pt.Y >= _minY AndAlso pt.Y <= _maxY
    End Function

    Public Function Contains(other As IExtent) As Boolean
        ' The edges count, so a box contains itself. Nothing gives False.
        Return other IsNot Nothing AndAlso other.MinX >= _minX AndAlso other.MaxX <= _maxX AndAlso other.MinY >= _minY AndAlso other.MaxY <= _maxY
    End Function

    ''' <summary>
    ''' Grows the box about its centre so that it is at least width by height.
    ''' </summary>
    Public Function EnforceMinDimensions(width As Double, height As Double) As Extent
        ' Never shrinks. Example: X 0 to 2, Y 0 to 10 with a minimum of 4 by 4 gives centre (1, 5)
        ' and half-sizes 2 and 5, so X becomes −1 to 3 and Y stays 0 to 10.
        Dim cx = (_maxX + _minX) / 2, cy = (_maxY + _minY) / 2
        Dim hw = Math.Max(DeltaX, width) / 2, hh = Math.Max(DeltaY, height) / 2
        Return New Extent(cx + hw, cx - hw, cy + hh, cy - hh, MaxZ, MinZ, MaxM, MinM)
    End Function

    ''' <summary>
    ''' Grows the shorter side about the centre until short/long is at least ratio.
    ''' </summary>
    Public Function EnforceMinDXDYRatio(ratio As Double) As Extent
        Dim dx = DeltaX, dy = DeltaY
        ' The second test uses the dx just raised. Example: ratio 0.5 with dx 2 and dy 10 raises
        ' dx to 5; since 10 is not below 2.5, dy stays, and the result is 5 by 10.
        If dx < dy * ratio Then dx = dy * ratio
        If dy < dx * ratio Then dy = dx * ratio
        Return EnforceMinDimensions(dx, dy)
    End Function


    Public ReadOnly Property Left As Double
        Get
            Return _minX
        End Get
    End Property
    Public ReadOnly Property Right As Double
        Get
            Return _maxX
        End Get
    End Property
    Public ReadOnly Property Top As Double
        Get
            Return _maxY
        End Get
    End Property
    Public ReadOnly Property Bottom As Double
        Get
            Return _minY
        End Get
    End Property
    Public ReadOnly Property UpperRight As PointM
        Get
            Return New PointM(_maxX, _maxY)
        End Get
    End Property
    Public ReadOnly Property LowerRight As PointM
        Get
            Return New PointM(_maxX, _minY)
        End Get
    End Property
    Public ReadOnly Property UpperMidside As PointM
        Get
            Return New PointM((_minX + _maxX) / 2, _maxY)
        End Get
    End Property
    Public ReadOnly Property LowerMidside As PointM
        Get
            Return New PointM((_minX + _maxX) / 2, _minY)
        End Get
    End Property
    Public ReadOnly Property LeftMidside As PointM
        Get
            Return New PointM(_minX, (_minY + _maxY) / 2)
        End Get
    End Property
    Public ReadOnly Property RightMidside As PointM
        Get
            Return New PointM(_maxX, (_minY + _maxY) / 2)
        End Get
    End Property
    Public ReadOnly Property CenterPointM As PointM
        Get
            Return New PointM((_minX + _maxX) / 2, (_minY + _maxY) / 2)
        End Get
    End Property

    ''' <summary>
    ''' The centre as a point feature.
    ''' </summary>
    Public ReadOnly Property CenterPoint As Point
        Get
            Return New Point(CenterPointM)
        End Get
    End Property

    ''' <summary>
    ''' Length of the diagonal.
    ''' </summary>
    Public ReadOnly Property DeltaXY As Double
        Get
            ' Diagonal by Pythagoras. Example: a 3 by 4 box gives 5.
            Return Math.Sqrt(DeltaX * DeltaX + DeltaY * DeltaY)
        End Get
    End Property

    Public ReadOnly Property MaxDeltaXY As Double
        Get
            Return Math.Max(DeltaX, DeltaY)
        End Get
    End Property

    Public Function IsFinite() As Boolean
        ' True only when all four bounds are defined and finite.
        Return MaxMinXYDefined AndAlso Not IsNullOrInfinite(Me)
    End Function

    ''' <summary>
    ''' Grown by delta on every side.
    ''' </summary>
    Public Function Extend(delta As Double) As Extent
        ' A negative delta shrinks the box. Shrinking past the half-size inverts the box, which
        ' IsValid then rejects.
        Return New Extent(_maxX + delta, _minX - delta, _maxY + delta, _minY - delta, MaxZ, MinZ, MaxM, MinM)
    End Function

    ''' <summary>
    ''' Grown by its own amount on each side.
    ''' </summary>
    Public Function Extend(left As Double, right As Double, top As Double, bottom As Double) As Extent
        ' The left and bottom amounts move the minimums outward, and the right and top amounts
        ' move the maximums.
        Return New Extent(_maxX + right, _minX - left, _maxY + top, _minY - bottom, MaxZ, MinZ, MaxM, MinM)
    End Function

    ''' <summary>
    ''' Scaled by the ratio about its centre.
    ''' </summary>
    Public Function RatioAboutCenter(ratio As Double) As Extent
        Dim c = CenterPointM
        ' Example: ratio 2 on X 0 to 4 gives a centre of 2 and a half-width of 4, so X becomes −2
        ' to 6. A ratio below 1 shrinks the box.
        Dim hw = DeltaX * ratio / 2, hh = DeltaY * ratio / 2
        Return New Extent(c.X + hw, c.X - hw, c.Y + hh, c.Y - hh, MaxZ, MinZ, MaxM, MinM)
    End Function

    Public Function Ratio(value As Double) As Extent
        Return RatioAboutCenter(value)
    End Function

    Public Function ToPolygon() As Polygon
        ' Corners run counter-clockwise from the lower left, and the first point is not repeated
        ' at the end.
        Return New Polygon(New PointMs From {New PointM(_minX, _minY), New PointM(_maxX, _minY), New PointM(_maxX, _maxY), New PointM(_minX, _maxY)})
    End Function

    ''' <summary>
    ''' Distance from the box to the point; 0 inside.
    ''' </summary>
    Public Function DistanceTo(pt As PointM) As Double
        ' Per axis this is the gap beyond the nearer edge, or 0 inside. Example: box 0 to 10 by 0
        ' to 10 and point (13, 14) give dx 3, dy 4 and distance 5.
        Dim dx = Math.Max(0, Math.Max(_minX - pt.X, pt.X - _maxX))
        Dim dy = Math.Max(0, Math.Max(_minY - pt.Y, pt.Y - _maxY))
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Public Overrides Function Intersects(extent As Extent) As Boolean
        Return MBROverlaps(extent)
    End Function

    ''' <summary>
    ''' The overlap of the two boxes (XY only); NullExtent when they do not overlap.
    ''' </summary>
    Public Function IntersectionXY(other As IExtent) As Extent
        ' Otherwise the result takes the inner bound on each side. Example: X 0 to 5 and X 3 to 8
        ' overlap in 3 to 5. Z and M are not carried over.
        If Not MBROverlaps(other) Then Return NullExtent
        Return New Extent(Math.Min(_maxX, other.MaxX), Math.Max(_minX, other.MinX), Math.Min(_maxY, other.MaxY), Math.Max(_minY, other.MinY))
    End Function

    ''' <summary>
    ''' Contains the point, allowing it to lie up to tolerance outside.
    ''' </summary>
    Public Function RoughlyContains(pt As PointM, tolerance As Double) As Boolean
        ' With a tolerance of 0 this matches Contains for finite bounds, edges included.
        Return DistanceTo(pt) <= tolerance
    End Function


#Region "Feature"
    ''' <summary>
    ''' The four corners.
    ''' </summary>
    Public Overrides ReadOnly Property Count As Integer
        Get
            ' This is fixed at 4 whether or not the bounds are defined.
            Return 4
        End Get
    End Property

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return ToString()
        End Get
    End Property

    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Return CenterPointM
    End Function

    Public Overrides Function EqualXY(feature As Feature) As Boolean
        Dim e = TryCast(feature, Extent)
        ' Exact floating-point equality on XY only; Z and M are ignored. A feature that is not an
        ' Extent gives False.
        Return e IsNot Nothing AndAlso e._minX = _minX AndAlso e._maxX = _maxX AndAlso e._minY = _minY AndAlso e._maxY = _maxY
    End Function

    Public Overrides Function Intersects(pt As PointM, nearDistance As Double) As Boolean
        ' Any point inside the box, or within nearDistance of it, counts as a hit.
        Return DistanceTo(pt) <= nearDistance
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return New List(Of PlotOption)
    End Function

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        ' The box holds only a range, so every corner reports the minimum.
        Return {MinZ, MinZ, MinZ, MinZ}
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return {MinM, MinM, MinM, MinM}
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        ' Keeps the list's range. Max and Min throw on an empty list.
        Return New Extent(_maxX, _minX, _maxY, _minY, zs.Max(), zs.Min(), MaxM, MinM)
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Return New Extent(_maxX, _minX, _maxY, _minY, MaxZ, MinZ, ms.Max(), ms.Min())
    End Function

    Public Overrides Function SetZAll(z As Double) As Feature
        Return New Extent(_maxX, _minX, _maxY, _minY, z, z, MaxM, MinM)
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Return New Extent(_maxX, _minX, _maxY, _minY, MaxZ, MinZ, m, m)
    End Function

    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        ' The order is fixed, so reordering these values changes every hash.
        hash.Add(_minX, _maxX, _minY, _maxY, MinZ, MaxZ, MinM, MaxM)
    End Sub

    ''' <summary>
    ''' A box is not edited point by point.
    ''' </summary>
    Public Overrides Function GetMutableView() As IEditableFeature
        ' Nothing tells callers there is no per-vertex editing for this feature.
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Four values in the order MinXMaxXMinYMaxY writes them.
    ''' </summary>
    Public Sub New(minXMaxXMinYMaxY As Double())
        ' Index 1 is MaxX, 0 is MinX, 3 is MaxY and 2 is MinY, so at least four elements are
        ' needed.
        Me.New(minXMaxXMinYMaxY(1), minXMaxXMinYMaxY(0), minXMaxXMinYMaxY(3), minXMaxXMinYMaxY(2))
    End Sub

    Public Function Translate(offset As PointM) As Extent
        ' Only the offset's X and Y are used.
        Return Translate(offset.X, offset.Y)
    End Function

    ''' <summary>
    ''' Writes the bounds as MinX, MaxX, MinY and MaxY attributes of the node.
    ''' </summary>
    Public Sub XMLSave(doc As XmlDocument, node As XmlNode)
        ' DirectCast throws if the node is not an element.
        Dim el = DirectCast(node, XmlElement)
        ' The round-trip format with invariant culture lets XMLLoad read back the same value
        ' whatever the machine's locale.
        el.SetAttribute("MinX", _minX.ToString("R", Globalization.CultureInfo.InvariantCulture))
        el.SetAttribute("MaxX", _maxX.ToString("R", Globalization.CultureInfo.InvariantCulture))
        el.SetAttribute("MinY", _minY.ToString("R", Globalization.CultureInfo.InvariantCulture))
        el.SetAttribute("MaxY", _maxY.ToString("R", Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' The extent an XMLSave node holds; NullExtent when the bounds are missing.
    ''' </summary>
    Public Shared Function XMLLoad(node As XmlNode) As Extent
        ' The attributes are passed in the constructor's max/min order, not the file's min/max
        ' order.
        Return New Extent(Utilities.XML.DoubleAttribute(node, "MaxX"), Utilities.XML.DoubleAttribute(node, "MinX"),
                          Utilities.XML.DoubleAttribute(node, "MaxY"), Utilities.XML.DoubleAttribute(node, "MinY"))
    End Function

    Public Overrides Function ToString() As String
        ' Numbers use the current culture, so this text is for display, not for reading back.
        Return $"X {_minX} to {_maxX}, Y {_minY} to {_maxY}"
    End Function

End Class
