' Builds horizontal Manning's n breakpoints along cross sections from two sources: a land-cover
' raster sampled along each cross-section line, and polygon regions that carry their own n values.
' The file also wraps a GDAL raster for element sampling. Raster cells crossed by each segment
' become station runs, and runs with the same land cover are merged. Region polygons are clipped
' to each line, overlaps between regions are settled by polygon index, and raster runs are trimmed
' where regions cover their start. Gaps get -9999 fillers, and the merged list is reduced to
' station/n control points written back to each cross section. Each stage fills a local dictionary
' keyed by cross-section ID, and the next stage reads it, so each stage must finish for all
' requested sections before the next one runs.
Imports Geospatial.GDALAssist
Imports H5Assist.VB
Imports Utility.Buffers
Imports Utility.Progress
Imports Utility.Systems
Imports TiffAssist

Partial Public Class RASGeometry
    Inherits Layer
    Implements IStreamableObject

#Region "Manning's n Extraction---------------------------------------------------------------------------------------------------------------------------"

#Region "Public Interface"

    ''' <summary>
    ''' Writes horizontal n breakpoints for the given cross-section IDs, or for all of them when
    ''' none are passed. reportMessages controls both the warning dialog and the progress messages.
    ''' </summary>
    Public Sub ExtractManningsN(Optional xsIDs As IList(Of Integer) = Nothing, Optional reportMessages As Boolean = True)
        Dim rXS = XS
        ' IDs are feature indexes from 0 to FeatureCount-1, so the same number is used for
        ' Feature, GetPolyline and every dictionary below.
        If xsIDs Is Nothing Then xsIDs = Enumerable.Range(0, rXS.FeatureCount).ToList
        If reportMessages Then
            ' Check if vertical variation for n values has been set and warn the user that the LandCoverManningsNRAS will only be able to represent the horizontal
            ' manning's n for the cross sections that have not been set to vertical variations.
            For Each xsID In xsIDs
                Dim frictionMode = XS.GetFrictionMode(xsID)
                ' Any mode other than these two triggers a single warning for the whole batch. The
                ' loop exits after the first hit, and extraction still goes ahead for every
                ' section.
                If frictionMode <> "Basic Mann n" AndAlso frictionMode <> "Horiz Mann n" Then
                    MessageBox.Show("Vertical Variation in Manning's n values has been specified for some of the cross sections. Horizontal Manning's n values will be ignored for those cross sections.", "Some Horitzonal Values Will Be Ignored", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit For
                End If
            Next
        End If

        Using New WaitCursor(SharedData.RasMapper)
            If reportMessages Then SharedData.ReportMessage("Computing Manning's n Values...", False, False)
            ' Declaring variables necessary to integrate Manning's n layer into the XS data
            Dim landCoverNValues As New Dictionary(Of Integer, List(Of ManningsNInfo))
            ' Despite its name, this holds the clipped pieces of the n-region polygons along each
            ' cross section, sorted by start station. Only sections crossed by at least one piece
            ' get a key.
            Dim LandCoverManningsNOutsideRegions As New Dictionary(Of Integer, List(Of ManningsNInfo))

            ' The raster stage runs only when the land-cover layer and its source file exist.
            ' Otherwise only region polygons and fillers feed the result.
            If NValueLayer IsNot Nothing AndAlso NValueLayer.SourceFileExists Then
                Dim nSurfaceLayer = LandCoverManningsN
                ' Compute the LandCover Excludable Areas of Manning's n
                nSurfaceLayer.EnsureCurrentData()

                Dim nValueLayerValues As New Dictionary(Of Integer, List(Of ManningsNInfo))

                Dim NValueLayerRaster As RasterM
                If System.IO.File.Exists(NValueLayer.TiffFilename) Then
                    ' When a tiff exists, only its cell size is taken from the tile reader, and
                    ' the raster actually used is rebuilt over the layer extent at that
                    ' resolution. CInt rounds, so the grid can differ from the extent by up to
                    ' half a cell.
                    Using converter = New TiffAssist.ConvertToIntegerTiffReader(NValueLayer.TiffFilename)
                        NValueLayerRaster = ImageLayer.TiffTileRaster(converter.GetReader())
                        Dim nColumn = CInt(NValueLayer.Extent.Width / NValueLayerRaster.CellSize)
                        Dim nRow = CInt(NValueLayer.Extent.Height / NValueLayerRaster.CellSize)
                        NValueLayerRaster = New RasterM(nRow, nColumn, NValueLayer.Extent)
                    End Using
                Else
                    ' Without a tiff, the grid is sized for about 10,000 cells and the cell size
                    ' is rounded to one significant digit. Example: a 5000 by 2000 extent gives
                    ' sqrt(1000) ≈ 31.6, rounded to 32. OOM is 2, so 0.32 rounds to 0.3 and the
                    ' cell size becomes 30, giving 167 columns and 67 rows.
                    Dim numCells As Integer = 10000
                    Dim cellSize = Math.Round(Math.Sqrt(NValueLayer.Extent.Width * NValueLayer.Extent.Height / numCells), 0)
                    Dim OOM = Math.Floor(Math.Log10(cellSize) + 1)
                    cellSize = cellSize / (Math.Pow(10, OOM))
                    cellSize = Math.Round(cellSize, 1) * Math.Pow(10, OOM)
                    ' Math.Max keeps at least one row and one column when the extent is smaller
                    ' than a cell.
                    Dim nColumn = Math.Max(1, CInt(NValueLayer.Extent.Width / cellSize))
                    Dim nRow = Math.Max(1, CInt(NValueLayer.Extent.Height / cellSize))
                    NValueLayerRaster = New RasterM(nRow, nColumn, NValueLayer.Extent)
                End If

                Dim nValueLayerSpatialIndex As New SpatialIndex(Of Integer)(NValueLayerRaster)
                ' Maps each tile ID of the coarse raster to the cross-section segments that pass
                ' through it, along with the station where each segment begins, so each tile's IDs
                ' are read only once.
                Dim tileSegments As New Dictionary(Of Integer, List(Of RasMapperLib.Terrain.PolylineSegmentStartStation))
                Dim rr As New RasterizeSegment(NValueLayerRaster)

                ' Find the tiles crossed by each cross section segment
                For Each xsID In xsIDs
                    Dim region = CType(rXS.Feature(xsID), Polyline)
                    nValueLayerSpatialIndex.Add(region, xsID)

                    ' Running station along the whole polyline. It adds the unclipped segment
                    ' length, so stations stay measured from the polyline start even when a
                    ' segment is clipped to the raster.
                    Dim xsDist As Double = 0

                    For j = 0 To region.SegmentCount - 1
                        Dim seg = region.Segment(j)
                        ' Segments lying wholly outside the raster extent add no tiles but still
                        ' advance the station.
                        If seg.ClipToExtent(NValueLayerRaster) Then
                            rr.ComputeCells(seg,
                                Sub(tileID)
                                    If Not tileSegments.ContainsKey(tileID) Then
                                        tileSegments.Add(tileID, New List(Of RasMapperLib.Terrain.PolylineSegmentStartStation))
                                    End If
                                    tileSegments(tileID).Add(New RasMapperLib.Terrain.PolylineSegmentStartStation With {
                                        .PolylineIndex = xsID,
                                        .SegmentIndex = j,
                                        .SegmentStartingStation = xsDist})
                                End Sub)
                        End If

                        xsDist += region.Segment(j).Length
                    Next
                Next

                ' Integrate n values from the tiles themselves
                Dim tileLandCoverIDs As Integer() = Nothing
                For Each tileID In tileSegments.Keys

                    Dim tileRaster As New RasterM
                    ' Tiles are 256 by 256 cells, which matches the 65,536-element ID buffer
                    ' filled row by row below.
                    NValueLayerRaster.SetCellTileRasterM(tileID, 256, tileRaster)

                    ' temporarily store Id values here
                    Dim idValues = New Single(65535) {}
                    ' Cells that GetTileValues leaves unwritten keep -9999, which converts to a
                    ' negative ID and is skipped in the cell callback.
                    ArraySetAllVB(idValues, -9999.0F)

                    NValueLayer.GetTileValues(idValues, tileRaster, "ID", Nothing)

                    ' This array is reused across tiles; the lambda below reads the values for the
                    ' tile currently being processed.
                    tileLandCoverIDs = idValues.Select(Function(id) CInt(id)).ToArray()

                    Dim segments = tileSegments(tileID)
                    For i = 0 To segments.Count - 1
                        Dim segInfo = segments(i)
                        Dim xsIndex = segInfo.PolylineIndex
                        Dim segIndex = segInfo.SegmentIndex
                        ' The segment is re-read from the polyline rather than taken from the
                        ' clipped copy. That way t0 and t1 are fractions of the full segment and
                        ' combine correctly with its start station.
                        Dim segment = CType(rXS.Feature(xsIndex), Polyline).Segment(segIndex)
                        Dim tileRasterizer As New RasterizeSegment(tileRaster)
                        Dim segStartSta = segInfo.SegmentStartingStation
                        ' Every crossed cell records its own station range: where the segment
                        ' enters and leaves the cell. The compression step below merges runs of
                        ' equal land cover.
                        tileRasterizer.ComputeCells(segment,
                            Sub(row, col)
                                ' The cell index is row-major within the tile: row times the tile
                                ' column count, plus column.
                                Dim landCoverID = tileLandCoverIDs(row * tileRaster.Cols + col)
                                If landCoverID < 0 Then Return
                                Dim cellSeg = segment
                                Dim t0, t1 As Double
                                ' t0 and t1 are the segment parameters where it enters and leaves
                                ' this cell. A segment that does not reach inside the cell's
                                ' bounds yields no entry.
                                If Not cellSeg.ClipToExtent(tileRaster.CellMinX(col), tileRaster.CellMaxX(col), tileRaster.CellMinY(row), tileRaster.CellMaxY(row), t0, t1) Then Return

                                If Not nValueLayerValues.ContainsKey(xsIndex) Then
                                    nValueLayerValues.Add(xsIndex, New List(Of ManningsNInfo))
                                End If

                                Dim nValueInfo As New ManningsNInfo
                                ' Example: a segment starting at station 200 with length 50 that
                                ' crosses the cell between t0 = 0.2 and t1 = 0.6 gives a run from
                                ' 210 to 230.
                                nValueInfo.StartSta = segStartSta + t0 * segment.Length
                                nValueInfo.EndSta = segStartSta + t1 * segment.Length
                                nValueInfo.LandCover = landCoverID
                                ' Override -1 marks an entry as coming from the land-cover raster
                                ' rather than from a region polygon; later stages test this value.
                                nValueInfo.Override = -1
                                nValueInfo.nValue = nSurfaceLayer.GetManningsN(landCoverID)
                                nValueLayerValues(xsIndex).Add(nValueInfo)
                            End Sub, 0)
                    Next
                Next

                ' Compress Values Along Each Cross Section
                For Each xsId In xsIDs
                    Dim regionNvalues As List(Of ManningsNInfo)
                    If nValueLayerValues.ContainsKey(xsId) Then
                        regionNvalues = nValueLayerValues(xsId)
                    Else
                        Continue For
                    End If

                    ' After sorting by station, consecutive runs with the same land cover are
                    ' merged. Example: runs 0-5 and 5-12 of cover 3, then 12-20 of cover 7, become
                    ' 0-12 of cover 3 and 12-20 of cover 7.
                    Dim nValueCompList As List(Of ManningsNInfo) = regionNvalues.OrderBy(Function(manningsninfo) manningsninfo.StartSta).ToList
                    Dim nValuesOrdered As New List(Of ManningsNInfo)
                    Dim currentInfo As ManningsNInfo = nValueCompList.First
                    ' The first run is stretched back to station 0, so any leading stretch without
                    ' valid cells takes the first cover found.
                    currentInfo.StartSta = 0
                    nValuesOrdered.Add(currentInfo)
                    Dim j = 0
                    For Each nInfo In nValueCompList
                        Dim lastValIndex = nValuesOrdered.Count - 1
                        Dim lastInfo = nValuesOrdered.Last
                        If nInfo.LandCover <> lastInfo.LandCover Then
                            nValuesOrdered.Add(nInfo)
                            ' The previous merged run now ends where the new cover begins, which
                            ' also closes small gaps between cells. The changed copy is written
                            ' back by index so the list keeps the update.
                            lastInfo.EndSta = nInfo.StartSta
                            nValuesOrdered(lastValIndex) = lastInfo
                        End If
                        ' to account last nInfo differing from second last, catering for single nDvalue
                        If j = nValueCompList.Count - 1 Then
                            lastInfo = nValuesOrdered.Last
                            lastInfo.EndSta = nInfo.EndSta
                            nValuesOrdered(nValuesOrdered.Count - 1) = lastInfo
                        End If
                        currentInfo = nInfo
                        j += 1
                    Next
                    ' Dictionary.Add throws on a duplicate key, so each ID must appear only once
                    ' in xsIDs.
                    landCoverNValues.Add(xsId, nValuesOrdered)
                Next
            End If

            ' Now compute the LandCoverRegions for Manning's n
            Dim LandCoverManningsNRegions = LandCoverRegions
            ' Region polygons are processed only when any exist. Each polygon's index serves as
            ' both its Override and its LandCover value.
            If LandCoverManningsNRegions.FeatureCount > 0 Then
                Dim regionValues As New Dictionary(Of Integer, List(Of ManningsNInfo))
                ' Cycle through cross sections
                For xsIndex As Integer = 0 To xsIDs.Count - 1
                    Dim xsid = xsIDs(xsIndex)

                    Dim fidValues As New List(Of ManningsNInfo)
                    Dim region = CType(rXS.Feature(xsid), Polyline)
                    ' Cycle through landcover polygons and assign them the extra properties that were assigned to the Manning's n region
                    For i = 0 To LandCoverManningsNRegions.FeatureCount - 1
                        ' One region can cross a cross section several times, giving several
                        ' pieces that are each recorded separately.
                        Dim clippedPolylines = LandCoverManningsNRegions(i).ClipPolyline(region)
                        If clippedPolylines Is Nothing Then Continue For
                        For Each lep In clippedPolylines
                            Dim nValueInfo As New ManningsNInfo

                            ' Remember where this landcover region was with respect to the cross section
                            Dim p1 = region.NearestPointOnPolyline(lep.FirstPointM)
                            Dim p2 = region.NearestPointOnPolyline(lep.LastPointM)
                            nValueInfo.StartSta = region.DistanceAlong(p1)
                            nValueInfo.EndSta = region.DistanceAlong(p2)
                            nValueInfo.Override = i
                            nValueInfo.LandCover = i
                            nValueInfo.nValue = LandCoverManningsNRegions.GetManningNValue(i)
                            fidValues.Add(nValueInfo)
                        Next
                    Next

                    regionValues.Add(xsid, fidValues)
                Next

                For Each xsId In xsIDs
                    Dim regionfidValues As List(Of ManningsNInfo)
                    If regionValues.ContainsKey(xsId) Then
                        regionfidValues = regionValues(xsId)
                    Else
                        Continue For
                    End If
                    Dim fidCompList As List(Of ManningsNInfo) = regionfidValues.OrderBy(Function(manningsninfo) manningsninfo.StartSta).ToList
                    ' Sections that no region crosses get no key, so later stages treat them as
                    ' raster-only.
                    If fidCompList.Count = 0 Then Continue For
                    LandCoverManningsNOutsideRegions.Add(xsId, fidCompList)
                Next

            End If
            ' Collects, for each cross section, the resolved region pieces followed by the raster
            ' runs that survive trimming.
            Dim LandCoverManningsNInsideRegions = New Dictionary(Of Integer, List(Of ManningsNInfo))
            For Each xsId In xsIDs
                Dim FIDLandCoverManningsNValues = New List(Of ManningsNInfo)
                If LandCoverManningsNOutsideRegions.Count > 0 AndAlso LandCoverManningsNOutsideRegions.ContainsKey(xsId) Then
                    ' manipulating nvalues of preceding landcover lower in priotity than the current cover
                    For i = 0 To LandCoverManningsNOutsideRegions(xsId).Count - 1
                        Dim xsIdLC = LandCoverManningsNOutsideRegions(xsId)(i)

                        ' getting the landcovers preceding the current landcover
                        Dim sta = xsIdLC.EndSta
                        ' The regions containing the point at this piece's end station, found with
                        ' zero tolerance, are the candidates whose pieces may begin inside this
                        ' one.
                        Dim priorLandcoverList = LandCoverRegions.SpatialQueryFIDs(XS.GetPolyline(xsId).PointAtDistance(sta).PointM, 0)

                        For ii = 0 To LandCoverManningsNOutsideRegions(xsId).Count - 1
                            Dim xsIdLC2 = LandCoverManningsNOutsideRegions(xsId)(ii)
                            If (priorLandcoverList.Contains(xsIdLC2.Override)) Then
                                ' if nValue is set for the preceding landcover, in a downstream sta
                                If xsIdLC2.StartSta > xsIdLC.StartSta AndAlso xsIdLC2.StartSta <= xsIdLC.EndSta Then
                                    ' landcover of lower priority will be over written when mapping over lower priority landcover polygons of higher priority
                                    If xsIdLC2.Override < xsIdLC.Override Then
                                        ' The replacement keeps the cut piece's end, override and
                                        ' n; LandCover is not set.
                                        Dim xsId123 As New ManningsNInfo With {
                                            .StartSta = xsIdLC.EndSta,
                                            .EndSta = xsIdLC2.EndSta,
                                            .Override = xsIdLC2.Override,
                                            .nValue = xsIdLC2.nValue}
                                        ' Changes are made in place in the list being scanned, so
                                        ' later outer iterations see the trimmed pieces.
                                        LandCoverManningsNOutsideRegions(xsId)(ii) = xsId123
                                    End If
                                End If
                            End If
                        Next
                    Next

                    For Each xsInfo In LandCoverManningsNOutsideRegions(xsId)
                        FIDLandCoverManningsNValues.Add(xsInfo)
                    Next
                End If

                ' appending inside and outside Manning's n regions for each cross section to one list
                If landCoverNValues.Count > 0 AndAlso landCoverNValues.ContainsKey(xsId) Then
                    ' Each raster run has its start pushed forward past any region coverage. Only
                    ' the start moves; the part of the run before the first uncovered point is
                    ' dropped.
                    For Each nvalueinfo In landCoverNValues(xsId)
                        If LandCoverManningsNOutsideRegions.ContainsKey(xsId) Then
                            ' finding insideoutside overlap and removing defined outside landcovers
                            Dim currentlandcover = nvalueinfo.StartSta
                            Dim currentLandcoverList = LandCoverRegions.SpatialQueryFIDs(XS.GetPolyline(xsId).PointAtDistance(currentlandcover).PointM, 0)
                            Dim lastregion = LandCoverManningsNOutsideRegions(xsId)
                            Dim lastLandCover = Double.MinValue
                            ' Walks forward from the run start. At each point it finds the
                            ' covering regions, jumps to the farthest end among their pieces that
                            ' contain the point, and queries again. It stops when no region covers
                            ' the point or the run's end is reached. Example: a run from 0 to 100,
                            ' with a region piece at 0-40 and nothing at 40, ends up starting at
                            ' 40.
                            While currentLandcoverList.Count <> 0 AndAlso currentlandcover < nvalueinfo.EndSta
                                Dim lastOverriddenStart = Double.MinValue
                                Dim lastOverrridenValue = -1
                                For Each landcover In currentLandcoverList
                                    For Each nvalueinfoOutsideRegion In lastregion
                                        If landcover = nvalueinfoOutsideRegion.Override AndAlso nvalueinfoOutsideRegion.StartSta <= currentlandcover AndAlso nvalueinfoOutsideRegion.EndSta > currentlandcover Then
                                            ' For each covering region only its first listed piece
                                            ' containing the current point is checked. The jump
                                            ' target is the largest end station among those pieces.
                                            If nvalueinfoOutsideRegion.EndSta > lastOverriddenStart Then
                                                lastOverriddenStart = nvalueinfoOutsideRegion.EndSta
                                                lastOverrridenValue = nvalueinfoOutsideRegion.Override
                                                GoTo nextlandcover
                                            End If
                                            Exit For
                                        End If
                                    Next
nextlandcover:
                                Next
                                ' If the jump target did not move past the current point, stop
                                ' walking. Otherwise the same point would be queried forever.
                                If lastOverriddenStart <= currentlandcover Then
                                    ' this is to catch infinite looping as a result of the lastOverridenStart not increasing
                                    Exit While
                                Else
                                    currentlandcover = lastOverriddenStart
                                    currentLandcoverList = LandCoverRegions.SpatialQueryFIDs(XS.GetPolyline(xsId).PointAtDistance(currentlandcover).PointM, 0)
                                    lastLandCover = lastOverriddenStart
                                End If
                            End While

                            ' A run fully covered by regions is dropped.
                            If currentlandcover < nvalueinfo.EndSta Then
                                nvalueinfo.StartSta = currentlandcover
                                FIDLandCoverManningsNValues.Add(nvalueinfo)
                            End If
                        Else
                            ' when no Manning's n region overlaps the cross section
                            FIDLandCoverManningsNValues.Add(nvalueinfo)
                        End If
                    Next
                End If
                LandCoverManningsNInsideRegions.Add(xsId, FIDLandCoverManningsNValues)
            Next

            ' Compute Manning's N at all other locations on the cross sections
            For Each xsId In xsIDs
                ' Fills every stretch of the cross section that has no entry with a -9999 filler,
                ' so the n list spans station 0 to the polyline length.
                Dim previousEndSta As Double = 0
                Dim regionNvalues As List(Of ManningsNInfo) = LandCoverManningsNInsideRegions(xsId)
                ' The loop walks a sorted copy, so fillers can be appended to the dictionary's
                ' list while it runs.
                Dim nValueCompList As List(Of ManningsNInfo) = regionNvalues.OrderBy(Function(manningsninfo) manningsninfo.StartSta).ToList

                ' Gaps at or below one unit of the horizontal display precision are ignored; with
                ' 2 decimal places, minGap is 0.01.
                Dim minGap = 1 / (10 ^ SharedData.HorizontalDecimalPlaces)
                For Each nInfo In nValueCompList
                    If nInfo.StartSta > previousEndSta Then
                        If nInfo.StartSta - previousEndSta > minGap Then
                            Dim mnInfo As New ManningsNInfo
                            mnInfo.StartSta = previousEndSta
                            mnInfo.EndSta = nInfo.StartSta
                            mnInfo.nValue = -9999.0!
                            mnInfo.LandCover = -1
                            mnInfo.Override = -1
                            LandCoverManningsNInsideRegions(xsId).Add(mnInfo)
                        End If
                    End If
                    ' Because the largest end seen so far is kept, overlapping entries never
                    ' produce a filler.
                    previousEndSta = Math.Max(previousEndSta, nInfo.EndSta)
                Next
                ' An empty list gets one filler from 0 to the full length.
                If nValueCompList.Count = 0 OrElse previousEndSta < XS.GetPolyline(xsId).Length Then
                    Dim mnInfo As New ManningsNInfo
                    mnInfo.StartSta = previousEndSta
                    mnInfo.EndSta = XS.GetPolyline(xsId).Length
                    mnInfo.nValue = -9999.0!
                    mnInfo.LandCover = -1
                    mnInfo.Override = -1
                    LandCoverManningsNInsideRegions(xsId).Add(mnInfo)
                End If
            Next
            ' Set the Manning's n value for each cross section
            For Each xsId In xsIDs
                ' Get manning's n values
                Dim startStations As New List(Of Double)
                Dim nValues As New List(Of Single)
                Dim regionfidValues As List(Of ManningsNInfo) = LandCoverManningsNInsideRegions(xsId)
                ' The sorted list is reduced to breakpoints: each station starts a new n value
                ' that holds until the next station.
                Dim fidCompList As List(Of ManningsNInfo) = regionfidValues.OrderBy(Function(manningsninfo) manningsninfo.StartSta).ToList
                If fidCompList.Count = 0 Then Continue For
                Dim runningInfo As ManningsNInfo = fidCompList.First

                startStations.Add(runningInfo.StartSta)
                nValues.Add(runningInfo.nValue)
                Dim lastNValue = runningInfo.nValue
                Dim lastEndSta = runningInfo.EndSta
                Dim lastValue = runningInfo.nValue
                ' An Override other than -1 marks a region piece. Such pieces always start a
                ' breakpoint, even when their n equals the previous value.
                Dim isLastVertical As Boolean = False    ' was the last entry for this key given an associated vertical variation
                Dim lastVerticalEndSta As Double = 0

                If runningInfo.Override <> -1 Then
                    isLastVertical = True
                    lastVerticalEndSta = runningInfo.EndSta
                End If

                For Each nInfo In fidCompList
                    ' Skips the first entry, which was already emitted, and any entry that Equals
                    ' reports as equal to it.
                    If nInfo.Equals(runningInfo) Then Continue For
                    ' When a region piece ends before the next entry starts, a breakpoint at the
                    ' region's end restores lastValue, the n of the entry reaching farthest so
                    ' far. Example: cover 0-50 with n 0.05, region 20-40 with n 0.1 and cover
                    ' 50-90 with n 0.08 give breakpoints 0:0.05, 20:0.1, 40:0.05 and 50:0.08.
                    If isLastVertical AndAlso lastVerticalEndSta < nInfo.StartSta Then
                        startStations.Add(lastVerticalEndSta)
                        nValues.Add(lastValue)
                    End If
                    If nInfo.Override <> -1 Then
                        startStations.Add(nInfo.StartSta)
                        nValues.Add(nInfo.nValue)
                        lastVerticalEndSta = nInfo.EndSta
                        isLastVertical = True
                    Else
                        ' Raster runs and fillers add a breakpoint only when their n differs from
                        ' the preceding entry's n, so adjacent equal values collapse into one.
                        If nInfo.nValue <> lastNValue Then
                            startStations.Add(nInfo.StartSta)
                            nValues.Add(nInfo.nValue)
                            isLastVertical = False
                        End If
                    End If

                    lastNValue = nInfo.nValue
                    If nInfo.EndSta > lastEndSta Then
                        lastEndSta = nInfo.EndSta
                        lastValue = nInfo.nValue
                    End If
                Next
                ' Apply LandCoverManningsNRAS values to the XS controls. Reproducing control points
                Dim mannings = New Point2DCollection
                For i = 0 To nValues.Count - 1
                    ' Stations are narrowed to Single for the control points.
                    mannings.Add(New Point2D(CSng(startStations(i)), nValues(i)))
                Next
                XS.SetManningsN(xsId, mannings)
                ' Sections in Basic mode are switched to horizontal mode; any other mode is left
                ' as it was, as the earlier warning describes.
                If XS.GetFrictionMode(xsId) = "Basic Mann n" Then
                    XS.SetFrictionMode(xsId, "Horiz Mann n")
                End If
            Next
            If reportMessages Then SharedData.ReportMessage("Computing Manning's n Values... done", True, False)
        End Using
    End Sub

#End Region

#End Region

#Region "Sampling Raster Data To Computation Elements------------------------------------------------------------------------------------------------------"

#Region "Public Interface"

    ''' <summary>
    ''' Samples the raster to each computational element and saves the results
    ''' </summary>
    ''' <param name="h5w">The H5Writer object that is used to interface with the HDF5 file and write bulk data</param>
    ''' <param name="gdr">The GDALRaster to sample</param>
    ''' <param name="folder">The output directory path</param>
    ''' <param name="prog">Progress for the function</param>
    ''' <returns></returns>
    Public Function SampleElementsAndSave(h5w As H5Writer,
                                      gdr As GDALRaster,
                                      folder As String,
                                      Optional prog As ProgressReporter = Nothing) As Boolean

        ' Wraps the GDAL raster in a RasterM and passes it, with the raster's projection, to the
        ' overload that samples and writes. That overload's result is returned unchanged.
        Dim Raster = New RasterM(gdr)
        Return SampleElementsAndSave(h5w, Raster, gdr.GetProjection, folder, prog)

    End Function

#End Region

#End Region

End Class
