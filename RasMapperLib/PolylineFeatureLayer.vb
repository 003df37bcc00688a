''' <summary>
''' Stores polyline features and keeps Count and Length attributes filled from each line. A segment
''' spatial index, keyed by (feature index, segment index) tuples, is built lazily. It is dropped
''' whenever the feature table is cleared or a feature changes, so the next query rebuilds it.
''' SpatialIntersect runs the segments of a query line against that index. It merges hits at shared
''' vertices and returns them ordered along the query line. The point and extent queries use the
''' index only to find candidates, then apply the row filter, an exact intersection test and
''' FeatureIsHitTestable.
''' </summary>
Public Class PolylineFeatureLayer
    Inherits FeatureLayer
    Implements IProvidePolyline

    Const sCount As String = "Count"
    Const sLength As String = "Length"
    Const sParts As String = "Parts"

    'Public Properties
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            ' An empty stored name falls back to a default: "Profile Line" when the layer is named
            ' exactly "Profile Lines", otherwise "Line"; setting "" restores this fallback.
            If String.IsNullOrEmpty(_simpleFeatureTypeName) Then
                If Name = "Profile Lines" Then
                    Return "Profile Line"
                Else
                    Return "Line"
                End If
            Else
                Return _simpleFeatureTypeName
            End If
        End Get
        Set(value As String)
            _simpleFeatureTypeName = value
        End Set
    End Property
    Dim _simpleFeatureTypeName As String = ""
    Public Overrides ReadOnly Property CanRemove() As Boolean
        Get
            Return _CanRemove
        End Get
    End Property
    Dim _CanRemove As Boolean = True
    Public Overrides ReadOnly Property CanRename() As Boolean
        Get
            Return _CanRename
        End Get
    End Property
    Dim _CanRename As Boolean = True
    Public Sub New()
        MyBase.New("Polyline Layer")
    End Sub
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
    ''' <summary>
    ''' This is the only constructor that can turn off removing or renaming; the others keep both
    ''' flags True.
    ''' </summary>
    Public Sub New(name As String, filename As String, Optional canRemove As Boolean = True, Optional canRename As Boolean = True)
        MyBase.New(name, filename)
        _CanRemove = canRemove
        _CanRename = canRename
    End Sub
    Protected Overrides Sub LoadDefaultAttributeColumns()
        ' The Count and Length columns are added grayed out, and their values are written per
        ' feature by ResetFeatureAttributes.
        MyBase.LoadDefaultAttributeColumns()
        'Just making sure...
        Me.AddAttributeColumn(sCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sLength, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        options.AddRange(RasMapperLib.Polyline.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options

    End Function

    ''' <summary>
    ''' Default property, so layer(i) is the same as GetPolyline(i).
    ''' </summary>
    Default Public ReadOnly Property Polyline(index As Integer) As Polyline
        Get
            Return GetPolyline(index)
        End Get
    End Property
    Public Function GetPolyline(fid As Integer) As Polyline Implements IProvidePolyline.GetPolyline
        ' A missing or non-polyline feature yields Polyline.NullPolyline through
        ' ResolveNullFeature instead of a cast result of Nothing.
        Dim val As Polyline = TryCast(Feature(fid), Polyline)
        If val Is Nothing Then
            Return ResolveNullFeature()
        Else
            Return val
        End If
    End Function
    Public Overrides Function ResolveNullFeature() As Feature
        Return RasMapperLib.Polyline.NullPolyline
    End Function

    Public Function GetSegmentSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer))
        Return EnsurePolylineSpatialIndex()
    End Function
    Public Function SpatialIntersect(polyline As Polyline) As List(Of PolylineIntersection)
        ' The -1 is recorded as the B polyline index in every result, marking the query line as
        ' not being a feature of this layer.
        Return SpatialIntersect(-1, polyline)
    End Function
    Public Function SpatialIntersect(polylineIndex As Integer, polyline As Polyline) As List(Of PolylineIntersection)
        Dim si As SpatialIndex(Of Tuple(Of Integer, Integer)) = EnsurePolylineSpatialIndex()
        Dim ints As New List(Of PolylineIntersection)
        If si Is Nothing Then
            Return ints
        End If

        Dim ptA As Polyline
        ' Caches the last fetched A polyline so that consecutive hits on the same feature skip
        ' GetPolyline; starting at -1 forces a fetch on the first hit.
        Dim ptAIndex As Integer = -1
        For bSegIndex = 0 To polyline.SegmentCount - 1
            Dim bSeg As SegmentM = polyline.Segment(bSegIndex)
            ' The index may return the same (feature, segment) pair more than once; the
            ' per-B-segment HashSet below keeps only its first intersection.
            Dim segmsB As List(Of Tuple(Of Integer, Integer)) = si.GetElementsWithDupes(bSeg)
            Dim ptSegPairs As New HashSet(Of Tuple(Of Integer, Integer))

            'Find all segments which intersect the segment b
            For i = 0 To segmsB.Count - 1
                Dim aPolyIndex As Integer = segmsB(i).Item1
                Dim aSegIndex As Integer = segmsB(i).Item2
                If aPolyIndex <> ptAIndex Then
                    ptA = GetPolyline(aPolyIndex)
                    ptAIndex = aPolyIndex
                End If
                Dim aSeg As SegmentM = ptA.Segment(aSegIndex)
                Dim xI As Double, yI As Double
                Dim bFrac As Double, aFrac As Double
                ' The tolerance is 1e-6; the fractions locate the crossing on each segment, and
                ' the checks below treat 0 and 1 as the segment ends.
                If aSeg.Intersects(bSeg, xI, yI, aFrac, bFrac, 0.000001) Then
                    If ptSegPairs.Add(segmsB(i)) Then
                        Dim eq As Func(Of Double, Double, Boolean) = Function(a As Double, b As Double) Math.Abs(a - b) < 0.000001F

                        'need to check if the preceding or the following segment also has a matching segment intersecting at its start/end. If so, keep that one.
                        If eq(aFrac, 1.0) Then
                            ' A crossing exactly at a vertex is found twice, at fraction 1 of A
                            ' segment k and fraction 0 of segment k+1. For example, if B passes
                            ' through the vertex between A segments 2 and 3, whichever of the two
                            ' is reached second is dropped. Only hits already in the list are
                            ' checked, so the first one found is kept.
                            If (From int As PolylineIntersection In ints
                                Where int.APolylineIndex = aPolyIndex AndAlso
                                      int.ASegmentIndex = aSegIndex + 1 AndAlso
                                      eq(int.AFraction, 0.0)).Count > 0 Then Continue For
                        ElseIf eq(aFrac, 0.0) AndAlso (From int As PolylineIntersection In ints
                                                       Where int.APolylineIndex = aPolyIndex AndAlso
                                                             int.ASegmentIndex = aSegIndex - 1 AndAlso
                                                             eq(int.AFraction, 1.0)).Count > 0 Then
                            Continue For
                        End If

                        If eq(bFrac, 1.0) Then
                            ' The same vertex merge is applied on the B side, matching on the
                            ' adjacent B segment index regardless of which A polyline that earlier
                            ' hit belongs to.
                            If (From int As PolylineIntersection In ints
                                Where int.BSegmentIndex = bSegIndex + 1 AndAlso
                                      eq(int.BFraction, 0.0)).Count > 0 Then Continue For
                        ElseIf eq(bFrac, 0.0) AndAlso (From int As PolylineIntersection In ints
                                                       Where int.BSegmentIndex = bSegIndex - 1 AndAlso
                                                             eq(int.BFraction, 1.0)).Count > 0 Then
                            Continue For
                        End If

                        ints.Add(New PolylineIntersection(New PointM(xI, yI), aPolyIndex, aSegIndex, aFrac, polylineIndex, bSegIndex, bFrac))
                    End If
                End If

            Next
        Next
        ' Sorting by B segment and then by fraction orders hits along the query line: (1,0.7),
        ' (0,0.9), (1,0.2) becomes (0,0.9), (1,0.2), (1,0.7).
        Return ints.OrderBy(Function(int As PolylineIntersection) int.BSegmentIndex).ThenBy(Function(int As PolylineIntersection) int.BFraction).ToList
    End Function

    Private Function EnsurePolylineSpatialIndex() As SpatialIndex(Of Tuple(Of Integer, Integer))
        If _spatialIndexPolylines Is Nothing Then
            ' Built from the layer's polyline features and cached until OnFeatureTableCleared or
            ' OnFeatureChanged clears it.
            _spatialIndexPolylines = SpatialIndex.GetSegmentSpatialIndex(Me.FeaturesOfType(Of Polyline)().ToList, Nothing)
        End If
        Return _spatialIndexPolylines
    End Function
    Private _spatialIndexPolylines As SpatialIndex(Of Tuple(Of Integer, Integer))

    Public Function CopyToMultiPartPolyline() As Polyline
        ' An empty layer returns Nothing rather than an empty polyline.
        If FeatureCount() = 0 Then Return Nothing
        Dim pts As New PointMs
        Dim indexes As New List(Of Integer)
        For Each line As Polyline In Polylines()
            ' Each part starts at the point count before its points are copied: lines of 3 and 4
            ' points give part starts {0, 3} over 7 points.
            indexes.Add(pts.Count)
            line.CopyTo(pts)
        Next
        Return New Polyline(pts, indexes)
    End Function

#Region " Manage Changes to Underlying Data"
    Protected Overrides Sub OnFeatureTableCleared()
        MyBase.OnFeatureTableCleared()
        ' Clearing the cache forces EnsurePolylineSpatialIndex to rebuild from the current
        ' features on the next query.
        _spatialIndexPolylines = Nothing
    End Sub
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        _spatialIndexPolylines = Nothing
    End Sub
#End Region


#Region " Deactivated Feature Types"
    'Non Deactivated Functions
    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(Polyline)}.ToList
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        ' These two assignments fill the grayed-out columns added in LoadDefaultAttributeColumns.
        FeatureRow(fid).Item(sCount) = GetPolyline(fid).Count
        FeatureRow(fid).Item(sLength) = GetPolyline(fid).Length
    End Sub
    Public Sub SetToNamedEditor()
        _overrideNamedEditor = True
    End Sub
    Dim _overrideNamedEditor As Boolean = False

    Overrides Function SpatialQueryFID(pt As PointM, dist As Double) As Integer
        ' The early exit checks the filtered count, so a layer whose features are all filtered out
        ' returns -1 without touching the index.
        If FilteredFeatureCount() = 0 Then Return -1
        'Perform a spatial query using the underlying spatial index
        Dim ptsM As List(Of Tuple(Of Integer, Integer)) = EnsurePolylineSpatialIndex.GetElements(pt, dist, True)
        If ptsM.Count > 0 Then
            Dim minDist As Double = Double.MaxValue
            Dim minFid As Integer = -1
            'Loop through points returned by the query (but do not repeat a point)
            Dim foundIndexes As New HashSet(Of Integer)
            ptsM.OrderByDescending(Function(x As Tuple(Of Integer, Integer)) x.Item1)
            For Each vertexPair As Tuple(Of Integer, Integer) In ptsM
                If (FeatureRowFilter Is Nothing) OrElse FeatureRowFilter(FeatureRow(vertexPair.Item1)) Then
                    If Not foundIndexes.Contains(vertexPair.Item1) Then 'don't repeat
                        Dim dCheck As Double = GetPolyline(vertexPair.Item1).DistanceToPoint(pt)
                        Dim doesInt As Boolean = GetPolyline(vertexPair.Item1).Intersects(pt, dist)
                        ' Keeps the nearest candidate that truly lies within dist and is
                        ' hit-testable; for example, features at distances 2.0 and 0.5 give the
                        ' 0.5 one. Because of the strict <, a tie keeps the one found first.
                        If doesInt AndAlso FeatureIsHitTestable(vertexPair.Item1) AndAlso dCheck < minDist Then
                            minFid = vertexPair.Item1
                            minDist = dCheck
                        End If
                        foundIndexes.Add(vertexPair.Item1)
                    End If
                End If
            Next
            Return minFid
        Else
            Return -1
        End If
    End Function
    Overrides Function SpatialQueryFID(ext As Extent) As Integer

        If FeatureCount() = 0 Then Return -1
        Dim ptsM As List(Of Tuple(Of Integer, Integer)) = EnsurePolylineSpatialIndex.GetElements(ext, True)
        ptsM.OrderByDescending(Function(x As Tuple(Of Integer, Integer)) x.Item1)
        If ptsM.Count > 0 Then
            Dim count As Integer = -1
            ' Unlike the point query, this returns the first qualifying feature in index order,
            ' not the nearest one.
            For Each vertexPair As Tuple(Of Integer, Integer) In ptsM
                If (FeatureRowFilter Is Nothing) OrElse FeatureRowFilter(FeatureRow(vertexPair.Item1)) Then
                    If GetPolyline(vertexPair.Item1).Intersects(ext) AndAlso FeatureIsHitTestable(vertexPair.Item1) Then
                        Return vertexPair.Item1
                    End If
                    count += 1
                End If
            Next
            Return -1
        Else
            Return -1
        End If
    End Function
    Overrides Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        If FeatureCount() = 0 Then Return New List(Of Integer)
        Dim pointIds As List(Of Tuple(Of Integer, Integer)) = EnsurePolylineSpatialIndex.GetElements(ext, True)
        ' Distinct collapses the per-segment entries to one id per feature before the exact extent
        ' test and the filter are applied.
        Return (From x As Tuple(Of Integer, Integer) In pointIds
                Select x.Item1
                Distinct).Where(
                Function(x)
                    If FeatureRowFilter IsNot Nothing Then
                        Return FeatureRowFilter(FeatureRow(x)) AndAlso GetPolyline(x).Intersects(ext) AndAlso FeatureIsHitTestable(x)
                    Else
                        Return GetPolyline(x).Intersects(ext) AndAlso FeatureIsHitTestable(x)
                    End If
                End Function).ToList
    End Function
    Overrides Function SpatialQueryFIDs(pt As PointM, dist As Double) As List(Of Integer)
        If FeatureCount() = 0 Then Return New List(Of Integer)
        Dim pointIds As List(Of Tuple(Of Integer, Integer)) = EnsurePolylineSpatialIndex.GetElements(pt, dist, True)
        Return (From x As Tuple(Of Integer, Integer) In pointIds
                Select x.Item1
                Distinct).Where(
                Function(x)
                    Dim distToPt As Double = GetPolyline(x).DistanceToPoint(pt)
                    If FeatureRowFilter IsNot Nothing Then
                        ' A candidate from the index is kept only if the full polyline intersects
                        ' the dist-radius test at pt, passes the row filter when one is set, and
                        ' is hit-testable.
                        Return GetPolyline(x).Intersects(pt, dist) AndAlso FeatureRowFilter(FeatureRow(x)) AndAlso FeatureIsHitTestable(x)
                    Else
                        Return GetPolyline(x).Intersects(pt, dist) AndAlso FeatureIsHitTestable(x)
                    End If
                End Function).ToList
    End Function
#End Region

    Public Iterator Function Polylines() As IEnumerable(Of Polyline)
        ' Yields lazily through GetPolyline, so any non-polyline feature appears as NullPolyline.
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetPolyline(i)
        Next
    End Function

End Class
