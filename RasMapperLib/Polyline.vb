' Holds a line of one or more parts over a single shared point buffer and answers measurement,
' search and construction queries on it. Parts are kept as ascending start indexes into the point
' buffer. From these a map from global segment index to first point index is built, so no segment
' crosses from one part into the next. Length and centroid are cached and cleared when point data
' changes, while the segment-to-part table and the self-intersection list are built on first use.
' Operations such as SetZ, Reverse or Remove return new polylines and leave this one unchanged.
' Distance queries convert between stations along the line and PointOnPolyline positions, each
' made of a segment index and a fraction.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Utility.Extensions
Imports Utility.Systems

Public Class Polyline
    Inherits MultiPoint
    Implements ISegments

    ''' <summary>
    ''' Plot option names that GetAvailablePlotOptions offers, each off by default.
    ''' </summary>
    Public Const sDirectionalArrows As String = "Directional Arrows"
    Public Const sDrawStationingTicks As String = "Stationing Tick Marks"
    Public Const sDrawPoints As String = "Draw Points"
    Public Const sLabelPoints As String = "Label Points"
    Public Const sLabelSegments As String = "Label Segment Indexes"

    ''' <summary>
    ''' A single shared instance with no points. NullPolyline hands back this same object on every
    ''' call, so every caller holding it holds the same polyline.
    ''' </summary>
    Private Shared _nullPolyline As New Polyline(New PointMs)

    ''' <summary>
    ''' A segment read as a two-point polyline.
    ''' </summary>
    Public Shared Widening Operator CType(seg As SegmentM) As Polyline
        ' The result is a one-part, one-segment polyline whose points are the segment's A and B
        ' endpoints in that order.
        Return FromBuffers(New PointM() {seg.A, seg.B})
    End Operator

    Public Shared Function NullPolyline() As Polyline
        Return _nullPolyline
    End Function

    ''' <summary>
    ''' Holds the first point index of each part, in ascending order. Nothing means the whole buffer
    ''' is one part, and every part query falls back to using all points.
    ''' </summary>
    Protected _partStartIndex As IList(Of Integer) = Nothing
    Private _segmentCount As Integer
    ''' <summary>
    ''' Maps each global segment index to the point index of its A end, skipping the gap between
    ''' parts. With 7 points and part starts {0,4}, this is {0,1,2,4,5}. SegmentCount and Segment
    ''' read this map when it is set.
    ''' </summary>
    Private _segmentPointAIndex As Integer() = Nothing
    ''' <summary>
    ''' NaN marks the length as not yet computed. The Length property fills it, and ResetLength puts
    ''' NaN back.
    ''' </summary>
    Private _length As Double = Double.NaN
    Private _centroid As Point = Nothing
    ''' <summary>
    ''' Holds the global index of the first segment of each part. It is built by
    ''' EnsureSegmentPartStarts only when parts exist, and GetPartialSegmentIndex searches it.
    ''' </summary>
    Private _partFirstSegmentIndex As Integer()

    ''' <summary>
    ''' Cached result of GetAllSelfIntersections. Once set, it is returned as is on later calls.
    ''' </summary>
    Private _selfIntersections As List(Of PointIntersect)

    ''' <summary>
    ''' A polyline draws with a pen only. The four Uses* properties report these fixed flags.
    ''' </summary>
    Private _UsesPointSymbol As Boolean = False
    Private _UsesPen As Boolean = True
    Private _UsesBrush As Boolean = False
    Private _UsesSurfaceFill As Boolean = False

    Private Const MajorMinorTickRatio As Integer = 5

    Public Overrides ReadOnly Property UsingQuadTree As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns False for a Nothing reference instead of throwing, and otherwise defers to the
    ''' overridable IsValid.
    ''' </summary>
    Public Shared Function IsValidPolyline(pline As Polyline) As Boolean
        If pline Is Nothing Then
            Return False
        Else
            Return pline.IsValid()
        End If
    End Function

    Public Overridable Function IsValid() As Boolean
        ' Validity here is only a point count of at least two, taken over the whole buffer and not
        ' per part.
        If Count < 2 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Walks the raw buffer, so a pair of equal points on each side of a part boundary is also
    ''' reported. On success, dupIdx receives the index of the second point of the first equal pair
    ''' found. Otherwise dupIdx keeps its value.
    ''' </summary>
    Public Overridable Function HasConsecutiveIdenticalPoints(Optional ByRef dupIdx As Integer = -1) As Boolean
        If Not IsValid() Then Return False
        For i As Integer = 1 To Count - 1
            Dim prevPoint As PointM = [PointM](i - 1)
            Dim thisPoint As PointM = [PointM](i)
            If prevPoint.EqualXY(thisPoint) Then
                dupIdx = i
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same scan as HasConsecutiveIdenticalPoints, but a pair counts when its points are closer
    ''' than tol rather than equal in X and Y. No index is reported.
    ''' </summary>
    Public Overridable Function HasConsecutiveNearybyPoints(Optional tol As Double = 0.00001) As Boolean
        If Not IsValid() Then Return False
        For i As Integer = 1 To Count - 1
            Dim prevPoint As PointM = [PointM](i - 1)
            Dim thisPoint As PointM = [PointM](i)
            If prevPoint.DistanceTo(thisPoint) < tol Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Leaves every field at its default, which lets derived types build their own buffers.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Creates a single-part polyline. With no part table, segments run from point i to point i+1.
    ''' </summary>
    Public Sub New(pointMs As PointMs)
        MyBase.New(pointMs)
    End Sub

    Public Sub New(pointMs As PointMs, partStartIndex As IList(Of Integer))
        MyBase.New(pointMs)
        ' A Nothing list and an empty list both give a single part. Otherwise the list is copied
        ' to an array before it is stored.
        If partStartIndex Is Nothing Then
            InitializePartStarts(Nothing)
        Else
            InitializePartStarts(partStartIndex.ToArray)
        End If
    End Sub

    Public Sub New(pointMs As PointMs, partStartIndex As Integer())
        MyBase.New(pointMs)
        InitializePartStarts(partStartIndex)
    End Sub

    ''' <summary>
    ''' Builds from a plain point list as one part. The point buffer is replaced first, so Count
    ''' already reflects the new points when the segment count is set.
    ''' </summary>
    Public Shared Function FromBuffers(points As IList(Of PointM)) As Polyline
        Dim result As New Polyline(New PointMs)
        result.OverrideBuffersAndReinitialize(points)
        result._segmentCount = result.Count - 1
        Return result
    End Function

    ''' <summary>
    ''' Returns a new list each call, so changing it does not alter this polyline's parts. Returns
    ''' Nothing for a single-part line.
    ''' </summary>
    Public Function PartStartArrayToList() As List(Of Integer)
        If _partStartIndex Is Nothing Then Return Nothing
        Return _partStartIndex.ToList
    End Function

    ''' <summary>
    ''' Returns a new array copy, or Nothing when the line has no part table.
    ''' </summary>
    Public Function PartStartArray() As Integer()
        If _partStartIndex Is Nothing Then Return Nothing
        Return _partStartIndex.ToArray
    End Function

    ''' <summary>
    ''' Stores a private copy of the starts, so later changes to the caller's array have no effect
    ''' here. It then builds the segment map. An empty or Nothing array gives one part with Count -
    ''' 1 segments.
    ''' </summary>
    Private Sub InitializePartStarts(partStartIndex As Integer())
        If partStartIndex.IsNullOrEmpty() Then
            _segmentCount = Count - 1
        Else
            Dim partStartIndexCopy(partStartIndex.Count - 1) As Integer
            Array.Copy(partStartIndex, partStartIndexCopy, partStartIndex.Count)
            _partStartIndex = partStartIndexCopy
            InitializeSegmentFirstIndexes()
        End If
    End Sub

    ''' <summary>
    ''' Unlike InitializePartStarts, this keeps the caller's list reference itself. Anything the
    ''' caller later does to that list shows up in this polyline's parts.
    ''' </summary>
    Private Sub InitializePartStartsReuseBuff(partStartIndex As IList(Of Integer))
        If partStartIndex.IsNullOrEmpty() Then
            _segmentCount = Count - 1
        Else
            _partStartIndex = partStartIndex
            InitializeSegmentFirstIndexes()
        End If
    End Sub

    ''' <summary>
    ''' Each part of n points has n - 1 segments, so the total starts as Count minus the number of
    ''' parts. A part with no points would subtract one it does not own, so one is added back for
    ''' each such part. A part with one point adds no entries because its inner loop runs from 0 to
    ''' -1. The count is clamped at zero, and ReDim to -1 then gives an empty map.
    ''' </summary>
    Private Sub InitializeSegmentFirstIndexes()
        If _partStartIndex.IsNullOrEmpty() Then Throw New Exception("Initialize PartStartIndex first.")
        _segmentCount = Count - _partStartIndex.Count
        For i As Integer = 0 To _partStartIndex.Count - 1
            Dim partCount As Integer = PointCountInPart(i)
            If partCount = 0 Then
                _segmentCount += 1
                If SharedData.IsTestingUtility Then
                End If
            End If
        Next
        If _segmentCount < 0 Then
            _segmentCount = 0
        End If
        ReDim _segmentPointAIndex(_segmentCount - 1)
        Dim segmentIndex As Integer = 0
        For partIndex As Integer = 0 To _partStartIndex.Count - 1
            Dim pointIndex As Integer = _partStartIndex(partIndex)
            For partSegment As Integer = 0 To PointCountInPart(partIndex) - 2
                _segmentPointAIndex(segmentIndex) = pointIndex + partSegment
                segmentIndex += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears the cached centroid and length, since both depend on point positions. The next query
    ''' recomputes them.
    ''' </summary>
    Protected Overrides Sub PointDataChanged()
        MyBase.PointDataChanged()
        _centroid = Nothing
        ResetLength()
    End Sub

    ''' <summary>
    ''' Reuses the caller's part list rather than copying it; see InitializePartStartsReuseBuff.
    ''' </summary>
    Public Shared Function FromBuffers(points As IList(Of PointM), partStartIndex As IList(Of Integer)) As Polyline
        Dim result As New Polyline(New PointMs)
        result.OverrideBuffersAndReinitialize(points, partStartIndex)
        Return result
    End Function

    ''' <summary>
    ''' The base buffers are swapped first, because the segment map built next reads Count from the
    ''' new points.
    ''' </summary>
    Protected Overloads Sub OverrideBuffersAndReinitialize(points As IList(Of PointM), partStartIndexes As IList(Of Integer))
        OverrideBuffersAndReinitialize(points)
        InitializePartStartsReuseBuff(partStartIndexes)
    End Sub

    ''' <summary>
    ''' Writes X and Y pairs interleaved into one array, so Z, M and part starts are not written. A
    ''' line read back with the Stream function is always one part of 2D points.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        Dim pointBuff As Double() = New Double(_pointM.Count * 2 - 1) {}
        For i As Integer = 0 To _pointM.Count - 1
            pointBuff(i * 2) = _pointM(i).X
            pointBuff(i * 2 + 1) = _pointM(i).Y
        Next
        Pipe.WriteArray(bw, pointBuff)
    End Sub

    Public Shared Function Stream(br As BinaryReader) As Polyline
        Dim pointBuff As Double() = Pipe.ReadArray(Of Double)(br)
        ' An empty array reads back as Nothing rather than as an empty polyline.
        If pointBuff.Count = 0 Then Return Nothing
        Dim pointMs(CInt(pointBuff.Count / 2) - 1) As PointM
        For i As Integer = 0 To pointMs.Count - 1
            pointMs(i) = New PointM(pointBuff(i * 2), pointBuff(i * 2 + 1))
        Next
        Return New Polyline(New PointMs(pointMs))
    End Function

    ''' <summary>
    ''' Fills the caller's buffers with this line's points plus the new point at insertIndex. Part
    ''' starts greater than insertIndex move up by one. A start equal to insertIndex stays put, so
    ''' with starts {0,4} and insertIndex 4, the new point becomes the first point of the second
    ''' part.
    ''' </summary>
    Protected Overloads Sub Insert(point As PointM, insertIndex As Integer,
                                   newPointMs As PointMs,
                                   newPartStarts As List(Of Integer))
        For i As Integer = 0 To insertIndex - 1
            newPointMs.Add(_pointM(i))
        Next
        newPointMs.Add(point)
        For i As Integer = insertIndex To Count - 1
            newPointMs.Add(_pointM(i))
        Next
        If _partStartIndex IsNot Nothing Then
            For partIndex As Integer = 0 To _partStartIndex.Count - 1
                If _partStartIndex(partIndex) > insertIndex Then
                    newPartStarts.Add(_partStartIndex(partIndex) + 1)
                Else
                    newPartStarts.Add(_partStartIndex(partIndex))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A part with two or fewer points is dropped whole instead of losing one point. A result of
    ''' two or fewer points gives Nothing. For example, removing a point from a 3-point single-part
    ''' line leaves 2 points, so the result is Nothing.
    ''' </summary>
    Public Overloads Function Remove(removeIndex As Integer) As Polyline
        Dim newPointMs As New PointMs
        Dim newPartStarts As New List(Of Integer)
        Remove(removeIndex, newPointMs, newPartStarts, 2)
        If newPointMs.Count > 2 Then
            Return New Polyline(newPointMs, newPartStarts.ToArray)
        Else
            Return Nothing
        End If
    End Function

    Protected Overloads Sub Remove(removeIndex As Integer,
                                   newPointMs As PointMs,
                                   newPartStarts As List(Of Integer),
                                   minPointsPerPart As Integer)
        ' Each part is rebuilt in order with its new start recorded before its points are added.
        ' Only the part holding removeIndex can lose a point or disappear, so the other parts keep
        ' their relative order.
        Dim partIndexToRemoveFrom As Integer = GetPartIndex(removeIndex)
        For partIndex As Integer = 0 To PartsCount - 1
            If partIndex = partIndexToRemoveFrom Then
                If PointCountInPart(partIndex) > minPointsPerPart Then
                    newPartStarts.Add(newPointMs.Count)
                    For pointIndex As Integer = PartStartIndex(partIndex) To PartEndIndex(partIndex)
                        If removeIndex <> pointIndex Then newPointMs.Add(_pointM(pointIndex))
                    Next
                End If
            Else
                newPartStarts.Add(newPointMs.Count)
                For pointIndex As Integer = PartStartIndex(partIndex) To PartEndIndex(partIndex)
                    newPointMs.Add(_pointM(pointIndex))
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' The part starts pass through the IList constructor, which copies them, so the clone's part
    ''' table is separate from this one's.
    ''' </summary>
    Public Function Clone() As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    ''' <summary>
    ''' The result is built from the whole point buffer as one part, so the part structure is not
    ''' carried over.
    ''' </summary>
    Public Function DiscretizeLine(spacing As Single) As Polyline
        Return New Polyline(New PointMs(_pointM).DiscretizeLine(spacing, 0))
    End Function

    ''' <summary>
    ''' Same as GetOffsetPolygon except that filtering is turned off in the offset computation.
    ''' </summary>
    Public Function GetOffsetPolygonZ(width As Single,
                                      Optional ByRef leftOffset As PointMs = Nothing,
                                      Optional ByRef rightOffset As PointMs = Nothing) As Polygon
        Return GetOffsetPolygonInternal(width, leftOffset, rightOffset, False)
    End Function

    Public Function GetOffsetPolygon(width As Single,
                                     Optional ByRef leftOffset As PointMs = Nothing,
                                     Optional ByRef rightOffset As PointMs = Nothing) As Polygon

        Return GetOffsetPolygonInternal(width, leftOffset, rightOffset, True)
    End Function

    ''' <summary>
    ''' The ByRef buffers are created when Nothing and cleared when given, so a caller can reuse
    ''' them and read both offset lines afterwards. The ring is the left offset from start to end
    ''' followed by the right offset from end to start, so it goes down one side and back up the
    ''' other.
    ''' </summary>
    Private Function GetOffsetPolygonInternal(width As Single,
                                     ByRef leftOffset As PointMs,
                                     ByRef rightOffset As PointMs,
                                     useFiltering As Boolean) As Polygon
        Dim streamFac As New OffsetStreamLinesFactory
        If leftOffset Is Nothing Then
            leftOffset = New PointMs
        Else
            leftOffset.Clear()
        End If
        If rightOffset Is Nothing Then
            rightOffset = New PointMs
        Else
            rightOffset.Clear()
        End If
        OffsetStreamLinesFactory.ComputeSimpleOffset(width, CopyPoints, leftOffset, rightOffset, useFiltering, 0.95)
        Dim fullPointMs As New PointMs(leftOffset.Count + rightOffset.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            fullPointMs.Add(leftOffset(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            fullPointMs.Add(rightOffset(i))
        Next
        Return New Polygon(fullPointMs)
    End Function

    ''' <summary>
    ''' Builds the same kind of ring, but with separate left and right distances and no filtering.
    ''' </summary>
    Public Function GetOffsetPolygon(distLeft As Single, distRight As Single,
                                     Optional ByRef leftOffset As PointMs = Nothing,
                                     Optional ByRef rightOffset As PointMs = Nothing) As Polygon
        Dim streamFac As New OffsetStreamLinesFactory
        If leftOffset Is Nothing Then
            leftOffset = New PointMs
        Else
            leftOffset.Clear()
        End If
        If rightOffset Is Nothing Then
            rightOffset = New PointMs
        Else
            rightOffset.Clear()
        End If
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight,
                                                          CopyPoints, leftOffset,
                                                          rightOffset, False)
        Dim fullPointMs As New PointMs(leftOffset.Count + rightOffset.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            fullPointMs.Add(leftOffset(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            fullPointMs.Add(rightOffset(i))
        Next
        Return New Polygon(fullPointMs)
    End Function

    ''' <summary>
    ''' Produces two strips that touch along the line itself. The left polygon is the left offset
    ''' forward and then the line backward. The right polygon is the line forward and then the right
    ''' offset backward, so each ring closes without crossing itself at the shared edge.
    ''' </summary>
    Public Sub GetOffsetPolygons(distLeft As Single, distRight As Single,
                                 ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim streamFac As New OffsetStreamLinesFactory
        Dim leftOffset As New PointMs
        Dim rightOffset As New PointMs
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight,
                                                          CopyPoints, leftOffset,
                                                          rightOffset, False)

        Dim fullPointMs As New PointMs(leftOffset.Count + Count)
        For i As Integer = 0 To leftOffset.Count - 1
            fullPointMs.Add(leftOffset(i))
        Next
        For i As Integer = Count - 1 To 0 Step -1
            fullPointMs.Add([PointM](i))
        Next
        leftPolygon = New Polygon(fullPointMs)

        fullPointMs = New PointMs(rightOffset.Count + Count)
        For i As Integer = 0 To Count - 1
            fullPointMs.Add([PointM](i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            fullPointMs.Add(rightOffset(i))
        Next
        rightPolygon = New Polygon(fullPointMs)
    End Sub

    ''' <summary>
    ''' Pads the line with one extra point before its first vertex and one after its last, taken
    ''' from the extended first and last segments. The offset strips therefore reach past both ends
    ''' by the buffer distance. At least one segment is needed, because Segment(0) is read.
    ''' </summary>
    Public Sub GetOffsetPolygons(distLeft As Single, distRight As Single, distBufferUpAndDown As Single,
                                 ByRef leftPolygon As Polygon, ByRef rightPolygon As Polygon)
        Dim streamFac As New OffsetStreamLinesFactory
        Dim leftOffset As New PointMs
        Dim rightOffset As New PointMs
        Dim firstseg As SegmentM = Segment(0)
        ' Segment values are copies, so extending firstseg and lastseg changes neither this line's
        ' points nor its cached length.
        firstseg.ExtendA(firstseg.Length + distBufferUpAndDown)
        Dim lastseg As SegmentM = Segment(SegmentCount() - 1)
        lastseg.ExtendB(lastseg.Length + distBufferUpAndDown)
        Dim pMs As New PointMs(PointMCount() + 2)
        pMs.Add(firstseg.A)
        CopyTo(pMs)
        pMs.Add(lastseg.B)
        OffsetStreamLinesFactory.ComputeDirectionalOffset(distLeft, distRight,
                                                          pMs, leftOffset,
                                                          rightOffset, False)

        ' The two rings are assembled as in the overload without a buffer, but from the padded
        ' point list pMs, so both include the two added end points.
        Dim fullPointMs As New PointMs(leftOffset.Count + pMs.Count)
        For i As Integer = 0 To leftOffset.Count - 1
            fullPointMs.Add(leftOffset(i))
        Next
        For i As Integer = pMs.Count - 1 To 0 Step -1
            fullPointMs.Add(pMs.PointM(i))
        Next
        leftPolygon = New Polygon(fullPointMs)

        fullPointMs = New PointMs(rightOffset.Count + pMs.Count)
        For i As Integer = 0 To pMs.Count - 1
            fullPointMs.Add(pMs.PointM(i))
        Next
        For i As Integer = rightOffset.Count - 1 To 0 Step -1
            fullPointMs.Add(rightOffset(i))
        Next
        rightPolygon = New Polygon(fullPointMs)
    End Sub

    ''' <summary>
    ''' Like the other Set methods below, this works on a copy of the points and keeps the same part
    ''' starts.
    ''' </summary>
    Public Function RemoveZM() As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.RemoveZM()
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetZ(z As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetZ(z)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetM(m As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetM(m)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetZM(z As Double, m As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetZM(z, m)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetLinearZ(startZ As Double, endZ As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetLinearZ(startZ, endZ)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetLinearM(startM As Double, endM As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetLinearM(startM, endM)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    Public Function SetLinearZM(startZ As Double, endZ As Double, startM As Double, endM As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.SetLinearZM(startZ, endZ, startM, endM)
        Return New Polyline(newPointMs, _partStartIndex)
    End Function

    ''' <summary>
    ''' Points are reversed as one buffer, and each part's new start is found from the old end of
    ''' that part. With 7 points and starts {0,4}, the old part 1 ends at 6 and becomes start 0, and
    ''' part 0 ends at 3 and becomes start 3, giving {0,3}.
    ''' </summary>
    Public Function Reverse() As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.Reverse()
        If _partStartIndex Is Nothing Then Return New Polyline(newPointMs, _partStartIndex)
        Dim newPartStarts As New List(Of Integer)
        For p As Integer = PartsCount - 1 To 0 Step -1
            newPartStarts.Add(Count - 1 - PartEndIndex(p))
        Next
        Return New Polyline(newPointMs, newPartStarts.ToArray)
    End Function

    ''' <summary>
    ''' Filters the whole buffer at once and returns a single-part line, so points on either side of
    ''' a part boundary are filtered together.
    ''' </summary>
    Public Function FilterXY(tolerance As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.FilterXY(tolerance)
        Return New Polyline(newPointMs)
    End Function

    ''' <summary>
    ''' Filters each part on its own and records each new start from the running point count. A part
    ''' keeps its place even if filtering shrinks it.
    ''' </summary>
    Public Function FilterXY_PRESERVEPARTS(tolerance As Double) As Polyline
        Dim newPointMs As New PointMs
        Dim newPartStartIndex As New List(Of Integer)
        For p As Integer = 0 To PartsCount - 1
            newPartStartIndex.Add(newPointMs.Count)
            Dim subpartPointMs As New PointMs
            For i As Integer = PartStartIndex(p) To PartEndIndex(p)
                subpartPointMs.Add([PointM](i))
            Next
            subpartPointMs.FilterXY(tolerance)
            newPointMs.AddRange(subpartPointMs)
        Next
        Return New Polyline(newPointMs, newPartStartIndex.ToArray)
    End Function

    ''' <summary>
    ''' Each point is compared with the last point kept, not with its raw neighbour. With tol 0.001
    ''' and X at 0, 0.0006 and 0.0012, the middle point is dropped and the third kept. The result is
    ''' one part, and an empty line gives an empty polyline.
    ''' </summary>
    Public Function DedupeXY(Optional tol As Single = 0.001) As Polyline
        Dim pointMs As New PointMs
        If Count = 0 Then
            Return New Polyline(pointMs)
        End If
        pointMs.Add(_pointM(0))
        For i As Integer = 1 To _pointM.Count - 1
            If _pointM(i).DistanceTo(pointMs.Last) < tol Then
                Continue For
            End If
            pointMs.Add(_pointM(i))
        Next
        Return New Polyline(pointMs)
    End Function

    ''' <summary>
    ''' Densifies the full buffer as one sequence and returns a single-part line.
    ''' </summary>
    Public Function Densify(maxSegmentLength As Double) As Polyline
        Dim newPointMs As New PointMs
        CopyTo(newPointMs)
        newPointMs.Densify(maxSegmentLength)
        Return New Polyline(newPointMs)
    End Function

    ''' <summary>
    ''' Walks the line's segments and the profile's stations together. Each profile point (X used as
    ''' distance along the line, Y as elevation) that falls inside a segment becomes an injected
    ''' vertex, and each segment end takes its Z from prof.Query at its running distance. For two
    ''' segments of length 10 and stations 0, 5, 15 and 20, the output is points at 0, 5 (injected),
    ''' 10, 15 (injected) and 20.
    ''' </summary>
    Public Function MakePolylineZFromProfile(prof As Profile,
                                             ByRef injectedPts As List(Of PointM)) As Polyline
        Dim newPointMs As New PointMs
        injectedPts = New List(Of PointM)
        newPointMs.Add(New PointM(Me.First.X, Me.First.Y, CDbl(prof.Query(0))))

        ' Index 0 is already used for the first vertex, so the walk starts at the second profile
        ' point.
        Dim profI As Integer = 1
        Dim segI As Integer = 0
        Dim profDistLastDrawn As Double = 0.0#
        Dim pop As New PointOnPolyline(FirstPointM, 0, 0.0#)
        Dim distAlong As Double = 0
        Dim lastPointM As PointM = PointM(PointMCount - 1)
        Dim segCount As Integer = SegmentCount()
        Do
            Dim nextProProfile As Single
            ' The last profile point is never injected, because the line's final vertex already
            ' takes its Z from Query at the end. Setting MaxValue makes only segment ends remain.
            If profI = prof.Count - 1 OrElse profI = prof.Count Then
                nextProProfile = Single.MaxValue
            Else
                nextProProfile = prof(profI).X - profDistLastDrawn
            End If
            Dim length As Double = Segment(segI).Length
            If nextProProfile < length Then
                ' Passing the previous position and the running sum lets the search resume at the
                ' last injected point's segment instead of rescanning from the start.
                pop = PointAtDistance(nextProProfile + profDistLastDrawn, pop, distAlong)
                Dim pm As PointM = pop.PointM
                Dim newPM As PointM = New PointM(pm.X, pm.Y, prof(profI).Y)
                newPointMs.Add(newPM)
                injectedPts.Add(newPM)
                profI += 1
            Else
                Dim endPointM = Segment(segI).B
                newPointMs.Add(New PointM(endPointM.X, endPointM.Y, prof.Query(CSng(length + profDistLastDrawn))))
                profDistLastDrawn += length
                segI += 1
                If segI = segCount Then Exit Do
            End If
        Loop
        ' Only a profile longer than the line by more than 0.01 is rejected. A shorter profile
        ' passes.
        If Math.Abs(profDistLastDrawn - prof.Length) > 0.01 AndAlso prof.Length > profDistLastDrawn Then
            Throw New ArgumentException("Profile length must match polyline length")
        End If
        Return New Polyline(newPointMs)
    End Function

    ''' <summary>
    ''' Divides the part into the fewest equal steps no longer than maxStep and emits a point at
    ''' each step along the part's segments, starting with the part's first point. For a part of
    ''' length 25 and maxStep 10, there are 3 steps of about 8.33. An empty part gives an empty
    ''' list.
    ''' </summary>
    Public Function DiscretizePart(partIndex As Integer, maxStep As Double) As PointMs
        Dim pointMs As New PointMs
        If PointCountInPart(partIndex) > 0 Then
            pointMs.Add(_pointM(PartStartIndex(partIndex)))
            Dim totalLength As Double = PartLength(partIndex)
            Dim numberOfSteps As Integer = CInt(Math.Ceiling(totalLength / maxStep))
            Dim stepLength As Double = totalLength / numberOfSteps
            Dim startLength As Double = 0
            Dim nextStopSpacing As Double = stepLength
            For segIndex As Integer = 0 To PartSegmentCount(partIndex) - 1
                Dim seg As SegmentM = PartSegment(partIndex, segIndex)
                Dim segLength As Double = seg.Length
                ' Emits every stop that lies at or before this segment's end, converting the
                ' distance past the segment start into a fraction of the segment.
                Do Until nextStopSpacing > startLength + segLength
                    Dim lengthAfterA As Double = nextStopSpacing - startLength
                    Dim segmentFraction As Double = lengthAfterA / segLength
                    pointMs.Add(seg.PointAtFraction(segmentFraction))
                    nextStopSpacing += stepLength
                Loop
                startLength += segLength
            Next
        End If
        Return pointMs
    End Function

    ''' <summary>
    ''' Appends to pointMs without clearing it, so several parts can be gathered into one buffer.
    ''' </summary>
    Public Overloads Sub CopyTo(pointMs As PointMs, partIndex As Integer)
        For i As Integer = PartStartIndex(partIndex) To PartEndIndex(partIndex)
            pointMs.Add(_pointM(i))
        Next
    End Sub

    ''' <summary>
    ''' The transform is applied to a copy, and part starts are kept when present.
    ''' </summary>
    Public Overloads Function Transform(transformer As Transform) As Polyline
        Dim pointMsCopy As New PointMs
        pointMsCopy.AddRange(_pointM)
        pointMsCopy.Transform(transformer)
        If _partStartIndex Is Nothing Then
            Return New Polyline(pointMsCopy)
        Else
            Return New Polyline(pointMsCopy, _partStartIndex)
        End If
    End Function

    Public Overloads Function PartsCount() As Integer
        If _partStartIndex Is Nothing Then Return 1
        Return _partStartIndex.Count
    End Function

    ''' <summary>
    ''' The last part runs to the end of the buffer, and each other part ends where the next one
    ''' starts.
    ''' </summary>
    Public Overloads Function PointCountInPart(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return Count
        If partIndex < _partStartIndex.Count - 1 Then
            Return _partStartIndex(partIndex + 1) - _partStartIndex(partIndex)
        Else
            Return Count - _partStartIndex(partIndex)
        End If
    End Function

    Public Function PartStartIndex(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return 0
        Return _partStartIndex(partIndex)
    End Function

    ''' <summary>
    ''' For the last part, the end is the last point in the buffer. For any other part, it is one
    ''' before the next part's start.
    ''' </summary>
    Public Function PartEndIndex(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return Count - 1
        If partIndex = _partStartIndex.Count - 1 Then
            Return Count - 1
        Else
            Return _partStartIndex(partIndex + 1) - 1
        End If
    End Function

    ''' <summary>
    ''' Linear scan for the first start above the point index. With starts {0,4}, point 3 gives part
    ''' 0 and point 4 gives part 1, because a start equal to the index belongs to that part.
    ''' </summary>
    Public Function GetPartIndex(pointIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return 0
        For i As Integer = 1 To _partStartIndex.Count - 1
            If _partStartIndex(i) > pointIndex Then Return i - 1
        Next
        Return _partStartIndex.Count - 1
    End Function

    ''' <summary>
    ''' With no segment map, segments are taken as consecutive point pairs. With a map, its length
    ''' is the count, which leaves out the gaps between parts.
    ''' </summary>
    Public Overloads Function SegmentCount() As Integer Implements ISegments.SegmentCount
        If Count <= 1 Then Return 0
        If _segmentPointAIndex Is Nothing Then Return Count - 1
        Return _segmentPointAIndex.Count
    End Function

    ''' <summary>
    ''' index is a global segment index. Through the map it skips part gaps, and the returned Index
    ''' is that global index.
    ''' </summary>
    Public Overloads Function Segment(index As Integer) As SegmentM Implements ISegments.Segment
        Dim pointAIndex As Integer
        If _segmentPointAIndex Is Nothing Then
            pointAIndex = index
        Else
            pointAIndex = _segmentPointAIndex(index)
        End If
        Dim seg As SegmentM
        seg.A = _pointM(pointAIndex)
        seg.B = _pointM(pointAIndex + 1)
        seg.Index = index
        Return seg
    End Function

    ''' <summary>
    ''' With no part table, every part index gives the full Count - 1.
    ''' </summary>
    Public Overloads Function PartSegmentCount(partIndex As Integer) As Integer
        If _partStartIndex Is Nothing Then Return Count - 1
        Return PointCountInPart(partIndex) - 1
    End Function

    ''' <summary>
    ''' The sum runs over real segments only, so gaps between parts do not add to the length. The
    ''' result is cached until ResetLength.
    ''' </summary>
    Public Overridable Overloads ReadOnly Property Length As Double
        Get
            If Double.IsNaN(_length) Then
                _length = 0
                For i As Integer = 0 To SegmentCount() - 1
                    _length += Segment(i).Length
                Next
            End If
            Return _length
        End Get
    End Property

    Protected Sub ResetLength()
        _length = Double.NaN
    End Sub

    ''' <summary>
    ''' Sums whole segments before the position and then the covered fraction of its own segment.
    ''' This is linear in the segment index; DistanceAlongFast avoids the repeated sum.
    ''' </summary>
    Public Function DistanceAlong(ptOnPoly As PointOnPolyline) As Double
        Dim distance As Double = 0
        For i As Integer = 0 To ptOnPoly.SegmentIndex - 1
            distance += Segment(i).Length
        Next
        distance += Segment(ptOnPoly.SegmentIndex).Length * ptOnPoly.Fraction
        Return distance
    End Function

    ''' <summary>
    ''' Converts the global segment index to a part and local index, then measures only from the
    ''' start of that part.
    ''' </summary>
    Public Function DistanceAlongPart(ptOnPoly As PointOnPolyline) As Double
        Dim partindex As Integer
        Dim partsegIndex As Integer
        GetPartialSegmentIndex(ptOnPoly.SegmentIndex, partindex, partsegIndex)
        Dim distance As Double = 0
        For i As Integer = 0 To partsegIndex - 1
            distance += PartSegment(partindex, i).Length
        Next
        distance += Segment(ptOnPoly.SegmentIndex).Length * ptOnPoly.Fraction
        Return distance
    End Function

    ''' <summary>
    ''' Return values will be in order of segments in the underlying line, not in order of the points
    ''' </summary>
    ''' <param name="pts"></param>
    ''' <returns></returns>
    Public Function DistancesAlongSorted(pts As List(Of PointOnPolyline)) As Single()
        ' pts must be ordered by SegmentIndex. A point whose segment has already been passed is
        ' never matched, so it and every later entry keep 0.
        Dim retDistances As Single() = New Single(pts.Count - 1) {}
        If pts.IsNullOrEmpty Then Return retDistances

        Dim lastSlDistance As Double = 0
        Dim nextPointI As Integer = 0
        Dim nextPoint As PointOnPolyline = pts.First

        Dim lineSegCount As Integer = SegmentCount()
        For lineSegI As Integer = 0 To lineSegCount - 1
            Dim primarySeg As SegmentM = Segment(lineSegI)
            Dim primarySegL As Double = primarySeg.Length

            ' Several points can fall on one segment, so all of them are taken before moving to
            ' the next segment. The method stops as soon as every point has a distance.
            Do While nextPoint.SegmentIndex = lineSegI
                Dim fract As Double = nextPoint.Fraction
                retDistances(nextPointI) = CSng(lastSlDistance + fract * primarySegL)
                nextPointI += 1
                If nextPointI = pts.Count Then Exit For
                nextPoint = pts(nextPointI)
            Loop
            lastSlDistance += primarySegL
        Next
        Return retDistances
    End Function

    Public Function LengthAlong(startPtOnPoly As PointOnPolyline,
                                stopPtOnPoly As PointOnPolyline) As Double
        Dim startLength As Double = DistanceAlong(startPtOnPoly)
        Dim stopLength As Double = DistanceAlong(stopPtOnPoly)
        Return stopLength - startLength
    End Function

    Public Function PartLength(partIndex As Integer) As Double
        Dim length As Double = 0
        For i As Integer = 0 To PartSegmentCount(partIndex) - 1
            length += PartSegment(partIndex, i).Length
        Next
        Return length
    End Function

    ''' <summary>
    ''' The distance is from the end of one segment to the beginning of another.  The distances do not work as they would
    ''' in from and to a point and fraction on a polyline, due to this creating an ambiguity at endpoints with
    ''' collinear lines where the segment index is not well-defined.
    ''' </summary>
    ''' <returns></returns>
    Public Function CumulativeSegmentLengths() As Double()
        ' Entry i is the length through the end of segment i. Segment lengths 3, 4 and 5 give {3,
        ' 7, 12}.
        Dim rets(SegmentCount() - 1) As Double
        Dim lengthSum As Double = 0
        For i As Integer = 0 To rets.Length - 1
            lengthSum += Segment(i).Length
            rets(i) = lengthSum
        Next

        Return rets
    End Function

    ''' <summary>
    ''' A Nothing or empty array is computed and handed back through the ByRef, so later calls reuse
    ''' it. For segment 2 at fraction 0.5 with lengths 3, 4 and 5, the result is 7 + 2.5 = 9.5.
    ''' </summary>
    Public Function DistanceAlongFast(ptOnPoly As PointOnPolyline,
                                    ByRef cumulativeSegmentLengths As Double()) As Double
        Dim lazyCache As Boolean = cumulativeSegmentLengths.IsNullOrEmpty
        If lazyCache Then
            cumulativeSegmentLengths = Me.CumulativeSegmentLengths()
        End If
        Dim distance As Double = 0
        If ptOnPoly.SegmentIndex > 0 Then
            distance += cumulativeSegmentLengths(ptOnPoly.SegmentIndex - 1)
        End If
        distance += Segment(ptOnPoly.SegmentIndex).Length * ptOnPoly.Fraction
        Return distance
    End Function

    ''' <summary>
    ''' Uses the point halfway along the length, not an area or vertex average. It is cached until
    ''' point data changes.
    ''' </summary>
    Public Overrides Function Centroid() As PointM
        If _centroid Is Nothing Then
            _centroid = New Point(PointAtFraction(0.5).PointM)
        End If
        Return _centroid.PointM
    End Function

    ''' <summary>
    ''' Index here is set to the point index of the A end, not the global segment index. With starts
    ''' {0,4}, part 1 local segment 0 has Index 4, while its global segment index is 3.
    ''' </summary>
    Public Overloads Function PartSegment(partIndex As Integer,
                                          localSegmentIdx As Integer) As SegmentM
        Dim pointMStartIndex As Integer
        If _partStartIndex Is Nothing Then
            pointMStartIndex = localSegmentIdx
        Else
            pointMStartIndex = _partStartIndex(partIndex) + localSegmentIdx
        End If
        Dim seg As SegmentM
        seg.A = _pointM(pointMStartIndex)
        seg.B = _pointM(pointMStartIndex + 1)
        seg.Index = pointMStartIndex
        Return seg
    End Function

    ''' <summary>
    ''' Builds the table once per polyline. It is left Nothing for a single-part line, which
    ''' GetPartialSegmentIndex treats as one part.
    ''' </summary>
    Private Sub EnsureSegmentPartStarts()
        If _partFirstSegmentIndex Is Nothing AndAlso _partStartIndex IsNot Nothing Then
            ReDim _partFirstSegmentIndex(_partStartIndex.Count - 1)
            Dim segcounter As Integer = 0
            For i As Integer = 0 To PartsCount - 1
                _partFirstSegmentIndex(i) = segcounter
                segcounter += PartSegmentCount(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' With table {0,3}, global segment 4 is not found, and the complement of the result gives
    ''' insertion point 2. Subtracting one gives part 1, local segment 1. Global 3 is found directly
    ''' as part 1, local segment 0.
    ''' </summary>
    Public Overloads Sub GetPartialSegmentIndex(globalSegIdx As Integer,
                                                ByRef partIndex As Integer,
                                                ByRef localSegIdx As Integer)
        EnsureSegmentPartStarts()
        If _partFirstSegmentIndex.IsNullOrEmpty OrElse _partFirstSegmentIndex.Count <= 1 Then
            partIndex = 0
            localSegIdx = globalSegIdx
            Exit Sub
        End If


        Dim partIdx As Integer = Array.BinarySearch(_partFirstSegmentIndex, globalSegIdx)
        If partIdx < 0 Then partIdx = (Not partIdx) - 1 'uses the bitwise complement operator to emulate the behavior of List<T>.BinarySearch
        partIndex = partIdx
        localSegIdx = globalSegIdx - _partFirstSegmentIndex(partIdx)
    End Sub

    ''' <summary>
    ''' Chord from the very first to the very last point in the buffer, across all parts. Its Index
    ''' is not set.
    ''' </summary>
    Public Function SegmentFirstToLast() As SegmentM
        Dim seg As SegmentM
        seg.A = _pointM(0)
        seg.B = _pointM(Count - 1)
        Return seg
    End Function

    Public Function SegmentFirstToLast(partIndex As Integer) As SegmentM
        Dim seg As SegmentM
        seg.A = _pointM(PartStartIndex(partIndex))
        seg.B = _pointM(PartEndIndex(partIndex))
        Return seg
    End Function

    ''' <summary>
    ''' Builds new SegmentM values from consecutive points of the part only. An empty part gives an
    ''' empty list.
    ''' </summary>
    Public Function Segments(partIndex As Integer) As List(Of SegmentM)
        Dim segs As New List(Of SegmentM)
        If PointCountInPart(partIndex) = 0 Then Return segs
        For i As Integer = PartStartIndex(partIndex) To PartEndIndex(partIndex) - 1
            segs.Add(New SegmentM(_pointM(i), _pointM(i + 1)))
        Next
        Return segs
    End Function

    ''' <summary>
    ''' Builds a single-part line from the start position, the vertices in between and the end
    ''' position.
    ''' </summary>
    Public Overridable Function PolylineSubsection(startPoint As PointOnPolyline,
                                                   endPoint As PointOnPolyline) As Polyline
        Dim pointMs As New PointMs
        PointSubsection(startPoint, endPoint, pointMs)
        Return New Polyline(pointMs)
    End Function

    ''' <summary>
    ''' Stations are turned into positions by two full scans from the start of the line.
    ''' </summary>
    Public Function PolylineSubsection(startSta As Single, endSta As Single) As Polyline

        Dim pointMs As New PointMs
        PointSubsection(PointAtDistance(startSta), PointAtDistance(endSta), pointMs)
        Return New Polyline(pointMs)
    End Function

    ''' <summary>
    ''' Segment i is taken to run from point i to point i + 1, which matches global indexing only
    ''' for single-part lines. An end with fraction 0 lies on the vertex already added, so it is not
    ''' repeated. For start on segment 1 and end on segment 3 at fraction 0, the output is the start
    ''' point and vertices 2 and 3.
    ''' </summary>
    Public Function PointSubsection(startPoint As PointOnPolyline,
                                    endPoint As PointOnPolyline) As PointMs
        Dim retPointMs As New PointMs
        retPointMs.Add(startPoint.PointM)
        For i As Integer = startPoint.SegmentIndex + 1 To endPoint.SegmentIndex
            retPointMs.Add(_pointM(i))
        Next
        If endPoint.Fraction > 0 Then retPointMs.Add(endPoint.PointM)
        Return retPointMs
    End Function

    ''' <summary>
    ''' Same sequence as the function above, but written into a caller-supplied buffer, which is
    ''' cleared first.
    ''' </summary>
    Public Sub PointSubsection(startPoint As PointOnPolyline,
                               endPoint As PointOnPolyline,
                               pointMs As PointMs)
        pointMs.Clear()
        pointMs.Add(startPoint.PointM)
        For i As Integer = startPoint.SegmentIndex + 1 To endPoint.SegmentIndex
            pointMs.Add(_pointM(i))
        Next
        If endPoint.Fraction > 0 Then pointMs.Add(endPoint.PointM)
    End Sub

    ''' <summary>
    ''' Gives vertices 0 through the position's segment start, then the position itself unless it
    ''' sits on that vertex.
    ''' </summary>
    Public Sub PointsBeforePoP(point As PointOnPolyline, pointMs As PointMs)
        pointMs.Clear()
        For i As Integer = 0 To point.SegmentIndex
            pointMs.Add(_pointM(i))
        Next
        If point.Fraction > 0 Then pointMs.Add(point.PointM)
    End Sub

    ''' <summary>
    ''' Gives the position followed by every vertex after its segment's A end.
    ''' </summary>
    Public Sub PointsAfterPoP(point As PointOnPolyline, pointMs As PointMs)
        pointMs.Clear()
        pointMs.Add(point.PointM)
        For i As Integer = point.SegmentIndex + 1 To Count() - 1
            pointMs.Add(_pointM(i))
        Next
    End Sub

    ''' <summary>
    ''' Picks whichever end of the position's segment is nearer by fraction and reports the real
    ''' distance to that vertex.
    ''' </summary>
    Public Function NearestPointIndex(ptOnPoly As PointOnPolyline, ByRef distance As Double) As Integer
        Dim pointIdx As Integer = 0
        If ptOnPoly.Fraction < 0.5 Then
            pointIdx = ptOnPoly.SegmentIndex
        Else
            pointIdx = ptOnPoly.SegmentIndex + 1
        End If
        distance = _pointM(pointIdx).DistanceTo(ptOnPoly.PointM)
        Return pointIdx
    End Function

    ''' <summary>
    ''' Stores each segment's global index, so lookups map back through Segment.
    ''' </summary>
    Public Function GenerateSegmentSpatialIndex() As SpatialIndex(Of Integer)
        Dim spIndex As New SpatialIndex(Of Integer)(Me,
            SpatialIndex.ReasonableSegmentBinCount(SegmentCount))
        For i As Integer = 0 To SegmentCount() - 1
            spIndex.Add(Segment(i), i)
        Next
        Return spIndex
    End Function

    Public Overloads Function Intersects(polyline As Polyline) As Boolean
        Return GetLineIntersection(polyline) IsNot Nothing
    End Function

    ''' <summary>
    ''' Brute-force pairwise test. It returns the first crossing in this line's segment order rather
    ''' than the nearest one, or Nothing.
    ''' </summary>
    Public Function GetLineIntersection(polyline As Polyline) As PointIntersect
        Dim pointX As Double
        Dim pointY As Double
        Dim thisD As Double
        Dim otherD As Double
        For thisSegmentIndex As Integer = 0 To SegmentCount() - 1
            Dim thisSegment As SegmentM = Segment(thisSegmentIndex)
            For otherSegmentIndex As Integer = 0 To polyline.SegmentCount() - 1
                If thisSegment.Intersects(polyline.Segment(otherSegmentIndex),
                                          pointX,
                                          pointY,
                                          thisD,
                                          otherD,
                                          0.000001) Then
                    Return New PointIntersect(pointX,
                                              pointY,
                                              thisSegmentIndex,
                                              thisD,
                                              otherSegmentIndex,
                                              otherD)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the spatial index to test only segments sharing bins with each other segment. Passing
    ''' the index ByRef lets a caller build it once and reuse it for several lines.
    ''' </summary>
    Public Function GetLineIntersectionMulti(polyline As Polyline, Optional ByRef segmentSpIdx As SpatialIndex(Of Integer) = Nothing) As List(Of PointIntersect)
        Dim pointIntersects As New List(Of PointIntersect)
        If segmentSpIdx Is Nothing Then
            segmentSpIdx = Me.GenerateSegmentSpatialIndex
        End If
        Dim pointX As Double
        Dim pointY As Double
        Dim thisD As Double
        Dim otherD As Double
        For otherSegmentIndex As Integer = 0 To polyline.SegmentCount() - 1
            Dim otherSegment As SegmentM = polyline.Segment(otherSegmentIndex)
            Dim segments As List(Of Integer) = segmentSpIdx.GetElements(otherSegment)
            For i As Integer = 0 To segments.Count - 1
                Dim thisSegmentIndex As Integer = segments(i)
                Dim thisSegment As SegmentM = Me.Segment(thisSegmentIndex)
                If thisSegment.Intersects(otherSegment,
                                          pointX,
                                          pointY,
                                          thisD,
                                          otherD,
                                          0.000001) Then
                    ' A crossing at a shared vertex is reported by two neighbouring segments one
                    ' after the other. A hit equal in X and Y to the last one added is skipped,
                    ' but equal hits that are not consecutive stay.
                    If pointIntersects.Count Then
                        Dim lastIntersect = pointIntersects.Last
                        If lastIntersect.Point.X = pointX AndAlso
                           lastIntersect.Point.Y = pointY Then
                            Continue For
                        End If
                    End If
                    pointIntersects.Add(New PointIntersect(pointX,
                                                  pointY,
                                                  thisSegmentIndex,
                                                  thisD,
                                                  otherSegmentIndex,
                                                  otherD))
                End If
            Next
        Next
        Return pointIntersects
    End Function

    ''' <summary>
    ''' Tests segment pairs within each spatial bin in parallel. Each thread collects into its own
    ''' list, and the lists are merged at the end.
    ''' </summary>
    Public Function GetAllSelfIntersections() As List(Of PointIntersect)
        If _selfIntersections IsNot Nothing Then Return _selfIntersections
        _selfIntersections = New List(Of PointIntersect)

        Dim selfSegSpIndex As SpatialIndex(Of Integer) = GenerateSegmentSpatialIndex()
        Dim ranges As New HashSet(Of Tuple(Of Integer, Integer))
        Dim threadlocalintercepts As New Threading.ThreadLocal(Of List(Of PointIntersect))(
            Function()
                Return New List(Of PointIntersect)
            End Function, True)

        ' The segment-to-part table is built here, before the parallel loop, so the worker threads
        ' only read it.
        EnsureSegmentPartStarts()

        Parallel.ForEach(selfSegSpIndex.Bins,
                 Sub(bin)

                     Dim inter As List(Of PointIntersect) = threadlocalintercepts.Value
                     For aIndex As Integer = 0 To bin.Count - 2
                         Dim aBinElement As Integer = bin(aIndex)
                         Dim segA As SegmentM = Segment(aBinElement)
                         Dim APartInd As Integer, aPartsegInd As Integer
                         GetPartialSegmentIndex(aBinElement, APartInd, aPartsegInd)

                         For bIndex As Integer = aIndex + 1 To bin.Count - 1
                             Dim bBinElement As Integer = bin(bIndex)
                             Dim BpartInd As Integer, BPartSegInd As Integer
                             GetPartialSegmentIndex(bBinElement, BpartInd, BPartSegInd)
                             ' Neighbouring segments of one part always meet at their shared
                             ' vertex, so pairs in the same part that are identical or adjacent
                             ' are skipped.
                             If APartInd = BpartInd AndAlso
                                (BPartSegInd = aPartsegInd OrElse
                                BPartSegInd = aPartsegInd - 1 OrElse
                                BPartSegInd = aPartsegInd + 1) Then
                                 Continue For
                             End If
                             Dim segB As SegmentM = Segment(bBinElement)
                             Dim aT As Double, bT As Double, x As Double, y As Double
                             If segA.Intersects(segB, x, y, bT, aT, 0.000001) Then
                                 inter.Add(New PointIntersect(x, y, aBinElement, bT, bBinElement, aT))
                             End If
                         Next
                     Next

                 End Sub)
        ' A pair of segments that share several bins is found once per bin. The ordered index pair
        ' in ranges keeps only the first intersection seen for each pair.
        For Each intersectList As List(Of PointIntersect) In threadlocalintercepts.Values
            For Each intersect As PointIntersect In intersectList
                Dim aInd As Integer = intersect.ASegmentIndex, bInd As Integer = intersect.BSegmentIndex, tup As Tuple(Of Integer, Integer)
                If aInd < bInd Then
                    tup = New Tuple(Of Integer, Integer)(aInd, bInd)
                Else
                    tup = New Tuple(Of Integer, Integer)(bInd, aInd)
                End If
                If ranges.Add(tup) Then
                    _selfIntersections.Add(intersect)
                End If
            Next
        Next

        Return _selfIntersections
    End Function

    Public Overloads Function Intersects(seg As SegmentM) As Boolean
        Return GetLineIntersection(seg) IsNot Nothing
    End Function

    ''' <summary>
    ''' The other segment has no index in a polyline, so -1 is stored for it.
    ''' </summary>
    Public Function GetLineIntersection(segment As SegmentM) As PointIntersect
        Dim pointX As Double
        Dim pointY As Double
        Dim thisD As Double
        Dim otherD As Double
        For thisSegmentIndex As Integer = 0 To SegmentCount() - 1
            If Me.Segment(thisSegmentIndex).Intersects(segment,
                                                       pointX,
                                                       pointY,
                                                       thisD,
                                                       otherD,
                                                       0.000001) Then
                Return New PointIntersect(pointX,
                                          pointY,
                                          thisSegmentIndex,
                                          thisD,
                                          -1,
                                          otherD)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Collects a crossing for every segment of this line that meets the given segment, in segment
    ''' order, with no duplicate filtering.
    ''' </summary>
    Public Function GetLineIntersectionMulti(segment As SegmentM) As List(Of PointIntersect)

        Dim pointIntersects As New List(Of PointIntersect)
        Dim pointX As Double
        Dim pointY As Double
        Dim thisD As Double
        Dim otherD As Double
        For thisSegmentIndex As Integer = 0 To SegmentCount() - 1
            If Me.Segment(thisSegmentIndex).Intersects(segment,
                                                       pointX,
                                                       pointY,
                                                       thisD,
                                                       otherD,
                                                       0.000001) Then
                pointIntersects.Add(New PointIntersect(pointX,
                                          pointY,
                                          thisSegmentIndex,
                                          thisD,
                                          -1,
                                          otherD))
            End If
        Next
        Return pointIntersects
    End Function

    ''' <summary>
    ''' True as soon as any segment of the other line meets or comes near this line, by the rule in
    ''' the segment overload below.
    ''' </summary>
    Public Overloads Function Intersects(polyline As Polyline, nearDistance As Double) As Boolean
        For i As Integer = 0 To polyline.SegmentCount() - 1
            If Intersects(polyline.Segment(i), nearDistance) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overloads Function Intersects(seg As SegmentM, nearDistance As Double) As Boolean
        'This function takes the near distance into account,
        'and seems incorrect...should I use Intersects(seg, delta)?
        'I also cat see calling the segment functions with nearDistance,
        ' but for including end points.  hmmm
        For i As Integer = 0 To SegmentCount() - 1
            ' The crossing test uses a fixed 0.01 tolerance. nearDistance applies only to the four
            ' endpoint-to-segment distances that follow.
            Dim thisSeg As SegmentM = Segment(i)
            If thisSeg.Intersects(seg, 0.01) Then
                Return True
            End If
            Dim otherA As PointM = seg.A
            Dim otherB As PointM = seg.B
            Dim thisA As PointM = thisSeg.A
            Dim thisB As PointM = thisSeg.B
            If thisSeg.DistanceToPoint(otherA) < nearDistance Then Return True
            If thisSeg.DistanceToPoint(otherB) < nearDistance Then Return True
            If seg.DistanceToPoint(thisA) < nearDistance Then Return True
            If seg.DistanceToPoint(thisB) < nearDistance Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' First checks every vertex of this line against the other line. Then it checks the other
    ''' line's vertices between the nearest positions of this line's two ends against this line. If
    ''' the end's position lies on an earlier segment than the start's, the second check does not
    ''' run.
    ''' </summary>
    Public Function RoughlyFollows(plineOther As Polyline, nearDistance As Double) As Boolean
        Dim distOther As Double
        Dim flowFrom As PointOnPolyline = plineOther.NearestPointOnPolyline(FirstPointM, distOther)
        If distOther > nearDistance Then Return False
        For i As Integer = 1 To PointMCount - 2
            plineOther.NearestPointOnPolyline(PointM(i), distOther)
            If distOther > nearDistance Then Return False
        Next
        Dim flowTo As PointOnPolyline = plineOther.NearestPointOnPolyline(LastPointM, distOther)
        If distOther > nearDistance Then Return False

        For i As Integer = flowFrom.SegmentIndex + 1 To flowTo.SegmentIndex
            Dim pMOther As PointM = plineOther.PointM(i)
            NearestPointOnPolyline(pMOther, distOther)
            If distOther > nearDistance Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Building the development TIN from the polygon is skipped when a caller passes one in, which
    ''' saves the cost across repeated calls. Any vertex inside the buffered polygon fails at once.
    ''' </summary>
    Public Function RoughlyFollowsOrIsOutside(pgon As Polygon, tol As Double, Optional devTin As DevelopmentTin = Nothing) As Boolean
        Dim dist As Double
        If devTin Is Nothing Then devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        'every vertex on the inside of the line
        For i As Integer = 0 To Me.PointMCount - 1
            If devTin.ContainsPointBufferedFavorOutOfBounds([PointM](i), tol) Then
                Return False
            End If
        Next
        Dim flowFrom As PointOnPolyline = pgon.NearestPointOnPolyline(FirstPointM, dist)
        Dim flowTo As PointOnPolyline = pgon.NearestPointOnPolyline(LastPointM, dist)

        ' For each polygon vertex between the nearest positions of the line's ends, the nearest
        ' point on this line fails the test only when it is farther than tol and also inside the
        ' polygon.
        For i As Integer = flowFrom.SegmentIndex + 1 To flowTo.SegmentIndex
            Dim pMInside As PointM = pgon.PointM(i)
            Dim pop As PointOnPolyline = Me.NearestPointOnPolyline(pMInside, dist)
            If dist > tol AndAlso devTin.ContainsPointBufferedFavorOutOfBounds(pop.PointM, tol) Then
                'stream flowpath out of the polygon
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Mirror of RoughlyFollowsOrIsOutside: every vertex must lie inside the buffered polygon,
    ''' using the in-bounds-favoring test.
    ''' </summary>
    Public Function RoughlyFollowsOrIsInside(pgon As Polygon, tol As Double, Optional devTin As DevelopmentTin = Nothing) As Boolean
        Dim dist As Double
        If devTin Is Nothing Then devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        'every vertex on the inside of the line
        For i As Integer = 0 To Me.PointMCount - 1
            If devTin.ContainsPointBufferedFavorInBounds([PointM](i), tol) = False Then
                Return False
            End If
        Next
        Dim flowFrom As PointOnPolyline = pgon.NearestPointOnPolyline(FirstPointM, dist)
        Dim flowTo As PointOnPolyline = pgon.NearestPointOnPolyline(LastPointM, dist)

        For i As Integer = flowFrom.SegmentIndex + 1 To flowTo.SegmentIndex
            Dim pMInside As PointM = pgon.PointM(i)
            Dim pop As PointOnPolyline = Me.NearestPointOnPolyline(pMInside, dist)
            If dist > tol AndAlso devTin.ContainsPointBufferedFavorInBounds(pop.PointM, tol) = False Then
                'stream flowpath out of the polygon
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Like RoughlyFollowsOrIsInside, but with the out-of-bounds-favoring test and no distance
    ''' gate. Every nearest point checked must be inside.
    ''' </summary>
    Public Function IsStrictlyInside(pgon As Polygon, nearDistance As Double, Optional devTin As DevelopmentTin = Nothing) As Boolean
        Dim dist As Double
        If devTin Is Nothing Then
            devTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)
        End If
        'every vertex on the inside of the line
        For i As Integer = 0 To Me.PointMCount - 1
            If devTin.ContainsPointBufferedFavorOutOfBounds(PointM(i), nearDistance) = False Then
                Return False
            End If
        Next
        'The check begins at the end pops of this line and the polygon centerline and extends until both lines have intersected
        'the right bank. There is a possibility of only crossing once. What if it were the polygon flow line had a U turn in it?
        Dim flowFrom As PointOnPolyline = pgon.NearestPointOnPolyline(FirstPointM, dist)
        Dim flowTo As PointOnPolyline = pgon.NearestPointOnPolyline(LastPointM, dist)

        For i As Integer = flowFrom.SegmentIndex + 1 To flowTo.SegmentIndex
            Dim pMInside As PointM = pgon.PointM(i)
            Dim pop As PointOnPolyline = Me.NearestPointOnPolyline(pMInside, dist)
            If devTin.ContainsPointBufferedFavorOutOfBounds(pop.PointM, nearDistance) = False Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function DistanceToPoint(ptM As PointM) As Double
        'This is simple stupid minimum distance calculation
        'It will not report the shortest distance for points 
        'inline with a polyline segment postioned outside the bounds.
        Dim minDist As Double = Double.MaxValue
        ' A line with no segments gives Double.MaxValue.
        For i As Integer = 0 To SegmentCount() - 1
            Dim dist As Double = Segment(i).DistanceToPoint(ptM)
            If dist < minDist Then
                minDist = dist
            End If
        Next
        Return minDist
    End Function

    ''' <summary>
    ''' Vertex 0 is the start of segment 0, and each later vertex i is the end (fraction 1) of
    ''' segment i - 1. The position therefore matches the vertex without referring to the segment
    ''' after it. At least one point is needed.
    ''' </summary>
    Public Function CopyPointsAsPointOnPolyline() As List(Of PointOnPolyline)
        Dim list As New List(Of PointOnPolyline)
        list.Add(New PointOnPolyline([PointM](0), 0, 0))
        For i As Integer = 1 To PointMCount() - 1
            list.Add(New PointOnPolyline([PointM](i), i - 1, 1))
        Next
        Return list
    End Function

    Public Overloads Function NearestPointOnPolyline(ptm As PointM,
                                                     lastPop As PointOnPolyline,
                                                     Optional ByRef actualDistance As Double = 0) _
                                                     As PointOnPolyline
        Dim segStart As Integer = 0
        ' Starting at the previous result's segment speeds up a forward walk, but segments before
        ' it are never checked.
        If lastPop IsNot Nothing Then segStart = lastPop.SegmentIndex
        Return NearestPointOnPolylineInternal(ptm, actualDistance, segStart)
    End Function

    Public Overloads Function NearestPointOnPolyline(ptM As PointM, Optional ByRef actualDistance As Double = 0) As PointOnPolyline
        Return NearestPointOnPolylineInternal(ptM, actualDistance, 0)
    End Function

    ''' <summary>
    ''' Counts of 0 and 1 return early, since there is no segment to measure against. The strict
    ''' comparison makes ties go to the earliest segment scanned.
    ''' </summary>
    Private Overloads Function NearestPointOnPolylineInternal(ptm As PointM,
                                                     Optional ByRef actualDistance As Double = 0,
                                                     Optional segStartIdx As Integer = 0
                                                     ) As PointOnPolyline

        Dim nearestSegIndex As Integer
        Dim fraction As Double
        If Count = 0 Then
            Return Nothing
        ElseIf Count = 1 Then
            Return FirstPointOnPolyline()
        End If
        actualDistance = Double.MaxValue
        Dim pointSet As Boolean = False
        For i As Integer = segStartIdx To SegmentCount() - 1
            Dim seg As SegmentM = Segment(i)
            Dim dist As Double = seg.DistanceToPoint(ptm)
            If dist < actualDistance Then
                actualDistance = dist
                nearestSegIndex = i
                pointSet = True
            End If
        Next
        If pointSet = False Then
            Console.WriteLine()
        End If

        Dim segment1 As SegmentM = Segment(nearestSegIndex)
        Dim nearestPt As PointM = segment1.NearestPoint(ptm, fraction)
        Return New PointOnPolyline(nearestPt, nearestSegIndex, fraction)
    End Function

    Public Overloads Function NearestPointOnPolyline(ptM As PointM,
                                            vector As PointM,
                                            Optional tolerance As Double = 0.000001) As PointOnPolyline

        'to find the intersection with other polylines or polygons uses the following method
        'if RasMapperLib changes anything to address issues in this code please maintain the change
        'and make the appropriate changes to the equilivent code within GeospatialFunctions
        'Works better in method found in GeospatialFunctions if stackTest segments has resolution for duplicate results then both methods should give same result.

        Dim radCircumscribesExtent As Double
        ' The ray's length is set from the diagonal of this line's extent, so from a point inside
        ' that box it reaches across the whole line.
        radCircumscribesExtent = ((MaxX - MinX) ^ 2 + (MaxY - MinY) ^ 2) ^ 0.5
        Dim pointM2 As PointM
        pointM2 = vector.UnitVector.Ratio(radCircumscribesExtent)
        Dim pointM3 As PointM
        pointM3 = ptM.Translate(pointM2)
        Dim seg1 As New SegmentM(ptM, pointM3)
        Dim nearestPOP As PointOnPolyline = Nothing
        'must be prebuilt or will be a forever problem becuase segment intersectsALLOCATES a point classx
        Dim nearestDistance As Double = Double.MaxValue
        Dim intersectX, intersectY, thisFraction, otherFraction As Double
        For i As Integer = 0 To Me.SegmentCount() - 1
            Dim seg2 As SegmentM = Me.Segment(i)
            'as written the code takes the intersetion line segment intersecting my line first
            'as apposed to the nearest segment.  Meaning "sloped" convex polygon
            'can give wrong point, or minum distance technique used here can give wrong point.
            'Perpendicular lines at the the ends of the starting line can change the effect a little.
            'Imagine a very narrow engough convex polygon.
            'The effect is removed by stacking the intersection segments and using the
            'minimum distance tecnique. Until more demands for speed are made the
            'deluxe stacking the intersections technique is not used.
            If seg2.Intersects(seg1, intersectX, intersectY, thisFraction, otherFraction, tolerance) AndAlso
               otherFraction < nearestDistance Then
                nearestPOP = New PointOnPolyline(seg2.PointAtFraction(thisFraction), i, thisFraction)
                nearestDistance = otherFraction
            End If
        Next
        ' When the ray crosses nothing, the plain nearest point is returned instead.
        If nearestDistance = Double.MaxValue Then Return NearestPointOnPolyline(ptM)

        Return nearestPOP
    End Function

    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        'Culled this from segment spatial index representation version
        'based on SegmentM.Intersects, where the nearness check happens first,
        'then segment.Intersects(segment), which is the actual point-on-segment check.
        'Presumably this is because the actual check can handle colinear tests without
        'needing a nearness requirement; it can check the dot product and just needs
        'an epsilon zero check
        For i As Integer = 0 To SegmentCount() - 1
            ' True when any segment lies within nearDistance of the point, using each segment's
            ' own point test.
            If Segment(i).Intersects(PointM, nearDistance) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Function Intersects(extent As Extent) As Boolean
        For i As Integer = 0 To SegmentCount() - 1
            If Segment(i).Intersects(extent) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Position at the start of segment 0, or Nothing for an empty line.
    ''' </summary>
    Public Function FirstPointOnPolyline() As PointOnPolyline
        If Count = 0 Then Return Nothing
        Return New PointOnPolyline(_pointM.First, 0, 0.0)
    End Function

    Public Function LastPointOnPolyline() As PointOnPolyline
        If Count = 0 Then Return Nothing
        ' Given as the end (fraction 1) of the last segment.
        Return New PointOnPolyline(_pointM.Last, SegmentCount() - 1, 1.0)
    End Function

    Public Function Midpoint() As PointOnPolyline
        Return PointAtFraction(0.5)
    End Function

    ''' <summary>
    ''' With segment lengths 3, 4 and 5 and fraction 0.5, the target is 6. The cumulative length
    ''' reaches 7 on segment 1, so the result is segment 1 at fraction (6 - 3) / 4 = 0.75.
    ''' </summary>
    Public Function PointAtFraction(fraction As Double) As PointOnPolyline
        If fraction <= 0 Then Return FirstPointOnPolyline()
        If fraction >= 1 Then Return LastPointOnPolyline()

        Dim startLength As Double = 0.0
        fraction = Utilities.Math.GetInRange(fraction, 0, 1)
        Dim segStartLength As Double
        Dim segLength As Double
        Dim distance As Double = Length * fraction
        For i As Integer = 0 To SegmentCount() - 1
            segStartLength = startLength
            segLength = Segment(i).Length
            startLength += segLength
            If startLength >= distance Then
                Dim segmentFraction As Double = (distance - segStartLength) / segLength
                Return New PointOnPolyline(Segment(i).PointAtFraction(segmentFraction),
                                           i,
                                           segmentFraction)
            End If
        Next
        Return LastPointOnPolyline()
    End Function

    Public Function PointAtDistance(distance As Double) As PointOnPolyline
        Return PointAtDistanceInternal(distance)
    End Function

    ''' <summary>
    ''' runningSum must be the value returned alongside lastPop by an earlier call, that is, the
    ''' length up to the start of lastPop's segment. Any other value shifts the result.
    ''' </summary>
    Public Function PointAtDistance(distance As Double,
                                    lastPop As PointOnPolyline,
                                    ByRef runningSum As Double) As PointOnPolyline

        Return PointAtDistanceInternal(distance, runningSum, lastPop.SegmentIndex)
    End Function

    Private Function PointAtDistanceInternal(distance As Double,
                                             Optional ByRef sum As Double = 0,
                                             Optional segStartIdx As Integer = 0) _
                                             As PointOnPolyline
        ' Distances outside the line are clamped to its ends.
        If distance <= 0 Then Return FirstPointOnPolyline()
        If distance >= Length Then Return LastPointOnPolyline()

        Dim iterSegLength As Double
        Dim segStartSum As Double = sum
        For i As Integer = segStartIdx To SegmentCount() - 1
            segStartSum = sum
            iterSegLength = Segment(i).Length
            sum += iterSegLength
            If sum >= distance Then
                Dim segFract As Double = (distance - segStartSum) / iterSegLength

                'the running sum is returned as the start of the segment holding the point,
                'so the next search can resume from that segment
                sum = segStartSum
                Return New PointOnPolyline(Segment(i).PointAtFraction(segFract),
                                           i,
                                           segFract)
            End If
        Next
        Return LastPointOnPolyline()
    End Function

    ''' <summary>
    ''' distances must be ascending. A distance equal to a segment's end is placed on that segment
    ''' at fraction 1. Entries past the line's length are filled with the last position, so the
    ''' output always has one entry per distance.
    ''' </summary>
    Public Function PointsAtDistancesSorted(distances As List(Of Double)) As List(Of PointOnPolyline)
        Dim pops As New List(Of PointOnPolyline)(distances.Count)
        If distances.IsNullOrEmpty Then Return pops
        Dim startLength As Double = 0
        Dim nextPointI As Integer = 0
        Dim nextDistance As Double = distances.First
        For i As Integer = 0 To SegmentCount() - 1
            Dim segStartLength As Double = startLength
            Dim seg As SegmentM = Segment(i)
            Dim segLength As Double = seg.Length
            startLength += segLength
            Do Until startLength < nextDistance
                Dim segFraction As Double = (nextDistance - segStartLength) / segLength
                Dim pop As PointOnPolyline = New PointOnPolyline(seg.PointAtFraction(segFraction), i, segFraction)
                pops.Add(pop)
                nextPointI += 1
                If nextPointI = distances.Count Then Exit For
                nextDistance = distances(nextPointI)
            Loop
        Next
        Dim lastPop As PointOnPolyline = LastPointOnPolyline()
        Do Until distances.Count <= pops.Count
            pops.Add(lastPop)
        Loop
        Return pops
    End Function

    ''' <summary>
    ''' Returns a list of evenly spaced points targeted at the approximate length with no repeating attributes
    ''' </summary>
    ''' <param name="approxSplitLength">Approximate length.  Actual length will split line into equal distances.</param>
    ''' <param name="actualSplitLength">New length from evenly distributed lines</param>
    ''' <returns></returns>
    Public Function SplitLineEvenly(approxSplitLength As Double, Optional ByRef actualSplitLength As Double = 0.0) As List(Of PointOnPolyline)
        ' CInt rounds to the nearest whole number. For length 100 and approximate 30, that gives 3
        ' splits of 33.33. If rounding stops SplitLineExactly short of the end, the last position
        ' is added to make 4 points.
        Dim numberOfSplits As Integer = CInt(Length / approxSplitLength)
        If numberOfSplits <= 1 Then
            actualSplitLength = Length
            ' A line shorter than about 1.5 times the requested length gives just its two ends.
            Dim pops As List(Of PointOnPolyline) = {FirstPointOnPolyline(), LastPointOnPolyline()}.ToList
            Return pops
        Else
            actualSplitLength = Length / numberOfSplits
            Dim pops As List(Of PointOnPolyline) = SplitLineExactly(actualSplitLength)
            If pops.Count <> numberOfSplits + 1 Then
                pops.Add(LastPointOnPolyline)
            End If
            Return pops
        End If
    End Function

    ''' <summary>
    ''' Returns a list of evenly spaced points with the defined length between, with the exception of the first and last length not being evenly divisible by the pointsSpacing
    ''' </summary>
    ''' <param name="addLastPoint">Add last point if original point does not considering floating point rounding error.</param>
    Public Function SplitLineExactly(splitLength As Double, Optional addLastPoint As Boolean = False) As List(Of PointOnPolyline)
        ' A non-positive spacing gives an empty list instead of looping without end.
        If splitLength <= 0 Then Return New List(Of PointOnPolyline)
        Dim length As Double = Me.Length
        Dim estimatedIntervals As Integer = CInt(Math.Ceiling(length / splitLength) + 1)
        Dim splitPts As New List(Of PointOnPolyline)(estimatedIntervals)
        splitPts.Add(FirstPointOnPolyline())

        Dim startLength As Double = 0
        Dim segStartLength As Double = 0
        Dim nextStopSpacing As Double = splitLength
        For i As Integer = 0 To SegmentCount() - 1
            segStartLength = startLength
            Dim seg As SegmentM = Segment(i)
            Dim segLength As Double = seg.Length
            startLength += segLength
            ' For length 25 and spacing 10, stops are placed at 10 and 20. The loop ends once the
            ' next stop, 30, exceeds the length, so the final point is added only when
            ' addLastPoint is set.
            Do Until startLength < nextStopSpacing
                Dim segmentFraction As Double = (nextStopSpacing - segStartLength) / segLength
                Dim pop As PointOnPolyline = New PointOnPolyline(seg.PointAtFraction(segmentFraction), i, segmentFraction)
                splitPts.Add(pop)
                nextStopSpacing += splitLength
                If nextStopSpacing > length Then Exit For
            Loop
        Next

        If addLastPoint Then
            ' The 0.0001 gap stops a second point from being added when the last stop already
            ' lands on the end through rounding.
            If splitPts.Last.PointM.DistanceTo(LastPointOnPolyline.PointM) > 0.0001 Then
                splitPts.Add(LastPointOnPolyline)
            End If
        End If

        Return splitPts
    End Function

    Public Function SplitLineTargetValues(splitLengthDivisor As Double) As List(Of PointOnPolyline)
        ' Unlike SplitLineEvenly, the spacing is kept exactly and only the final piece is shorter.
        ' For length 25 and divisor 10, this gives 0, 10, 20 and the end point 25.
        Dim numberOfSplits As Integer = CInt(Math.Ceiling(Length / splitLengthDivisor))
        If numberOfSplits <= 1 Then
            Dim pops As List(Of PointOnPolyline) = {FirstPointOnPolyline(), LastPointOnPolyline()}.ToList
            Return pops
        Else
            Dim pops As List(Of PointOnPolyline) = SplitLineExactly(splitLengthDivisor, True)
            Return pops
        End If
    End Function

    ''' <summary>
    ''' Fractions of exactly 0 or 1 return the stored vertex without interpolation. segIndex is used
    ''' directly as a point index, which matches global segments only for single-part lines.
    ''' </summary>
    Public Function PointMOnLine(segIndex As Integer, fraction As Double) As PointM
        If fraction = 0 Then
            Return _pointM(segIndex)
        ElseIf fraction = 1 Then
            Return _pointM(segIndex + 1)
        End If
        Return Segment(segIndex).PointAtFraction(fraction)
    End Function

    Public Overrides Function ToString() As String
        Return "Polyline" & PointLabel(HasZ, HasM)
    End Function

    Protected Overrides Function ToSString(separatorCharacter As String, pointSeparatorCharacter As String,
                                           xyFormat As String, zmFormat As String) As String

        ' Points within a part are joined by one point separator, and parts are joined by two, so
        ' a reader can tell where each part ends.
        Dim ds As New StringBuilder
        For p As Integer = 0 To PartsCount - 1
            If p > 0 Then
                ds.Append(pointSeparatorCharacter + pointSeparatorCharacter)
            End If
            For i As Integer = PartStartIndex(p) To PartEndIndex(p)
                ds.Append(_pointM(i).ToSString(separatorCharacter, xyFormat, zmFormat, True, True))
                If i < PartEndIndex(p) Then
                    ds.Append(pointSeparatorCharacter)
                End If
            Next
        Next
        Return ds.ToString
    End Function

    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return _UsesPen
        End Get
    End Property

    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return _UsesBrush
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    ''' <summary>
    ''' Aims for ticks about 100 cells apart, then rounds to 1, 2.5, 5 or 10 times a power of ten. A
    ''' cell size of 3 gives 300, which scales to 3, snaps to 2.5 and gives major ticks of 250 and
    ''' minor ticks of 50.
    ''' </summary>
    Private Sub ComputeBestTickSizes(raster As RasterM, ByRef majorTickDistance As Double, ByRef minorTickDistance As Double)
        Dim length As Double = Me.Length

        Dim desiredTickDistance As Double = 100 * raster.CellSize
        Dim scale As Double = 10 ^ Math.Floor(Math.Log10(desiredTickDistance))
        Dim actualCalcVar As Double = desiredTickDistance / scale
        ' Static, so the same candidate array is kept across all calls.
        Static possibleValues As Single() = {1.0, 2.5, 5.0, 10.0}
        Dim minDif As Single = Single.MaxValue
        Dim best As Single = Nothing
        For Each value As Single In possibleValues
            Dim dif As Single = CSng(Math.Abs(actualCalcVar - value))
            If dif < minDif Then
                minDif = dif
                best = value
            End If
        Next
        majorTickDistance = best * scale
        minorTickDistance = majorTickDistance / MajorMinorTickRatio
    End Sub

    ''' <summary>
    ''' The returned count rises by one for each tenfold drop in tick spacing. A spacing of 250
    ''' gives 1 and a spacing of 0.5 gives 4.
    ''' </summary>
    Friend Shared Function ComputeBestRoundingDisplay(majorTickDist As Double) As Integer
        If majorTickDist > 1000 Then Return 0
        If majorTickDist > 100 Then Return 1
        If majorTickDist > 10 Then Return 2
        If majorTickDist > 1 Then Return 3
        If majorTickDist > 0.1 Then Return 4
        If majorTickDist > 0.01 Then Return 5
        Return 6
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function

    ''' <summary>
    ''' Shared so the options can be listed without an instance. The instance override below returns
    ''' the same list.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Dim options As New List(Of PlotOption)
        options.Add(New PlotOption(sDirectionalArrows, "", False))
        options.Add(New PlotOption(sDrawStationingTicks, "", False))
        options.Add(New PlotOption(sDrawPoints, "", False))
        options.Add(New PlotOption(sLabelPoints, "", False))
        options.Add(New PlotOption(sLabelSegments, "", False))
        Return options
    End Function

    ''' <summary>
    ''' Returns an editable wrapper around this polyline rather than a copy of its points.
    ''' </summary>
    Public Overrides Function GetMutableView() As IEditableFeature
        Return New PolylineEditable(Me)
    End Function

End Class
