' Computes, for each mapped pixel, the percentage of output time steps from a start simulation
' time onward in which water stands above the terrain by more than a depth threshold. Compute
' first fills the output with -9999 and resolves the water surface datasets for 1D cross sections,
' storage areas and 2D meshes. It then finds the first time index at or after the start time and
' runs the 1D, storage area and 2D routines in turn. Each routine counts the inundated steps for a
' pixel and writes 100 * count / steps in the window, so pixels that are never wet keep -9999. The
' 1D and 2D routines read per-element time series through the shared column cache on the
' post-process file.
Imports System.Collections.Concurrent
Imports H5Assist.Caching.VB
Imports RasMapperLib.Mesh
Imports RasMapperLib.Mapping
Imports geo = Geospatial.Core

Namespace Render

    ''' <summary>
    ''' Computes the fraction inundated
    ''' </summary>
    Public Class FractionInundatedRenderer : Inherits Renderer

        ''' <summary>
        ''' Water surface dataset names, already validated against the post-process file, so any
        ''' dataset that is absent there is Nothing or empty.
        ''' </summary>
        Private _wsNames As Names
        ''' <summary>
        ''' Column cache on the post-process file: each item is one element's water surface over all
        ''' time steps.
        ''' </summary>
        Private _colCache As H5ColumnCache(Of Single)

        ''' <summary>
        ''' Convenience entry point that builds a renderer for one call and fills fracInundated.
        ''' </summary>
        Public Overloads Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain As Single(), startSimTime As Double, _
                                  depthThreshold As Single, ByRef fracInundated As Single(), Optional cache As CacheCollection = Nothing)
            Dim rndr As New FractionInundatedRenderer(res, cache)
            rndr.Compute(mps, terrain, startSimTime, depthThreshold, fracInundated)
        End Sub

        ''' <summary>
        ''' Validating the names here means Compute can test each dataset for Nothing instead of
        ''' failing on a read.
        ''' </summary>
        Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
            MyBase.New(res, cache, False, True)
            _wsNames = GetWaterSurfaceDatasetNames()
            _wsNames.Validate(_postProcessFilename)
            _colCache = New H5ColumnCache(Of Single)(_postProcessFilename)
        End Sub

        Public Overloads Sub Compute(mps As RASGeometryMapPoints, terrain As Single(), _
                                     startSimTime As Double, _
                                     depthThreshold As Single, _
                                     ByRef fracInundated As Single())

            ' Sizes the output to mps.InputCount and marks every pixel as no-data before any
            ' routine writes to it.
            Utility.Buffers.ArraySetAllVB(fracInundated, -9999.0F, mps.InputCount)
            'assign outputs
            Dim minTol = MinWSPlotTolerance
            ' The threshold is the larger of MinWSPlotTolerance and depthThreshold, and NaN falls
            ' back to the tolerance. For example, tolerance 0.001 and threshold 0.5 give 0.5.
            If Not Single.IsNaN(depthThreshold) AndAlso depthThreshold > minTol Then minTol = depthThreshold
            Dim xs_dataset1D As String = Nothing
            Dim xs_datasetSA As String = Nothing
            Dim twoD_Datasets As List(Of String) = Nothing
            Dim row1d, rowSA As Integer
            Dim rowCount2D As Integer = 0
            ' pfIndex 0 is neither Integer.MaxValue nor Integer.MinValue, so the per-profile (time
            ' series) datasets are chosen rather than max or min. The returned rows are not used
            ' here.
            _wsNames.Get1D(pfIndex:=0, xs_dataset1D, row1d)
            _wsNames.GetSA(pfIndex:=0, xs_datasetSA, rowSA)
            _wsNames.Get2D(pfIndex:=0, twoD_Datasets, rowCount2D)
            'define window
            Dim startIdx = Array.BinarySearch(_result.ProfileSimulationTimes, startSimTime)
            If startIdx < 0 Then startIdx = Not (startIdx)
            ' If the start is past the last time, startIdx equals timeCount and the output stays
            ' all -9999.
            Dim timeCount = _result.ProfileSimulationTimes.Count
            'nothing here
            If startIdx = timeCount Then Return

            'compute fraction inundated
            '1D
            If xs_dataset1D IsNot Nothing AndAlso mps.MappedXSISs.Count > 0 Then
                ComputeFractionInundated1D(xs_dataset1D, mps, terrain, startIdx, minTol, _colCache, fracInundated)
            End If
            'SA
            If xs_datasetSA IsNot Nothing AndAlso mps.MappedSAs.Count > 0 Then
                ' The whole storage area table is read at once, indexed [time step, storage area
                ' ID].
                Dim stoWaterSurface As Single(,) = Nothing '[time,SA]
                Using h5 As New H5Assist.VB.H5Reader(_postProcessFilename)
                    h5.ReadDataset(xs_datasetSA, stoWaterSurface)
                End Using
                ComputeFractionInundatedSA(mps, stoWaterSurface, terrain, startIdx, minTol, fracInundated)
            End If
            '2D
            If twoD_Datasets IsNot Nothing AndAlso twoD_Datasets.Count > 0 AndAlso mps.AllMappedMeshIndexes.Count > 0 Then
                ComputeFractionInundated2D(twoD_Datasets, mps, terrain, startIdx, minTol, _colCache, fracInundated)
            End If

        End Sub

        Private Sub ComputeFractionInundated1D(crossSectionDataset As String, _
                                               mps As RASGeometryMapPoints, _
                                               terrain As Single(), _
                                               arrivalStartIndex As Integer, _
                                               depthThreshold As Single, _
                                               cache As H5ColumnCache(Of Single), _
                                               fracInundated As Single())

            ' Loads the dataset into the cache on first use, then looks up its index for item
            ' reads.
            If Not cache.Datasets.Contains(crossSectionDataset) Then cache.EnsureDataset(crossSectionDataset, False)
            Dim arrivalDsIdx As Integer = cache.GetIndex(crossSectionDataset)
            For Each msxs In mps.MappedXSISs
                Dim xsID = msxs.ID
                ' Each pixel lies between an upstream and a downstream cross section, and its
                ' water surface is blended from both.
                Dim xsidUS As Integer = _XSIS.GetUpstreamXSID(xsID)
                Dim xsidDS As Integer = _XSIS.GetDownstreamXSID(xsID)
                Dim leveePropsUS As LeveeProperties = _XS.GetLeveeProperties(xsidUS)
                Dim leveePropsDS As LeveeProperties = _XS.GetLeveeProperties(xsidDS)
                Dim arrivalTS_US As Single() = cache.Item(arrivalDsIdx, xsidUS)
                Dim arrivalTS_DS As Single() = cache.Item(arrivalDsIdx, xsidDS)
                ' The window length comes from the upstream series, not from
                ' ProfileSimulationTimes.
                Dim timeCount = arrivalTS_US.Count

                ' The pixel is wet at a time step when the blended water surface beats its terrain
                ' plus the threshold. pixel.Z weights the upstream section: with wsUS 10, wsDS 8
                ' and Z 0.25, the result is 10*0.25 + 8*0.75 = 8.5. On a side where both sections
                ' have a levee and the water is below both crests, a pixel beyond the blended
                ' levee station is dry whatever its terrain.
                Dim isInundated As Func(Of XSISMapPoint, Integer, Boolean) = _
                    Function(pixel As XSISMapPoint, time As Integer)
                        Dim wsUS = arrivalTS_US(time)
                        Dim wsDS = arrivalTS_DS(time)

                        Dim wsLeftBankUS As Boolean = False
                        If leveePropsUS.LeftExists AndAlso leveePropsDS.LeftExists Then
                            If leveePropsUS.LeftElevation > wsUS AndAlso leveePropsDS.LeftElevation > wsDS Then wsLeftBankUS = True 'water surface below the left bank
                        End If
                        Dim wsRightBankUS As Boolean = False
                        If leveePropsUS.RightExists AndAlso leveePropsDS.RightExists Then
                            If leveePropsUS.RightElevation > wsUS AndAlso leveePropsDS.RightElevation > wsDS Then wsRightBankUS = True 'water surface below the right bank
                        End If
                        Dim oneMinusZ As Single = 1.0F - pixel.Z
                        Dim wseThisPixel As Single = wsUS * pixel.Z + wsDS * oneMinusZ

                        'If the WSE in US xs is higher than LB or RB and less than DS xs, we are inundating the pixel. 
                        If wsLeftBankUS Then
                            'Check pixel station is between left bank of LB and water surface where it crosses the US xs
                            Dim stationWaterSurface As Double = leveePropsUS.LeftM * pixel.Z + leveePropsDS.LeftM * oneMinusZ
                            If pixel.M < stationWaterSurface Then Return False
                        End If

                        If wsRightBankUS Then
                            'Check pixel station is left of point where water surface in US xs crosses US xs
                            Dim stationWaterSurface As Double = leveePropsUS.RightM * pixel.Z + leveePropsDS.RightM * oneMinusZ
                            If pixel.M > stationWaterSurface Then Return False
                        End If

                        'Compare water surface vs terrain
                        If wseThisPixel > terrain(pixel.Index) + depthThreshold Then Return True

                        Return False
                    End Function

                ' Pixels are processed in parallel. The lambda only reads shared arrays and writes
                ' the pixel's own output index.
                Parallel.ForEach(msxs.MapPoints, _
                    Sub(pixel As XSISMapPoint)
                        If terrain(pixel.Index) <> -9999.0F Then 'No cell center terrain, skip
                            'Loop over timesteps
                            Dim inundatedTSCount = 0
                            For time = arrivalStartIndex To timeCount - 1
                                If isInundated(pixel, time) Then inundatedTSCount += 1
                            Next
                            ' This is a percentage, not a 0 to 1 fraction. For example, 4 wet
                            ' steps out of a 10-step window give 40.
                            If inundatedTSCount <> 0 Then _
                                fracInundated(pixel.Index) = CSng(100 * inundatedTSCount / (timeCount - arrivalStartIndex))
                        End If
                    End Sub)
            Next
        End Sub

        Private Sub ComputeFractionInundatedSA(mps As RASGeometryMapPoints, _
                                               storageAreaWaterSurfaces As Single(,), _
                                               terrain As Single(), _
                                               arrivalStartIndex As Integer, _
                                               depthThreshold As Single, _
                                               fracInundated As Single())
            ' The time dimension is the first dimension of the [time, SA] table.
            Dim timeCount = storageAreaWaterSurfaces.GetLength(0)
            Dim stoAreas = _geometry.StorageArea
            For Each saMap In mps.MappedSAs
                ' The pool must rise above the storage area's minimum elevation plus the threshold
                ' before any of its pixels can count as wet.
                Dim minElev = stoAreas.MinElevation(saMap.ID) + depthThreshold
                For Each pi In saMap.MapPoints
                    If terrain(pi) <> -9999.0F Then
                        Dim cnt = 0
                        For time = arrivalStartIndex To timeCount - 1
                            'check start of inundation
                            Dim wse As Single = storageAreaWaterSurfaces(time, saMap.ID)
                            If wse > minElev Then
                                ' Once that holds, the depth over this pixel must also exceed the
                                ' threshold.
                                If wse - terrain(pi) - depthThreshold > 0 Then
                                    cnt += 1
                                End If
                            End If
                        Next
                        If cnt <> 0 Then fracInundated(pi) = (100 * cnt) / (timeCount - arrivalStartIndex)
                    End If
                Next
            Next
        End Sub

        Private Sub ComputeFractionInundated2D(twoD_Datasets As List(Of String), _
                                               mps As RASGeometryMapPoints, _
                                               terrain As Single(), _
                                               arrivalStartIndex As Integer, _
                                               depthThreshold As Single, _
                                               cache As H5ColumnCache(Of Single), _
                                               fracInundated As Single())

            For Each meshIdx In mps.AllMappedMeshIndexes
                ' The mesh supplies cell minimum elevations. twoD_Datasets is indexed by mesh
                ' index, matching the order in the names list.
                Dim mesh = CType(_geometry.D2FlowArea.Feature(meshIdx), MeshFV2D)
                Dim ds = twoD_Datasets(meshIdx)
                If Not cache.Datasets.Contains(ds) Then cache.EnsureDataset(ds, False)
                Dim dsIdx = cache.GetIndex(ds)

                For Each faceMap In mps.AllMappedCells(meshIdx)
                    Dim cellIdx = faceMap.Index
                    ' One cell's water surface over all time steps. All pixels in the cell share
                    ' it.
                    Dim wses As Single() = cache.Item(dsIdx, cellIdx)
                    Dim timeCount = wses.Count
                    'Check if BT <= BFE
                    Dim cell = mesh.Cell(cellIdx)
                    Dim bottom As Single = cell.MinimumElevation
                    Dim isInundated As Func(Of Integer, Integer, Boolean) = _
                        Function(pixelIdx As Integer, time As Integer)
                            Dim wse = wses(time)
                            ' The same two-stage test as for storage areas, using the cell's
                            ' minimum elevation instead of a storage area minimum.
                            If wse > bottom + depthThreshold AndAlso wse - terrain(pixelIdx) > depthThreshold Then
                                Return True
                            End If
                            Return False
                        End Function

                    For Each pixelIdx In faceMap.MapPoints
                        If terrain(pixelIdx) <> -9999.0F Then
                            Dim inundatedTSCount = 0
                            For time = arrivalStartIndex To timeCount - 1
                                If isInundated(pixelIdx, time) Then inundatedTSCount += 1
                            Next
                            If inundatedTSCount <> 0 Then _
                                fracInundated(pixelIdx) = CSng(100 * inundatedTSCount / (timeCount - arrivalStartIndex))
                        End If
                    Next
                Next
            Next
        End Sub

    End Class

End Namespace
