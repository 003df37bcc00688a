Imports RasMapperLib
Imports Xunit

Namespace MeshBuilding

    Public Class MeshFV2DTests

        ''' <summary>A 30 x 20 perimeter with six cell centres 10 m apart.</summary>
        Private Shared Function SixCellMesh() As MeshFV2D
            Dim perimeter As New Polygon(New PointMs({New PointM(0, 0), New PointM(30, 0), New PointM(30, 20), New PointM(0, 20), New PointM(0, 0)}))
            Dim centres As New PointMs()
            For Each y In {5.0, 15.0}
                For Each x In {5.0, 15.0, 25.0}
                    centres.Add(New PointM(x, y))
                Next
            Next
            Return New MeshFV2D(perimeter, centres)
        End Function

        <Fact>
        Public Sub MeshFromPerimeterAndCellCentresCoversThePerimeter()
            Dim mesh = SixCellMesh()
            Assert.True(mesh.MeshCompletionState = RasMapperLib.Mesh.MeshStatus.Complete, mesh.StatusMessage)
            Assert.Equal(6, mesh.NonVirtualCellCount)
            Dim areas = mesh.ComputeAllCellAreas()
            Assert.Equal(600.0, areas.Take(6).Sum(Function(a) CDbl(a)), 3)
            Assert.All(areas.Take(6), Sub(a) Assert.Equal(100.0, a, 3))

            ' Saved to a geometry .hdf and read back, the mesh keeps its cells and faces.
            Dim dir = IO.Directory.CreateTempSubdirectory("vbmesh").FullName
            Try
                Dim file = IO.Path.Combine(dir, "g01.hdf")
                Using hw As New H5Assist.VB.H5Writer(file)
                    mesh.SaveMesh(hw, "Area 1", "15Dec2026 05:00:00")
                End Using
                Dim back As New MeshFV2D(file, "Area 1")
                Assert.True(back.MeshCompletionState = RasMapperLib.Mesh.MeshStatus.Complete, back.StatusMessage)
                Assert.Equal(mesh.CellCount, back.CellCount)
                Assert.Equal(mesh.FaceCount, back.FaceCount)
                Assert.Equal(areas, back.ComputeAllCellAreas())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub PerimeterCellSplitTriesEachFaceWithoutTheOthersCandidate()
            ' Cell (10,-2) reaches the corners (0,-100) and (100,0) on two perimeter faces. Taking
            ' (100,0) as a facepoint raises its facepoint area only 1.19 times, under the 1.2 a split
            ' needs; with (0,-100) left in the polygon as well it would seem 1.25.
            Dim octagon As New Polygon(New PointMs({New PointM(100, 0), New PointM(70.71, 70.71), New PointM(0, 100), New PointM(-70.71, 70.71),
                New PointM(-100, 0), New PointM(-70.71, -70.71), New PointM(0, -100), New PointM(70.71, -70.71), New PointM(100, 0)}))
            Dim mesh As New MeshFV2D(octagon, New PointMs({New PointM(10, -2), New PointM(-10, 2), New PointM(0, 12)}))
            Assert.True(mesh.MeshCompletionState = RasMapperLib.Mesh.MeshStatus.Complete, mesh.StatusMessage)
            Assert.DoesNotContain(mesh.FacePoints, Function(fp) fp.Point.DistanceTo(New Point2Double(100, 0)) < 0.001)
            Assert.Equal(7, mesh.FacePoints.Count)
        End Sub

        <Fact>
        Public Sub FaceCrossingTwoPerimeterNotchesTracesEachNotchOnce()
            ' The face between cells (20,5) and (20,15) runs along y = 10 and crosses two notches
            ' cut down to y = 8, so it leaves the perimeter twice.
            Dim notched As New Polygon(New PointMs({New PointM(0, 0), New PointM(40, 0), New PointM(40, 20), New PointM(26, 20), New PointM(26, 8), New PointM(24, 8),
                New PointM(24, 20), New PointM(16, 20), New PointM(16, 8), New PointM(14, 8), New PointM(14, 20), New PointM(0, 20), New PointM(0, 0)}))
            Dim mesh As New MeshFV2D(notched, New PointMs({New PointM(2, 10), New PointM(20, 5), New PointM(20, 15), New PointM(38, 10)}))
            Dim f = Enumerable.Range(0, mesh.FaceCount).Single(Function(i) mesh.Faces(i).IsEitherCell(1) AndAlso mesh.Faces(i).IsEitherCell(2))
            Dim pts = mesh.PointsOnFace(f).Select(Function(p) New Point2Double(p.X, p.Y)).ToArray()
            Assert.Equal({New Point2Double(26, 10), New Point2Double(26, 8), New Point2Double(24, 8), New Point2Double(24, 10),
                          New Point2Double(16, 10), New Point2Double(16, 8), New Point2Double(14, 8), New Point2Double(14, 10)}, pts.Skip(1).Take(pts.Length - 2))
        End Sub

        <Fact>
        Public Sub CellsUnderPolylineKeepsEachVisitToACellAsItsOwnRange()
            ' The line leaves cell 0 for cell 1 at station 8, turns in cell 1 and comes back into
            ' cell 0 at station 20; the ranges share no stretch and add up to the length 25.
            Dim mesh = SixCellMesh()
            Dim line As New Polyline(New PointMs({New PointM(2, 5), New PointM(15, 5), New PointM(15, 7), New PointM(5, 7)}))
            Dim ranges = mesh.CellsUnderPolyline(line, True)
            Assert.Equal({0, 1, 0}, ranges.Select(Function(r) r.Cell).ToArray())
            Assert.Equal({0.0, 8.0, 20.0}, ranges.Select(Function(r) Math.Round(r.StationStart, 6)).ToArray())
            Assert.Equal({8.0, 20.0, 25.0}, ranges.Select(Function(r) Math.Round(r.StationEnd, 6)).ToArray())
        End Sub

        <Fact>
        Public Sub SavingEmptyCellPointsLeavesNoStalePointsInTheFile()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbcells").FullName
            Try
                Dim file = IO.Path.Combine(dir, "g01.hdf")
                Dim cells As New MultiPointFeatureLayer("")
                cells.AddFeature(New MultiPoint(New PointM() {New PointM(5, 5), New PointM(15, 5)}))
                Using hw As New H5Assist.VB.H5Writer(file)
                    hw.CreateGroup("Geometry/2D Flow Areas")
                    HDF5Storage.WriteMultiPointFeatures(cells, hw, "Geometry/2D Flow Areas/Cell")
                End Using
                ' Saved again once the layer has no features left.
                Using hw As New H5Assist.VB.H5Writer(file)
                    HDF5Storage.WriteMultiPointFeatures(New MultiPointFeatureLayer(""), hw, "Geometry/2D Flow Areas/Cell")
                End Using
                Dim back As New MultiPointFeatureLayer("")
                Using hr As New H5Assist.VB.H5Reader(file)
                    HDF5Storage.ReadMultipointFeatures(back, hr, "Geometry/2D Flow Areas/Cell")
                End Using
                Assert.Equal(0, back.FeatureCount())
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub CellValueFromFacePointValuesReadsEachFacePointsOwnValue()
            Dim mesh = SixCellMesh()
            ' Face point values equal to their x, so a plane fit gives each cell centre's x.
            Dim fpValues = mesh.FacePoints.Select(Function(fp) CSng(fp.Point.X)).ToArray()
            For c = 0 To mesh.NonVirtualCellCount - 1
                Assert.Equal(mesh.Cell(c).Point.X, mesh.GetCellValueFromFacePoints(c, fpValues), 3)
            Next
        End Sub

        <Fact>
        Public Sub FacePointDeltaVelocityFitsEachArcOnItsOwn()
            Dim mesh = SixCellMesh()
            mesh.EnsureFaceNormals()
            Dim centre = mesh.FacePoints.ToList().FindIndex(Function(fp) Math.Abs(fp.Point.X - 10) < 0.000001 AndAlso Math.Abs(fp.Point.Y - 10) < 0.000001)
            Dim mid As Func(Of Integer, Point2Double) = Function(f) New Point2Double(mesh.FaceSegment(f).MidPoint.X, mesh.FaceSegment(f).MidPoint.Y)
            Dim ws(mesh.FaceCount - 1) As Mesh.FaceValues
            Dim dv(mesh.FaceCount - 1) As Single
            ' Only the faces above and below the face point connect, so the left and right faces
            ' split it into two arcs; the plane through each arc's three faces is 0 at the point.
            For Each f In mesh.FacePoints(centre).Faces
                If Math.Abs(mid(f).X - 10) < 0.000001 Then ws(f).HydraulicConnection = Geospatial.Vectors.HydraulicConnection.Backfill
                If mid(f).Y > 10.000001 Then dv(f) = 10
            Next
            Assert.All(mesh.ComputeFacePointDV_FacePerpLeastSquares_Weighted(centre, dv, ws, mid), Sub(v) Assert.Equal(0.0, v, 3))
        End Sub

    End Class

End Namespace
