' Keeps a layer of point features together with a quadtree spatial index that maps locations to
' feature indices (FIDs); hit testing and rectangle selection use this index. EnsureQuadtree
' builds the index lazily over the layer extent, and OnFeatureChanged keeps it in step with edits.
' New points are inserted, moved points are removed and re-inserted, and deletions are either
' patched in place or trigger a full rebuild. Every query first calls EnsureQuadtree, then filters
' candidate FIDs through FeatureRowFilter and FeatureIsHitTestable. Points also round-trip through
' CSV text as X,Y,Z,M in the invariant culture.
Imports System.Drawing
Imports System.Globalization
Imports Geospatial
Imports Geospatial.DataStructures

Public Class PointFeatureLayer : Inherits FeatureLayer

    ''' <summary>
    ''' Stores FIDs keyed by point location. Nothing or NullQuadTree means no usable index yet, and
    ''' EnsureQuadtree rebuilds it in either case.
    ''' </summary>
    Private _quadtrees As QuadTree(Of Integer)

    Private alphaGradations As List(Of SolidBrush) = Nothing
    Private spatialIndexPolyPen As New Pen(Color.Black, 1)

    Sub New()
        MyBase.New("Point Layer")
    End Sub

    Sub New(name As String)
        MyBase.New(name)
    End Sub

    Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub


    Sub New(ByVal name As String, ftTable As DataTable)
        MyBase.New(name, ftTable)
    End Sub

    ''' <summary>
    ''' Returns True only when it has just built the tree, which tells OnFeatureChanged that the
    ''' tree already reflects the change. A tree left as NullQuadTree is rebuilt on every call, so a
    ''' layer with no valid extent re-scans its features each time.
    ''' </summary>
    Public Function EnsureQuadtree(ext As Extent) As Boolean
        Dim created As Boolean = False
        If _quadtrees Is Nothing OrElse _quadtrees.Equals(QuadTree(Of Integer).NullQuadTree) Then
            CreateQuadTree(ext)
            created = True
        End If
        Return created
    End Function

    Private Overloads Sub CreateQuadTree(ext As Extent)

        ' Recomputes the extent first so the tree covers the current features; the ext argument is
        ' used only when the layer has no extent of its own.
        Me.ComputeExtent()

        Dim layerExt As Extent = Me.Extent
        If layerExt Is Nothing Then layerExt = ext

        If layerExt Is Nothing OrElse Extent.IsNullOrInfinite(layerExt) Then
            _quadtrees = QuadTree(Of Integer).NullQuadTree
        Else
            _quadtrees = New QuadTree(Of Integer)(New Vectors.Point(layerExt.Left, layerExt.Bottom),
                                        New Vectors.Point(layerExt.Right, layerExt.Top),
                                        1024, 100, 4096)
        End If

        ' The value stored is the feature's position in the list, so stored FIDs go stale when
        ' earlier features are removed; the deletion branch of OnFeatureChanged handles that.
        For i As Integer = 0 To Me.FeatureCount - 1
            Dim p As Point = TryCast(Me.Feature(i), Point)

            ' Points with a NaN coordinate are left out, so spatial queries can never find them.
            If Not Double.IsNaN(p.X) AndAlso Not Double.IsNaN(p.Y) Then
                _quadtrees.Insert(p.X, p.Y, i)
            Else
                ' Skip this point
            End If

        Next

    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        Dim updateList As List(Of Integer) = args.FeatureIndicesChanged.ToList()

        ' A freshly built tree already contains the change, so inserting again here would add
        ' duplicate entries.
        If Me.EnsureQuadtree(Nothing) Then
            Exit Sub
        End If

        Select Case args.ChangeType
            Case FeatureChangedType.FeatureAdded
                Dim sw As Stopwatch = Stopwatch.StartNew()
                For Each updateIndex As Integer In updateList
                    Dim updatePoint As Point = TryCast(Feature(updateIndex), Point)
                    If Not Double.IsNaN(updatePoint.X) AndAlso Not Double.IsNaN(updatePoint.Y) Then
                        _quadtrees.Insert(updatePoint.X, updatePoint.Y, updateIndex)
                    End If
                Next
                sw.Stop()
            Case FeatureChangedType.FeatureDeleted


                Dim sw As Stopwatch = Stopwatch.StartNew()

                ' Compares the number deleted with the count before deletion. Deleting 1 of 10,000
                ' gives 0.0001, which is below the threshold, so the tree is patched; deleting 2
                ' of 10,000 gives 0.0002, so the tree is rebuilt.
                If updateList.Count / (Me.Features.Count + updateList.Count) < 0.000123 Then

                    For i As Integer = 0 To updateList.Count - 1
                        ' Pairs FeaturesDeleted(i) with FeatureIndicesChanged(i) by position, so
                        ' both lists must be in the same order.
                        Dim oldCoord As Feature = args.FeaturesDeleted(i)
                        Dim oldIdx As Integer = args.FeatureIndicesChanged(i)

                        Dim delPt As Point = TryCast(oldCoord, Point)
                        _quadtrees.RemoveCoordinate(delPt.X, delPt.Y)

                        ' Renumbers every stored FID at or above the deleted index to match the
                        ' shortened list; after deleting FID 5, stored 6 becomes 5 and stored 3
                        ' stays 3. Each deletion is applied in turn, so later indices are compared
                        ' with values that have already been shifted.
                        _quadtrees.ModifyKeysParallel(Function(oldidx2)
                                                          If (oldidx2 >= oldIdx) Then
                                                              'all of the fids will be reduced by 1
                                                              Return oldidx2 - 1
                                                          End If
                                                          Return oldidx2
                                                      End Function)
                    Next
                Else
                    If Me.Features.Count > 0 Then
                        Me.CreateQuadTree(Me.Extent)
                    Else
                        ' With no features left the index is dropped.
                        _quadtrees = Nothing
                    End If

                End If

                sw.Stop()
            Case FeatureChangedType.FeatureModified
                Dim sw2 As Stopwatch = Stopwatch.StartNew()

                ' A Translate lets the old location be rebuilt as the new location minus the
                ' delta; a point moved by (5, 2) to (105, 52) is removed at (100, 50). Without a
                ' transform, the entry is looked up at the current coordinates.
                Dim changedTransform As Translate = CType(args.ChangedTransform, Translate)
                For Each fid As Integer In updateList
                    Dim coord As Point = TryCast(Feature(fid), Point)
                    If changedTransform IsNot Nothing Then
                        ' The small tolerance and the fid together limit the removal to this
                        ' feature's own entry, even when other points lie at the same spot.
                        _quadtrees.RemoveCoordinate(coord.X - changedTransform.DeltaX, coord.Y - changedTransform.DeltaY, 0.00001, fid)
                    Else
                        _quadtrees.RemoveCoordinate(coord.X, coord.Y, 0.00001, fid)
                    End If
                    _quadtrees.Insert(coord.X, coord.Y, fid)
                Next


        End Select


    End Sub

    ''' <summary>
    ''' Scans every leaf bin for the largest stored FID, skipping bins with no items; returns -1
    ''' when the tree holds none.
    ''' </summary>
    Private Function FindHighestFIDInQuadTree() As Integer
        'For debugging purposes only
        Me.EnsureQuadtree(Nothing)
        Dim allLeafBins As List(Of Bin(Of Integer)) = Me._quadtrees.GetAllLeafBins()
        Dim maxIDFound As Integer = -1
        For Each leafBin As Bin(Of Integer) In allLeafBins
            If leafBin.Items Is Nothing Then Continue For
            For Each id As Integer In leafBin.Items
                If id > maxIDFound Then maxIDFound = id
            Next
        Next
        Return maxIDFound
    End Function

    ''' <summary>
    ''' When a feature is already open for vertex editing, the selection acts on the vertices of
    ''' that MultiPoint; otherwise whole points are picked from the quadtree. layerNeedsRedraw is
    ''' left False on every path. Returns False when the open feature is not a MultiPoint or the
    ''' extent has zero width or height.
    ''' </summary>
    Public Overrides Function SetSelection(ext As Extent, selectionMode As SelectionMode, selectionRange As SelectionRange, ByRef layerNeedsRedraw As Boolean) As Boolean
        layerNeedsRedraw = False
        Dim sw As Stopwatch = Stopwatch.StartNew()

        Dim openPoly As SelectedFeature = Me.SelectedFeatures.GetFirstOpenFeature()

        If openPoly IsNot Nothing Then

            Dim mp As MultiPoint = TryCast(Me.Feature(openPoly.FID), MultiPoint)
            If mp Is Nothing Then
                Return False
            End If
            mp.SelectPoints(ext, selectionMode, selectionRange, openPoly)

        Else

            ' Builds the index before the extent check, passing the selection box as fallback
            ' bounds in case the layer has no extent.
            Me.EnsureQuadtree(ext)

            If ext.Left = ext.Right OrElse ext.Top = ext.Bottom Then Return False

            Dim fids As List(Of Integer) = Me._quadtrees.GetAllValuesWithinRectangle(ext.Left, ext.Bottom,
                                                                      ext.Right, ext.Top)

            ' Set clears the selection and adds the hits, and with FirstOnly it keeps only the
            ' first FID the quadtree returns. Append adds every hit and ignores selectionRange.
            If selectionMode = SelectionMode.Set Then
                Me.SelectedFeatures.ClearSelection()

                For Each fid As Integer In fids
                    Dim sf As New SelectedFeature(fid, True)
                    Me.SelectedFeatures.Add(sf)
                    If selectionRange = SelectionRange.FirstOnly Then
                        Exit For
                    End If
                Next
            ElseIf selectionMode = SelectionMode.Append Then
                For Each fid As Integer In fids
                    Dim sf As New SelectedFeature(fid, True)
                    Me.SelectedFeatures.Add(sf)
                Next

            ElseIf selectionMode = SelectionMode.Deselect Then
                For Each fid As Integer In fids
                    Me.SelectedFeatures.Remove(fid)
                Next
            ElseIf selectionMode = SelectionMode.Toggle Then
                ' Toggle flips each hit on its own, so a box covering selected and unselected
                ' points swaps both groups.
                For Each fid As Integer In fids
                    If Me.SelectedFeatures.Contains(fid) Then
                        Me.SelectedFeatures.Remove(fid)
                    Else
                        Dim sf As New SelectedFeature(fid, True)
                        Me.SelectedFeatures.Add(sf)
                    End If
                Next
            Else
                Throw New NotImplementedException()
            End If


        End If
        sw.Stop()
        Dim count As Integer = Me.SelectedFeatures.Count
        Return True

    End Function

    ''' <summary>
    ''' Builds 34 black brushes whose alpha runs from 120 (30 * 4) to 252 (63 * 4) in steps of 4.
    ''' </summary>
    Private Sub InitializeAlphaGradations()
        Me.alphaGradations = New List(Of SolidBrush)
        For i As Integer = 30 To 63
            Me.alphaGradations.Add(New SolidBrush(Color.FromArgb(i * 4, Color.Black)))
        Next
    End Sub

    Public Overrides Function SpatialQueryFIDs(pt As PointM, dist As Double) As List(Of Integer)
        'If it is desired to change point hit testing to be based on pixels, then during HitTestClientMouse,
        'it should compute dist using wnd.VWHND.ConvertClientPixelLengthToWorldUnits(5)

        If Me.FeatureCount = 0 Then Return New List(Of Integer)()

        Dim L As New List(Of Integer)
        ' The index is built from the layer's own extent, not from the query point.
        Me.EnsureQuadtree(Me.Extent)
        If Me._quadtrees IsNot Nothing Then

            Dim fids As List(Of Integer) = Me._quadtrees.GetAllValuesWithinCircle(pt.X, pt.Y, dist)
            For Each fid As Integer In fids
                ' A FID is kept only if it passes the row filter (when one is set) and is
                ' hit-testable; results stay in the order the quadtree returns them.
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter(FeatureRow(fid)) Then
                    If Me.FeatureIsHitTestable(fid) Then
                        L.Add(fid)
                    End If
                End If
            Next


        End If

        Return L
    End Function

    Public Overrides Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        If Me.FeatureCount = 0 Then Return New List(Of Integer)()

        Dim L As New List(Of Integer)
        Me.EnsureQuadtree(Me.Extent)
        If Me._quadtrees IsNot Nothing Then

            Dim fids As List(Of Integer) = Me._quadtrees.GetAllValuesWithinRectangle(ext.Left, ext.Bottom,
                                                                                   ext.Right, ext.Top)

            For Each fid As Integer In fids
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter(FeatureRow(fid)) Then
                    If Me.FeatureIsHitTestable(fid) Then
                        L.Add(fid)
                    End If
                End If
            Next
        End If

        Return L

    End Function

    Public Overrides Function SpatialQueryFID(pt As PointM, dist As Double) As Integer
        If Me.FeatureCount = 0 Then Return -1

        Me.EnsureQuadtree(Me.Extent)
        If Me._quadtrees IsNot Nothing Then
            Dim fids As List(Of Integer) = Me._quadtrees.GetAllValuesWithinCircle(pt.X, pt.Y, dist)

            ' Sorting descending returns the highest qualifying FID, the latest in the list. Hits
            ' 3, 17 and 9 try 17 first. Negative values are skipped.
            fids = fids.OrderByDescending(Function(x) x).ToList()
            For Each fid As Integer In fids
                If fid < 0 Then Continue For
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter(FeatureRow(fid)) Then
                    If Me.FeatureIsHitTestable(fid) Then
                        Return fid
                    End If
                End If
            Next
        End If
        Return -1
    End Function

    Public Overrides Function SpatialQueryFID(ext As Extent) As Integer
        If Me.FeatureCount = 0 Then Return -1

        Me.EnsureQuadtree(Me.Extent)
        If Me._quadtrees IsNot Nothing Then
            Dim fids As List(Of Integer) = Me._quadtrees.GetAllValuesWithinRectangle(ext.Left, ext.Bottom,
                                                                                   ext.Right, ext.Top)
            ' Same choice of the highest FID as the circle overload, applied to a rectangle.
            fids = fids.OrderByDescending(Function(x) x).ToList()
            For Each fid As Integer In fids
                If fid < 0 Then Continue For
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter(FeatureRow(fid)) Then
                    If Me.FeatureIsHitTestable(fid) Then
                        Return fid
                    End If
                End If
            Next
        End If
        Return -1

    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim retOptions As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        ' Adds the point-specific options to the base options, passing DebugMode so that Point
        ' decides which options are offered.
        Dim ptOptions As List(Of PlotOption) = RasMapperLib.Point.GetAvailablePlotOptions(SharedData.DebugMode)
        retOptions.AddRange(ptOptions)

        Return retOptions
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Point
        Get
            Return Me.Point(index)
        End Get
    End Property

    Public Function Point(fid As Integer) As Point
        Return CType(Me.Feature(fid), Point)
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {
            GetType(Point)
        }.ToList()
    End Function

    ''' <summary>
    ''' Writes X,Y,Z,M. Numbers use the invariant culture, as does the parsing in CSVToFeature.
    ''' </summary>
    Protected Overrides Function FeatureToCSV(fId As Integer) As String
        Dim feature As Point = Me.Point(fId)

        If feature Is Nothing Then
            Return ""
        End If

        Dim csv As String = $"{feature.X.ToString(CultureInfo.InvariantCulture)}," &
                            $"{feature.Y.ToString(CultureInfo.InvariantCulture)}," &
                            $"{feature.Z.ToString(CultureInfo.InvariantCulture)}," &
                            $"{feature.M.ToString(CultureInfo.InvariantCulture)}"

        Return csv

    End Function

    ''' <summary>
    ''' Empty entries are dropped, so "1,,2" reads as X=1, Y=2, and fewer than two values give
    ''' Nothing. A missing Z or M stays NaN, but an unparsable one becomes 0 because TryParse writes
    ''' 0 when it fails. M is read only when there are exactly four values, so with five it stays
    ''' NaN.
    ''' </summary>
    Protected Overrides Function CSVToFeature(featureCSV As String, typeName As String) As Feature
        Dim splitVals As String() = featureCSV.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        If splitVals.Length < 2 Then Return Nothing
        Dim x As Double
        Dim y As Double
        Dim z As Double = Double.NaN
        Dim m As Double = Double.NaN
        If Double.TryParse(splitVals(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, x) AndAlso Double.TryParse(splitVals(1), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, y) Then
            If splitVals.Length >= 3 Then
                Double.TryParse(splitVals(2), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, z)
            End If
            If splitVals.Length = 4 Then
                Double.TryParse(splitVals(3), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, m)
            End If
            Return New Point(x, y, z, m)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Like Piers, it reads FeatureCount once and yields each point by index.
    ''' </summary>
    Public Iterator Function Points() As IEnumerable(Of Point)
        For i As Integer = 0 To Me.FeatureCount - 1
            Yield Me.Point(i)
        Next
    End Function

End Class
