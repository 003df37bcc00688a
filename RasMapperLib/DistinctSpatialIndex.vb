' Indexes integer values, such as point or segment positions, into grid bins over an extent, and
' answers box queries with each value listed once. Values go in through the Add methods. A query
' maps its box to a cell range and scans those cells' bins. A per-thread bit array marks values
' already seen, so concurrent queries share no state. An index built by CreateSegmentIndex also
' keeps its segments, so IntersectMulti can filter box candidates by exact intersection.
Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)>
Public Class DistinctSpatialIndex
    Inherits SpatialIndex(Of Integer)

    ''' <summary>
    ''' The bin count is capped by maxBinCount, and the bit array has knownMaxValue bits, so every
    ''' stored value must lie in 0 to knownMaxValue - 1 or a query reaching it fails in
    ''' BitArray.Get.
    ''' </summary>
    Public Sub New(ext As IExtent, knownMaxValue As Integer, Optional maxBinCount As Integer = 4096)
        MyBase.New(ext, Math.Min(maxBinCount, SpatialIndex.ReasonableBinCount(knownMaxValue)))
        _knownMaxValue = knownMaxValue
        ' ThreadLocal gives each thread its own mask, created on that thread's first query.
        _bitmasks = New ThreadLocal(Of BitArray)(Function() New BitArray(_knownMaxValue))
    End Sub

    ''' <summary>
    ''' A placeholder index with a one-bit mask, so only the value 0 can be stored and queried.
    ''' </summary>
    Public Shared Function DefaultSpatialIndex() As DistinctSpatialIndex
        Return New DistinctSpatialIndex(New Extent(1, 0, 1, 0), 1)
    End Function

    Public Sub AddRange(points As IPoints)
        For i = 0 To points.PointMCount - 1
            Add(points.PointM(i), i)
        Next
    End Sub

    ''' <summary>
    ''' Points outside the grid are skipped, while each added point still stores its position in the
    ''' full point list.
    ''' </summary>
    Public Sub AddRangeInBounds(points As IPoints)
        For i = 0 To points.PointMCount - 1
            If _raster.Contains(points.PointM(i)) Then
                Add(points.PointM(i), i)
            End If
        Next
    End Sub

    Public Function GetDistinctElements(ext As Extent) As List(Of Integer)
        Return GetDistinctElements(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
    End Function

    Public Function GetDistinctElements(minX As Double, maxX As Double, minY As Double, maxY As Double) As List(Of Integer)
        Dim segmentList As New List(Of Integer)
        ' A box entirely outside the grid returns an empty list without touching the bins.
        If Not _raster.Overlaps(minX, maxX, minY, maxY) Then Return segmentList

        Dim range = _raster.RowColRange(minX, maxX, minY, maxY, True)

        AddRange(range, segmentList)
        Return segmentList
    End Function

    Private Sub AddRange(ByVal range As RowColRangeM, segmentList As List(Of Integer))
        Dim bitmask As BitArray = _bitmasks.Value
        ' The mask is reused across calls, so it must be cleared here; otherwise values found by
        ' an earlier query on this thread would be dropped.
        bitmask.SetAll(False)

        For r = range.MinRow To range.MaxRow
            For c = range.MinCol To range.MaxCol
                Dim idx = _raster.CellIndex(r, c)
                Dim bin = Bins(idx)
                For i = 0 To bin.Count - 1
                    Dim segmentIndex = bin(i)
                    ' A value stored in several cells of the range is listed once, in the order
                    ' first met scanning rows then columns; e.g. value 7 in the bins of cells
                    ' (0,0) and (0,1) appears once, at its (0,0) position.
                    If Not bitmask.Get(segmentIndex) Then
                        bitmask.Set(segmentIndex, True)
                        segmentList.Add(segmentIndex)
                    End If
                Next
            Next
        Next
    End Sub

    Public Shared Function CreateSegmentIndex(poly As Polygon) As DistinctSpatialIndex
        ' The polygon is the extent and its segment count the mask size, so every segment index
        ' fits the mask.
        Dim sidx As New DistinctSpatialIndex(poly, poly.SegmentCount)
        For i = 0 To poly.SegmentCount - 1
            sidx.Add(poly.Segment(i), i)
        Next
        sidx._segments = poly
        Return sidx
    End Function

    ''' <summary>
    ''' The indexes of the stored segments that the segment crosses or touches. Only an index made by
    ''' CreateSegmentIndex knows its segments; any other returns every element in the segment's box.
    ''' </summary>
    Public Function IntersectMulti(seg As SegmentM) As List(Of Integer)
        Dim candidates = GetDistinctElements(seg.MinX, seg.MaxX, seg.MinY, seg.MaxY)
        If _segments Is Nothing Then Return candidates
        ' Box overlap only finds candidates; each one is checked against its stored segment with
        ' Intersects.
        Return candidates.Where(Function(i) _segments.Segment(i).Intersects(seg)).ToList
    End Function

    Private _segments As ISegments
    Private _knownMaxValue As Integer = -1
    Private _isComplete As Boolean = False
    Private _bitmasks As ThreadLocal(Of BitArray)
End Class
