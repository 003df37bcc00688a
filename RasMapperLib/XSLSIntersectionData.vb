' Lazily caches where each cross-section (XS) polyline crosses the longitudinal (LS) polylines,
' and the same crossings regrouped per LS polyline. Each cache stores the FeatureChangedCount of
' both layers at build time and is rebuilt on next access when either count differs. The XS cache
' is computed in parallel against the LS segment spatial index. The LS cache is derived from the
' XS cache, so building it first brings the XS cache up to date.
Imports Geospatial.Core

''' <summary>
''' Data object for an XS layer and an LS layer with an intersection lookup.
''' </summary>
Public Class XSLSIntersectionData
    Private _xs As PolylineFeatureLayer
    Private _ls As PolylineFeatureLayer
    Public Sub New(xs As PolylineFeatureLayer, longitudinalLayer As PolylineFeatureLayer)
        _ls = longitudinalLayer
        _xs = xs
    End Sub

    Private _xsIntersections() As List(Of PolylineIntersection)
    ''' <summary>
    ''' Counter snapshots from the last XS build; -1 until the first build.
    ''' </summary>
    Private _xsChangeCountCross As Long = -1
    Private _lsChangeCountCross As Long = -1
    Private _xsLock As New Object()
    Public Function XSIntersections(xsIdx As Integer) As List(Of PolylineIntersection)
        EnsureXSIntersections()
        ' Returns the cached list itself, not a copy.
        Return _xsIntersections(xsIdx)
    End Function

    Public Function GetAllXSIntersections() As List(Of PolylineIntersection)()
        EnsureXSIntersections()
        ' Each list is copied, so callers cannot change the cached lists.
        Return (From lst In _xsIntersections Select lst.ToList).ToArray
    End Function

    Private Sub EnsureXSIntersections()
        SyncLock _xsLock
            ' Rebuilds on first use or when either layer has changed since the snapshot; the lock
            ' stops concurrent callers from rebuilding at the same time.
            If _xsIntersections Is Nothing OrElse _xs.FeatureChangedCount <> _xsChangeCountCross OrElse _ls.FeatureChangedCount <> _lsChangeCountCross Then
                RecomputeXSIntersectionList()
            End If
        End SyncLock
    End Sub

    Private Sub RecomputeXSIntersectionList()
        ' Counters are taken before the work, so a change made during the rebuild leaves them
        ' stale and triggers another rebuild on next access.
        _xsChangeCountCross = _xs.FeatureChangedCount
        _lsChangeCountCross = _ls.FeatureChangedCount
        ' forces GetsegmentSpatialIndex to be built (thread safe)
        Dim workQueue = _ls.GetSegmentSpatialIndex()

        _xs.FeatureTable()
        _ls.FeatureTable()
        ' Sized from the XS row count; each parallel iteration writes only its own slot, so the
        ' slots need no further locking.
        ReDim Preserve _xsIntersections(0 To _xs.FeatureTable.Rows.Count - 1)

        Threading.Tasks.Parallel.For(0, _xs.FeatureCount, Sub(xsLoopIdx As Integer)
                                                              Dim xs = _xs.GetPolyline(xsLoopIdx)
                                                              _xsIntersections(xsLoopIdx) = _ls.SpatialIntersect(xsLoopIdx, xs)
                                                          End Sub)

    End Sub

    Private _lsIntersections() As List(Of PolylineIntersection)
    Private _xsChangeCountLongitudinal As Long = -1
    Private _lsChangeCountLongitudinal As Long = -1
    Private _lsLock As New Object

    Public Function LSIntersections(lsid As Integer) As List(Of PolylineIntersection)
        EnsureLSIntersections()
        Return _lsIntersections(lsid)
    End Function


    Private Sub EnsureLSIntersections()
        SyncLock _lsLock
            ' Locks are always taken LS then XS, and the XS path takes only the XS lock;
            ' RecomputeLSIntersectionList re-enters the XS lock on the same thread, which SyncLock
            ' allows.
            SyncLock _xsLock
                If _lsIntersections Is Nothing OrElse _xs.FeatureChangedCount <> _xsChangeCountLongitudinal OrElse _ls.FeatureChangedCount <> _lsChangeCountLongitudinal Then
                    RecomputeLSIntersectionList()
                End If
            End SyncLock
        End SyncLock
    End Sub

    Private Sub RecomputeLSIntersectionList()
        ' The LS lists are regrouped from the XS results, so those results are brought up to date first.
        Me.EnsureXSIntersections()
        _xsChangeCountLongitudinal = _xs.FeatureChangedCount
        _lsChangeCountLongitudinal = _ls.FeatureChangedCount

        ' Every LS slot gets a fresh list before regrouping, so results from an earlier build are
        ' not kept.
        ReDim Preserve _lsIntersections(_ls.FeatureCount - 1)
        For lsLoopIdx As Integer = 0 To _ls.FeatureCount - 1
            _lsIntersections(lsLoopIdx) = New List(Of PolylineIntersection)()
        Next

        For xsLoopIdx As Integer = 0 To _xs.FeatureCount - 1
            Dim lst = _xsIntersections(xsLoopIdx)
            For Each intersection In lst
                ' APolylineIndex is used as the LS feature index; e.g. if XS 0 and XS 3 both cross
                ' LS 2, the list for LS 2 receives both intersections.
                _lsIntersections(intersection.APolylineIndex).Add(intersection)
            Next
        Next

        For felsLoopIdx As Integer = 0 To _ls.FeatureTable.Rows.Count - 1
            ' Each LS list is then ordered with PolylineIntersection.CompareA.
            _lsIntersections(felsLoopIdx).Sort(AddressOf PolylineIntersection.CompareA)
        Next
    End Sub
End Class
