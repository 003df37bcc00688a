Imports H5Assist

Imports Geospatial
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist
Imports Utility
Imports Utility.Extensions
Imports Utility.Strings
Imports Utility.Progress
Imports System.IO
Imports Geospatial.IO

Partial Public Class RASGeometry
    Inherits Layer
    Implements Utility.Systems.IStreamableObject

    ''' <summary>
    ''' Samples each element in a <see cref="RasMapperLib.RASGeometry">RASGeometry</see>
    ''' </summary>
    ''' <param name="h5w">The <c>HDF5</c> file used to write the data to</param>
    ''' <param name="nativeRaster">
    ''' The <see cref="RasterM">Raster</see> that is assumed to be in the <paramref name="nativeProjection">Native Projection</paramref>
    ''' </param>
    ''' <param name="nativeProjection">Native Projection of the <paramref name="nativeRaster">Native Raster</paramref></param>
    ''' <param name="folder">HDF 5 path to the Geometry folder to write the data to</param>
    ''' <param name="prog">Used to return error messages</param>
    ''' <returns><c>True</c> if successful, <c>False</c> if the operation failed</returns>
    ''' 
    ''' <example>
    ''' Sampling Terrain to Perimeter
    ''' <code>
    ''' 
    ''' Dim terr As RasterM = LoadTerrain()
    ''' Dim filename As String = "C:/Project/Project.p01.hdf"
    ''' Dim folder As String = "/Geometry/2D Flow Areas/Perimeter 1/"
    ''' 
    ''' Using file As New H5Assist.VB.H5Writer(filename)
    '''     geo.SampleElementsAndSave(file, terr, terr.SRS, folder)
    ''' End Using
    ''' 
    ''' </code>
    ''' </example>
    Public Function SampleElementsAndSave(ByVal h5w As H5Assist.VB.H5Writer, ByVal nativeRaster As RasterM, ByVal nativeProjection As Geospatial.GDALAssist.Projection, ByVal folder As String, Optional ByVal prog As Utility.Progress.ProgressReporter = Nothing) As Boolean


        Dim readFromProj As Projection = Nothing
        Dim projectingTo As Projection = Nothing


        ' Falling back to ProgressReporter.None lets the report calls below run without null
        ' checks.
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' Without a project projection, no points are transformed, and the raster is read as if it
        ' shares the geometry's coordinates.
        If SharedData.SRSProjection Is Nothing Then
            'We should assume that the raster is actually in the same projection system, and write
            'a message if there is no overlap with the raster.
            projectingTo = Nothing
            readFromProj = Nothing
            prog.ReportWarning("No RasMapper projection set. Cannot warp input data, treating it like it's in the same projection as your project/geometry.")
        Else
            readFromProj = nativeProjection
            projectingTo = SharedData.SRSProjection
            ' Both projections are cleared together, so each later transform runs only when both
            ' are set.
            If readFromProj Is Nothing OrElse readFromProj.IsValid = SRSValidation.Invalid Then
                readFromProj = Nothing
                projectingTo = Nothing
                ' The warning is skipped when the raster has a null or infinite extent.
                If Not Extent.IsNullOrInfinite(nativeRaster.ComputeExtent()) Then prog.ReportWarning("No projection could be parsed. Assuming Native (project) projection...")
            End If
        End If


        ' Each element type is written only when it has features, so its group and arrays may be
        ' absent from the file.
        If Me.XS.FeatureCount > 0 Then
            Dim XSfolder As String = folder & "/Cross Sections"

            ' The group is created only if it does not already exist, so running again on the same
            ' file does not fail at group creation.
            If Not h5w.ExistsAsGroup(XSfolder) Then h5w.CreateGroup(XSfolder)


            Dim locForInfo = XSfolder & "/" & "Info"
            Dim locForIndexes = XSfolder & "/" & "Indexes"
            Dim locForWeights = XSfolder & "/" & "Weights"


            'Array to store the Start indexes and the Count (2 per Polygon)
            Dim outinfos(Me.XS.FeatureCount() - 1, 1) As Integer
            Dim outalldatas As New List(Of Integer)
            Dim outalldataweights As New List(Of Single)


            'Faster to do it here, all together, then to do it individually while adding to the outlists.

            Dim PointLocOfXS = Me.GetAllXSRiverIntersectionPoints()

            ' An undefined point means a cross section has no river intersection. The method stops
            ' before writing any cross-section arrays, although the group already exists.
            If PointLocOfXS.Any(Function(pt) pt.IsUndefined) Then
                prog.ReportError("Some cross-sections do not cross a river line - could not apply wind data.")
                Return False
            End If

            If readFromProj IsNot Nothing AndAlso projectingTo IsNot Nothing Then

                Dim arrForPoints = PointLocOfXS.Select(Function(ptm) New Geospatial.Vectors.Point(ptm.X, ptm.Y)).ToArray()
                ' Geometry points are moved from the project projection into the raster's native
                ' projection, so the raster is sampled without being warped. Only X and Y are
                ' carried through, and M values are not kept.
                GDALAssist.Projector.TransformPoints(projectingTo, readFromProj, arrForPoints)
                PointLocOfXS = arrForPoints.Select(Function(gdrpt) New PointM(gdrpt.X, gdrpt.Y)).ToList

            End If
            Dim OOBStart As Integer = 0
            Dim NumOOB As Integer = 0
            For i = 0 To Me.XS.FeatureCount - 1
                ' OOBStart is the running offset into the flat Indexes and Weights lists. Column 0
                ' of each Info row holds that start and column 1 holds the count. For example,
                ' counts 4, 1 and 4 give starts 0, 4 and 5.
                outinfos(i, 0) = OOBStart

                'basically same situation as CellCalculations.WriteTerrainParameters where we aren't using the exact cell bounds,
                'becuase the exact cell bounds is pretty useless for sloped terrain.
                'I don't see a better way to do this.
                Dim curWeightIs As List(Of Integer) = Nothing
                Dim curWeightVals As List(Of Single) = Nothing
                nativeRaster.GetBilinearWeights(PointLocOfXS(i), curWeightIs, curWeightVals)

                If curWeightIs.Count = 0 Then
                    ' An element outside the raster still gets one placeholder entry, index 0 with
                    ' weight 0, and a count of 1. Every Info row therefore points at at least one
                    ' entry, and the offsets stay contiguous.
                    outalldatas.Add(0)
                    outalldataweights.Add(0.0F)
                    OOBStart += 1
                    NumOOB += 1
                    outinfos(i, 1) = 1
                Else
                    'Keep the sum over each cells weight (denominator) in sync.
                    For subI = 0 To curWeightIs.Count - 1
                        outalldatas.Add(curWeightIs(subI))
                        outalldataweights.Add(curWeightVals(subI))
                    Next
                    OOBStart += curWeightIs.Count
                    outinfos(i, 1) = curWeightIs.Count
                End If
            Next
            ' The percentage uses floating division and Math.Round, which rounds halves to even.
            ' For example, 3 of 40 gives 7.5, which becomes 8, and 1 of 8 gives 12.5, which
            ' becomes 12.
            If NumOOB > 0 Then prog.ReportError("Warning: " & NumOOB.ToString & " cross-sections (" & (Math.Round(100 * NumOOB / Me.XS.FeatureCount)).ToString & "%) were out-of-bounds of the given layer.")


            ' The Info array has one row per cross section. Indexes and Weights have the same
            ' length, equal to the sum of all counts.
            h5w.WriteArray(Of Integer)(locForInfo, outinfos)
            h5w.WriteArray(Of Integer)(locForIndexes, outalldatas.ToArray)
            h5w.WriteArray(Of Single)(locForWeights, outalldataweights.ToArray)


        End If



        If Me.XSInterpolationSurface.FeatureCount <> 0 Then

            Dim Surfacesfolder As String = folder & "/Cross Section Interpolation Surfaces"

            If Not h5w.ExistsAsGroup(Surfacesfolder) Then h5w.CreateGroup(Surfacesfolder)

            Dim infoforsurfaceintersect = Surfacesfolder & "/" & "Info"
            Dim indexesforsurfaceintersect = Surfacesfolder & "/" & "Indexes"
            Dim weightsforsurfaceintersect = Surfacesfolder & "/" & "Weights"


            'Array to store the Start indexes and the Count (2 per Polygon)
            Dim outinfos2(Me.XSInterpolationSurface.FeatureCount() - 1, 1) As Integer
            Dim outalldatas2 As New List(Of Integer)
            Dim outalldataweights2 As New List(Of Single)

            Dim interps = Me.GetAllXSRiverIntersections()

            ' Returning here leaves the cross-section data already written in the file. Storage
            ' areas and 2D areas are not sampled.
            If interps.Any(Function(lst) lst.IsNullOrEmpty) Then
                prog.ReportError("Some cross-sections do not cross a river line - invalid geometry.")
                Return False
            End If

            ' There is one slot per river line, passed to every DistanceAlongFast call on that
            ' line. Each slot starts as Nothing.
            Dim RiverDistanceAlongToPointUsed(Me.River.FeatureCount - 1)() As Double

            'Find the midpoint location on the river
            Dim PointLocOfSurface(Me.XSInterpolationSurface.FeatureCount() - 1) As PointM
            For i = 0 To Me.XSInterpolationSurface.FeatureCount - 1
                Dim upstrxs = Me.XSInterpolationSurface.GetUpstreamXSID(i)
                Dim dnstrxs = Me.XSInterpolationSurface.GetDownstreamXSID(i)

                ' Only the first intersection of each cross section is used. The check above
                ' guarantees there is at least one.
                Dim UpstrIntersect = interps(upstrxs).FirstOrDefault()
                Dim DnstrIntersect = interps(dnstrxs).FirstOrDefault()

                ' When both bounding cross sections hit the same river line, the surface point
                ' lies halfway along the river between them. For example, distances of 1200 and
                ' 1800 give 1500. Swapping upstream and downstream gives the same point.
                If UpstrIntersect.APolylineIndex = DnstrIntersect.APolylineIndex Then
                    'whole lot of this only works if the streamline submitted to RAS Mapper actually matches the river geometry in the Geometry file.

                    Dim RiverLineI = UpstrIntersect.APolylineIndex
                    Dim RiverLine = Me.River.GetPolyline(RiverLineI)
                    ' An invalid river polyline cannot be measured along, so the straight midpoint
                    ' is used instead.
                    If Not Polyline.IsValidPolyline(RiverLine) Then
                        Dim ptA = UpstrIntersect.Point
                        Dim ptB = DnstrIntersect.Point
                        'Just assume they're on a straight line.
                        PointLocOfSurface(i) = New PointM((ptA.X + ptB.X) / 2, (ptA.Y + ptB.Y) / 2)
                    Else

                        Dim UpStrDistAlong = RiverLine.DistanceAlongFast(UpstrIntersect.APointOnPolyline, RiverDistanceAlongToPointUsed(RiverLineI))
                        Dim DnstrDistAlong = RiverLine.DistanceAlongFast(DnstrIntersect.APointOnPolyline, RiverDistanceAlongToPointUsed(RiverLineI))

                        Dim DistToEvaluate = UpStrDistAlong + (DnstrDistAlong - UpStrDistAlong) / 2
                        PointLocOfSurface(i) = RiverLine.PointAtDistance(DistToEvaluate).PointM
                    End If
                Else
                    Dim ptA = UpstrIntersect.Point
                    Dim ptB = DnstrIntersect.Point
                    PointLocOfSurface(i) = New PointM((ptA.X + ptB.X) / 2, (ptA.Y + ptB.Y) / 2)
                End If

            Next

            If readFromProj IsNot Nothing AndAlso projectingTo IsNot Nothing Then

                ' Point and PointM conversions surround the transform because TransformPoints
                ' works on an array of Point.
                Dim arrForPoints = PointLocOfSurface.Select(Function(ptm) New Geospatial.Vectors.Point(ptm.X, ptm.Y)).ToArray()
                GDALAssist.Projector.TransformPoints(projectingTo, readFromProj, arrForPoints)
                PointLocOfSurface = arrForPoints.Select(Function(gdrpt) New PointM(gdrpt.X, gdrpt.Y)).ToArray

            End If

            Dim OOBStart2 As Integer = 0
            Dim NumOOB2 As Integer = 0
            For i = 0 To Me.XSInterpolationSurface.FeatureCount - 1
                outinfos2(i, 0) = OOBStart2

                Dim curWeightIs As List(Of Integer) = Nothing
                Dim curWeightVals As List(Of Single) = Nothing
                nativeRaster.GetBilinearWeights(PointLocOfSurface(i), curWeightIs, curWeightVals)
                If curWeightIs.Count = 0 Then
                    outalldatas2.Add(0)
                    outalldataweights2.Add(0.0F)
                    OOBStart2 += 1
                    NumOOB2 += 1
                    outinfos2(i, 1) = 1
                Else
                    For subI = 0 To curWeightIs.Count - 1
                        outalldatas2.Add(curWeightIs(subI))
                        outalldataweights2.Add(curWeightVals(subI))
                    Next
                    OOBStart2 += curWeightIs.Count
                    outinfos2(i, 1) = curWeightIs.Count
                End If
            Next
            If NumOOB2 > 0 Then prog.ReportError("Warning: " & NumOOB2.ToString & " cross-section interpolation surfaces (" & (Math.Round(100 * NumOOB2 / Me.XSInterpolationSurface.FeatureCount)).ToString & "%) were out-of-bounds in the input raster.")

            h5w.WriteArray(Of Integer)(infoforsurfaceintersect, outinfos2)
            h5w.WriteArray(Of Integer)(indexesforsurfaceintersect, outalldatas2.ToArray)
            h5w.WriteArray(Of Single)(weightsforsurfaceintersect, outalldataweights2.ToArray)

        End If

        If Me.StorageArea.FeatureCount > 0 Then
            Dim SAfolder As String = folder & "/Storage Areas"

            If Not h5w.ExistsAsGroup(SAfolder) Then h5w.CreateGroup(SAfolder)


            Dim locForInfo = SAfolder & "/" & "Info"
            Dim locForIndexes = SAfolder & "/" & "Indexes"
            Dim locForWeights = SAfolder & "/" & "Weights"


            'Array to store the Start indexes and the Count (2 per Polygon)
            Dim outinfos(Me.StorageArea.FeatureCount() - 1, 1) As Integer
            Dim outalldatas As New List(Of Integer)
            Dim outalldataweights As New List(Of Single)

            Dim PointsArr As New List(Of List(Of PointM))
            For i = 0 To Me.StorageArea.FeatureCount - 1
                'Should be ensured closed in DataAssist.Cleanup.
                PointsArr.Add(Me.StorageArea.Polygon(i).CopyPoints().ToList)
            Next
            ' Each polygon's vertex list is replaced with its reprojected copy, and the polygons
            ' in StorageArea are left unchanged.
            If readFromProj IsNot Nothing AndAlso projectingTo IsNot Nothing Then
                For i = 0 To Me.StorageArea.FeatureCount - 1

                    Dim arrForPoints = PointsArr(i).Select(Function(ptm) New Geospatial.Vectors.Point(ptm.X, ptm.Y)).ToArray()
                    GDALAssist.Projector.TransformPoints(projectingTo, readFromProj, arrForPoints)

                    PointsArr(i) = arrForPoints.Select(Function(gdrpt) New PointM(gdrpt.X, gdrpt.Y)).ToList

                Next
            End If

            Dim OOBStart3 As Integer = 0
            Dim NumOOB3 As Integer = 0
            For i = 0 To Me.StorageArea.FeatureCount - 1
                outinfos(i, 0) = OOBStart3

                ' The polygon is rebuilt from the reprojected vertices, not taken from
                ' StorageArea.
                Dim curPoly As New Polygon(New PointMs(PointsArr(i)))
                'basically same situation as CellCalculations.WriteTerrainParameters where we aren't using the exact cell bounds,
                'becuase the exact cell bounds is pretty useless for sloped terrain.
                'I don't see a better way to do this.
                Dim curWeightIs As List(Of Integer) = Nothing
                Dim curWeightVals As List(Of Single) = Nothing

                'We are using cell center-based weights now because we're computing BF at cell center
                'and in order to make the mean of water surface and min elevation make sense, they need to be the same type.
                nativeRaster.GetWeights(curPoly, 10000, curWeightIs, curWeightVals)

                If curWeightIs.Count = 0 Then
                    outalldatas.Add(0)
                    outalldataweights.Add(0.0F)
                    OOBStart3 += 1
                    NumOOB3 += 1
                    outinfos(i, 1) = 1
                Else
                    For subI = 0 To curWeightIs.Count - 1
                        outalldatas.Add(curWeightIs(subI))
                        outalldataweights.Add(curWeightVals(subI))
                    Next
                    OOBStart3 += curWeightIs.Count
                    outinfos(i, 1) = curWeightIs.Count
                End If
            Next

            If NumOOB3 > 0 Then prog.ReportError("Warning: " & NumOOB3.ToString & " Storage Areas (" & (Math.Round(100 * NumOOB3 / Me.StorageArea.FeatureCount)).ToString & "%) were out-of-bounds in the input raster.")

            h5w.WriteArray(Of Integer)(locForInfo, outinfos)
            h5w.WriteArray(Of Integer)(locForIndexes, outalldatas.ToArray)
            h5w.WriteArray(Of Single)(locForWeights, outalldataweights.ToArray)


        End If


        If Me.D2FlowArea.FeatureCount > 0 Then
            Dim AreaFolder As String = folder & "/2D Flow Areas"

            If Not h5w.ExistsAsGroup(AreaFolder) Then h5w.CreateGroup(AreaFolder)
            ' Each 2D flow area writes separate cell and face arrays under its own group.
            For f = 0 To Me.D2FlowArea.FeatureCount - 1


                Dim curMesh = Me.D2FlowArea.Mesh(f)
                Dim curName = Me.D2FlowArea.GetFeatureName(f)

                ' The mesh's own group is named after the 2D flow area's feature name.
                Dim areafolder1 As String = AreaFolder & "/" & curName
                If Not h5w.ExistsAsGroup(areafolder1) Then h5w.CreateGroup(areafolder1)


                Dim locForInfo = areafolder1 & "/" & "Cell Info"
                Dim locForIndexes = areafolder1 & "/" & "Cell Indexes"
                Dim locForWeights = areafolder1 & "/" & "Cell Weights"

                Dim cellMidPointList As New List(Of PointM)
                ' Only non-virtual cells are sampled, so the Cell Info rows line up with cell
                ' indexes 0 to NonVirtualCellCount - 1.
                For i = 0 To curMesh.NonVirtualCellCount - 1
                    cellMidPointList.Add(curMesh.Cell(i).Point.ToPointM)
                Next

                If readFromProj IsNot Nothing AndAlso projectingTo IsNot Nothing Then
                    Dim arrForCellMidPoints = cellMidPointList.Select(Function(ptm) New Geospatial.Vectors.Point(ptm.X, ptm.Y)).ToArray
                    GDALAssist.Projector.TransformPoints(projectingTo, readFromProj, arrForCellMidPoints)
                    cellMidPointList = arrForCellMidPoints.Select(Function(gdrpt) New PointM(gdrpt.X, gdrpt.Y)).ToList
                End If

                Dim OOBStart4 As Integer = 0
                Dim NumOOB4 As Integer = 0

                'Array to store the Start indexes and the Count (2 per Polygon)
                Dim outinfos(curMesh.NonVirtualCellCount - 1, 1) As Integer
                Dim outalldatas As New List(Of Integer)
                Dim outalldataweights As New List(Of Single)

                For i = 0 To curMesh.NonVirtualCellCount - 1
                    outinfos(i, 0) = OOBStart4

                    'basically same situation as CellCalculations.WriteTerrainParameters where we aren't using the exact cell bounds,
                    'becuase the exact cell bounds is pretty useless for sloped terrain.
                    'I don't see a better way to do this.
                    Dim curWeightIs As List(Of Integer) = Nothing
                    Dim curWeightVals As List(Of Single) = Nothing

                    'We are using bilinear weights because we're computing WSEL at cell CORNER and in order 
                    'to make the water surface loading in the geometry preprocessor easy to do in Mannings, we use Tri weights to interpolate
                    'directly back from the mesh to the cell corner, then interpolate with bilinear interpolation between the corners.
                    'When we write maximum inundation grids, we just write the max at the corners (by face) directly, but interpolate with bilinear interpolation
                    'to the cell centers when requested.
                    nativeRaster.GetBilinearWeights(cellMidPointList(i), curWeightIs, curWeightVals)
                    If curWeightIs.Count = 0 Then
                        outalldatas.Add(0)
                        outalldataweights.Add(0.0F)
                        OOBStart4 += 1
                        NumOOB4 += 1
                        outinfos(i, 1) = 1
                    Else
                        ' AddRange keeps indexes and weights in the same order, just as the
                        ' element-by-element loops above do.
                        outalldatas.AddRange(curWeightIs)
                        outalldataweights.AddRange(curWeightVals)

                        OOBStart4 += curWeightIs.Count
                        outinfos(i, 1) = curWeightIs.Count
                    End If
                Next

                ' Unlike the other element types, this message gives no count or percentage.
                If NumOOB4 > 0 Then prog.ReportError("Warning: Some of the 2D Cells in Mesh " & curName.InDoubleQuotes & " were out-of-bounds in the input raster.")

                h5w.WriteArray(Of Integer)(locForInfo, outinfos)
                h5w.WriteArray(Of Integer)(locForIndexes, outalldatas.ToArray)
                h5w.WriteArray(Of Single)(locForWeights, outalldataweights.ToArray)


                Dim locForInfo2 = areafolder1 & "/" & "Face Info"
                Dim locForIndexes2 = areafolder1 & "/" & "Face Indexes"
                Dim locForWeights2 = areafolder1 & "/" & "Face Weights"

                Dim faceMidPointList As New List(Of PointM)
                For i = 0 To curMesh.FaceCount - 1
                    ' Each face is sampled at the XY midpoint of its segment.
                    faceMidPointList.Add(curMesh.FaceSegment(i).MidPointXY)
                Next

                If readFromProj IsNot Nothing AndAlso projectingTo IsNot Nothing Then
                    Dim arrForFaceMidPoints = faceMidPointList.Select(Function(ptm) New Geospatial.Vectors.Point(ptm.X, ptm.Y)).ToArray
                    GDALAssist.Projector.TransformPoints(projectingTo, readFromProj, arrForFaceMidPoints)
                    faceMidPointList = arrForFaceMidPoints.Select(Function(gdrpt) New PointM(gdrpt.X, gdrpt.Y)).ToList
                End If

                Dim OOBStart5 As Integer = 0
                Dim NumOOB5 As Integer = 0

                'Array to store the Start indexes and the Count (2 per Polygon)
                Dim outinfos2(curMesh.FaceCount - 1, 1) As Integer
                Dim outalldatas2 As New List(Of Integer)
                Dim outalldataweights2 As New List(Of Single)

                ' Faces use the same placeholder rule as cells, so Face Info always has FaceCount
                ' rows.
                For i = 0 To curMesh.FaceCount - 1
                    outinfos2(i, 0) = OOBStart5

                    'basically same situation as CellCalculations.WriteTerrainParameters where we aren't using the exact cell bounds,
                    'becuase the exact cell bounds is pretty useless for sloped terrain.
                    'I don't see a better way to do this.
                    Dim curWeightIs As List(Of Integer) = Nothing
                    Dim curWeightVals As List(Of Single) = Nothing
                    nativeRaster.GetBilinearWeights(faceMidPointList(i), curWeightIs, curWeightVals)
                    If curWeightIs.Count = 0 Then
                        outalldatas2.Add(0)
                        outalldataweights2.Add(0.0F)
                        OOBStart5 += 1
                        NumOOB5 += 1
                        outinfos2(i, 1) = 1
                    Else
                        outalldatas2.AddRange(curWeightIs)
                        outalldataweights2.AddRange(curWeightVals)

                        OOBStart5 += curWeightIs.Count
                        outinfos2(i, 1) = curWeightIs.Count
                    End If
                Next

                If NumOOB5 > 0 Then prog.ReportError("Warning: Some of the 2D Faces in Mesh " & curName.InDoubleQuotes & " were out-of-bounds in the input raster.")

                h5w.WriteArray(Of Integer)(locForInfo2, outinfos2)
                h5w.WriteArray(Of Integer)(locForIndexes2, outalldatas2.ToArray)
                h5w.WriteArray(Of Single)(locForWeights2, outalldataweights2.ToArray)
            Next
        End If

        ' Out-of-bounds elements only produce messages, so True is returned even when some or all
        ' elements fell outside the raster.
        Return True
    End Function


End Class
