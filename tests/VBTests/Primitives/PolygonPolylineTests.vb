Imports RasMapperLib
Imports Xunit

Namespace Primitives

    Public Class PolygonPolylineTests

        ''' <summary>
        ''' A 10 x 10 square with one corner at the origin, closed by repeating its first point.
        ''' </summary>
        Private Shared Function Square() As Polygon
            Return New Polygon(New PointMs({New PointM(0, 0), New PointM(10, 0), New PointM(10, 10), New PointM(0, 10), New PointM(0, 0)}))
        End Function

        <Fact>
        Public Sub PolygonAreaAndContainment()
            Dim pgon = Square()
            ' Abs is used because the sign of Area follows the ring's direction (see the lake test
            ' below).
            Assert.Equal(100.0, Math.Abs(pgon.Area), 6)
            ' (5, 5) is the middle of the square and (15, 5) lies to its right.
            Assert.True(pgon.Contains(5, 5))
            Assert.False(pgon.Contains(15, 5))
        End Sub

        <Fact>
        Public Sub PolylineLengthAndIntersection()
            Dim a = New Polyline(New PointMs({New PointM(0, 0), New PointM(10, 10)}))
            Dim b = New Polyline(New PointMs({New PointM(0, 10), New PointM(10, 0)}))
            ' The diagonal from (0,0) to (10,10) is sqrt(100 + 100), about 14.142, long.
            Assert.Equal(Math.Sqrt(200), a.Length, 6)
            ' The two diagonals cross at the square's centre, (5, 5).
            Dim hit = a.GetLineIntersection(b)
            Assert.NotNull(hit)
            Assert.Equal(5.0, hit.Point.X, 6)
            Assert.Equal(5.0, hit.Point.Y, 6)
        End Sub

        <Fact>
        Public Sub PolylineZShapefileLoadsTheZValuesAfterTheirRange()
            ' A line at heights 5, 6 and 7 m, written by GDAL, which stores the Z range before the Z values.
            Dim dir = IO.Directory.CreateTempSubdirectory("vbshpz").FullName
            Try
                Dim shp = IO.Path.Combine(dir, "l.shp"), json = IO.Path.Combine(dir, "l.geojson")
                IO.File.WriteAllText(json, "{""type"":""FeatureCollection"",""features"":[{""type"":""Feature"",""properties"":{""id"":1},""geometry"":{""type"":""LineString"",""coordinates"":[[0,0,5],[10,0,6],[20,0,7]]}}]}")
                ' Needs GDAL's ogr2ogr on the PATH; it turns the GeoJSON into a shapefile, and the
                ' test waits for it to exit before reading the file.
                Using p = Process.Start("ogr2ogr", {"-f", "ESRI Shapefile", shp, json})
                    p.WaitForExit()
                End Using
                ' CType throws if the loaded layer is not a polyline layer.
                Dim lyr = CType(ShapefileStorage.LoadFeatureLayerShell(shp), PolylineFeatureLayer)
                Dim pline = lyr.GetPolyline(0)
                ' The Z values must come back in vertex order, as 5, 6 and 7.
                Assert.Equal({5.0, 6.0, 7.0}, Enumerable.Range(0, pline.Count).Select(Function(i) pline.Z(i)).ToArray())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub ShapefileWithTwoLinesKeepsEachLinesOwnPoints()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbshp2").FullName
            Try
                Dim shp = IO.Path.Combine(dir, "l.shp"), json = IO.Path.Combine(dir, "l.geojson")
                ' Two lines, 20 and 10 long; if the points of the two features got mixed up, the
                ' lengths would differ.
                IO.File.WriteAllText(json, "{""type"":""FeatureCollection"",""features"":[{""type"":""Feature"",""properties"":{""id"":1},""geometry"":{""type"":""LineString"",""coordinates"":[[0,0],[10,0],[20,0]]}},{""type"":""Feature"",""properties"":{""id"":2},""geometry"":{""type"":""LineString"",""coordinates"":[[0,5],[10,5]]}}]}")
                Using p = Process.Start("ogr2ogr", {"-f", "ESRI Shapefile", shp, json})
                    p.WaitForExit()
                End Using
                Dim lyr = CType(ShapefileStorage.LoadFeatureLayerShell(shp), PolylineFeatureLayer)
                Assert.Equal(20.0, lyr.GetPolyline(0).Length, 6)
                Assert.Equal(10.0, lyr.GetPolyline(1).Length, 6)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub SpatialIndexFindsOnlyNearbyKeys()
            ' Key 1 at (5, 5) and key 2 at (95, 95) sit in opposite corners of the index's extent.
            Dim idx As New SpatialIndex(Of Integer)(New Extent(100, 0, 100, 0), 100)
            idx.Add(5, 5, 1)
            idx.Add(95, 95, 2)
            ' A small box near the origin must give key 1 only, not every key.
            Dim found = idx.GetElements(New Extent(10, 0, 10, 0))
            Assert.Equal({1}, found.ToArray())
        End Sub

        <Fact>
        Public Sub SpatialIndexKeepsAKeyWhoseMoveIsRefused()
            Dim idx As New SpatialIndex(Of Integer)(New Extent(10, 0, 10, 0), 4)
            idx.Add(1, 1, 7)
            ' (1000, 1000) is far outside the index's 0 to 10 extent; the refused move returns
            ' False.
            Assert.False(idx.TryMoveWithResize(New PointM(1, 1), New PointM(1000, 1000), 7))
            ' After the refusal the key is still found at its old point, (1, 1).
            Assert.Contains(7, idx.GetElements(New PointM(1, 1)))
        End Sub

        <Fact>
        Public Sub ProfileCopyRangeKeepsInRangePointsAfterAnEntryPoint()
            Dim pf As New Profile()
            ' The profile points are (0, 10), (10, 20) and (20, 0).
            pf.Add(0.0, 10.0)
            pf.Add(10.0, 20.0)
            pf.Add(20.0, 0.0)
            Dim copy As New Profile()
            ' Asks for stations 4 to 15; stations 4 and 15 fall between stored points, so their
            ' values are interpolated.
            Assert.True(pf.CopyRange(4, 15, copy))
            Assert.Equal({4.0F, 10.0F, 15.0F}, copy.Select(Function(p) p.X).ToArray())
            ' At 4: 10 + 0.4 × (20 − 10) = 14. The stored point (10, 20) is kept. At 15: 20 + 0.5
            ' × (0 − 20) = 10.
            Assert.Equal({14.0F, 20.0F, 10.0F}, copy.Select(Function(p) p.Y).ToArray())
        End Sub

        <Fact>
        Public Sub LakeModeKeepsACounterClockwisePolygonAsALake()
            Dim pgon = Square()
            ' A negative area means clockwise, so the ring is reversed to make it
            ' counter-clockwise before it is added.
            If pgon.Area < 0 Then pgon = pgon.Reverse()
            Dim layer As New LakeIslandFeatureLayer()
            layer.AddFeature(pgon)
            Assert.Equal(1, layer.Lakes.Count)
            ' The lake polygon can be picked by a hit test.
            Assert.True(layer.FeatureIsHitTestable(0))
        End Sub

        <Fact>
        Public Sub AppendAndDeselectBoxSelectionPassOverARowWithoutAFeature()
            Dim lyr As New FeatureLayer("f")
            lyr.AddFeature(Square())
            ' A row with no geometry; the box selections must skip it without failing.
            lyr.AddFeature(Nothing)
            Dim box As New Extent(20, -5, 20, -5), redraw As Boolean
            ' The box covers the square, so only FID 0 is appended; the row with no geometry is
            ' skipped.
            Assert.True(lyr.SetSelection(box, SelectionMode.Append, SelectionRange.SelectMultiple, redraw))
            Assert.Equal({0}, lyr.SelectedFeatures.CopyFIDs())
            ' Deselect with the same box removes FID 0, leaving nothing selected.
            Assert.True(lyr.SetSelection(box, SelectionMode.Deselect, SelectionRange.SelectMultiple, redraw))
            Assert.Equal(0, lyr.SelectedFeatures.Count)
        End Sub

        ''' <summary>
        ''' A feature layer whose first load stops after one row until the test lets it go on, so
        ''' another thread can ask for the table mid-load.
        ''' </summary>
        Private Class LayerThatLoadsInTwoSteps
            Inherits FeatureLayer
            Public ReadOnly FirstRowAdded As New Threading.ManualResetEventSlim, MayFinish As New Threading.ManualResetEventSlim
            Public Sub New()
                MyBase.New("two steps")
            End Sub
            ''' <summary>
            ''' Adds one square, signals that the first row is in, then blocks on MayFinish before
            ''' adding the second.
            ''' </summary>
            Protected Overrides Sub LoadFeatureTable()
                AddFeature(Square())
                FirstRowAdded.Set()
                MayFinish.Wait()
                AddFeature(Square())
            End Sub
        End Class

        <Fact>
        Public Sub AReaderOnAnotherThreadWaitsForTheFirstLoadToFinish()
            Dim lyr As New LayerThatLoadsInTwoSteps()
            ' The first FeatureTable call starts the load on a pool thread.
            Dim loader = Task.Run(Function() lyr.FeatureTable())
            ' Waits until the load is paused with exactly one row in the table.
            lyr.FirstRowAdded.Wait()
            Dim reader = Task.Run(Function() lyr.FeatureTable().Rows.Count)
            ' Gives the reader time to enter FeatureTable while the load is still paused; if it
            ' didn't wait it would count 1 row, not 2.
            Threading.Thread.Sleep(300)
            lyr.MayFinish.Set()
            Assert.Equal(2, reader.Result)
            ' Waits for the loader too, so an exception thrown in the load fails the test.
            loader.Wait()
        End Sub

        <Fact>
        Public Sub HistogramOfQuantilesWithARepeatedValueKeepsTheWholeArea()
            ' Flat ground gives equal neighbouring quantiles, here 0 and 0.
            Dim hist As New Histogram(0, 10, 10)
            ' The area 90 is split into 30 for each of the three gaps between the four quantiles.
            hist.AddQuantiles(90, {0.0, 0.0, 5.0, 10.0})
            Assert.Equal(90.0, hist.ComputeArea(), 6)
            ' The zero-width gap from 0 to 0 puts all its 30 into bin 0, and the gap from 0 to 5
            ' spreads its 30 as 6 per unit bin, so bin 0 gets 30 + 6 = 36.
            Assert.Equal(30.0 + 6.0, hist(0), 6)
        End Sub

        <Fact>
        Public Sub OffsetArcAddsEachPointOnce()
            ' A quarter circle of radius 10 splits into four chords at the default tolerance.
            Dim arc As New PointMs
            ' Radius 10 around the origin, from (10, 0) to (0, 10), with tolerance 0.95.
            OffsetStreamLinesFactory.ComputeSimpleOffsetArc(10, New PointM(0, 0), New PointM(10, 0), New PointM(0, 10), arc, 0.95)
            Assert.Equal(4, arc.Count)
            ' All four points are distinct, so no point where two chords meet is added twice.
            Assert.Equal(4, arc.Select(Function(p) (p.X, p.Y)).Distinct().Count())
        End Sub

        <Fact>
        Public Sub CentroidOfTwoPartPolygonLiesBetweenTheParts()
            ' Two 2 x 2 squares, one at x 0 to 2 and one at x 10 to 12, each closed on itself.
            Dim pms As New PointMs({New PointM(0, 0), New PointM(0, 2), New PointM(2, 2), New PointM(2, 0), New PointM(0, 0),
                                    New PointM(10, 0), New PointM(10, 2), New PointM(12, 2), New PointM(12, 0), New PointM(10, 0)})
            ' The parts start at indexes 0 and 5 in the point list.
            Dim pgon As New Polygon(pms, New Integer() {0, 5})
            Dim c = pgon.Centroid()
            ' The parts have equal areas, with centroids (1, 1) and (11, 1), so the whole
            ' polygon's centroid is halfway between them at (6, 1).
            Assert.Equal(6.0, c.X, 6)
            Assert.Equal(1.0, c.Y, 6)
        End Sub

        <Fact>
        Public Sub SetLinearMRampsMeasureAndKeepsZ()
            Dim pl As New Polyline(New PointMs({New PointM(0, 0, 5), New PointM(4, 0, 5), New PointM(10, 0, 5)}))
            ' M runs from 0 to 100 by distance along the line, which is 10 long, so the vertex at
            ' x = 4 gets M = 40.
            Dim result = pl.SetLinearM(0, 100)
            Assert.Equal({0.0, 40.0, 100.0}, Enumerable.Range(0, 3).Select(Function(i) Math.Round(result.PointM(i).M, 6)).ToArray())
            Assert.Equal({5.0, 5.0, 5.0}, Enumerable.Range(0, 3).Select(Function(i) result.PointM(i).Z).ToArray())
        End Sub

        <Fact>
        Public Sub MakePolylineZFromProfileInjectsEveryInnerProfilePoint()
            Dim pl As New Polyline(New PointMs({New PointM(0, 0), New PointM(10, 0)}))
            Dim pf As New Profile()
            pf.Add(0.0, 1.0)
            pf.Add(3.0, 2.0)
            pf.Add(6.0, 3.0)
            pf.Add(10.0, 4.0)
            Dim injected As List(Of PointM) = Nothing
            Dim result = pl.MakePolylineZFromProfile(pf, injected)
            ' Only stations 3 and 6 lie between the line's ends, so only those two points are
            ' reported as injected.
            Assert.Equal({3.0, 6.0}, injected.Select(Function(p) p.X).ToArray())
            Assert.Equal({0.0, 3.0, 6.0, 10.0}, Enumerable.Range(0, result.PointMCount).Select(Function(i) result.PointM(i).X).ToArray())
            ' Each vertex's Z is the profile value at its station, 1 to 4.
            Assert.Equal({1.0, 2.0, 3.0, 4.0}, Enumerable.Range(0, result.PointMCount).Select(Function(i) result.PointM(i).Z).ToArray())
        End Sub

        <Fact>
        Public Sub LineInsideAPolygonRoughlyFollowsOrIsInside()
            ' The nearest point on the line to the corner (10, 0) is (7, 3), inside the square.
            Dim pl As New Polyline(New PointMs({New PointM(5, 1), New PointM(9, 5)}))
            ' The line lies inside the square, so it passes at tolerance 0.1.
            Assert.True(pl.RoughlyFollowsOrIsInside(Square(), 0.1))
        End Sub

        <Fact>
        Public Sub SubfeaturesInExtentAreOnlyThePointsInside()
            Dim lyr As New MultiPointFeatureLayer("pts")
            lyr.AddFeature(New MultiPoint(New PointMs({New PointM(0, 0), New PointM(5, 5), New PointM(20, 20)})))
            ' The result holds indexes of points within feature 0; only (5, 5), point 1, falls
            ' inside the extent.
            Assert.Equal({1}, lyr.SpatialQuerySubfeatures(0, New Extent(10, 1, 10, 1)))
        End Sub

    End Class

End Namespace
