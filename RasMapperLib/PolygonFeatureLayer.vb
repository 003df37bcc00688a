' Keeps a layer of polygon features whose rows carry derived Count, Length and Area columns plus a
' hidden, lazily built triangulation. It answers point hit tests and area-based selections, unions
' every polygon into one with Clipper, and burns an attribute into a raster by running
' gdal_rasterize and overlaying the resulting TIFF. Shared routines also assemble closed polygons
' from an unordered segment list. Segments are bucketed by a spatial index and each bucket is
' chained into rings and open polylines. A final pass then chains the leftover polylines from all
' buckets. The open polylines and their lowest-Y bookkeeping live in lists passed between passes,
' so ring pieces split across buckets can still be joined.
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Launchers
Imports Geospatial.Sorting
Imports RasMapperLib.Utilities
Imports System.Data
Imports System.IO
Imports TableNames = RasMapperLib.RASResultsMap
Imports Utility.Progress


Public Class PolygonFeatureLayer
    Inherits FeatureLayer

#Region "Constants"

    ''' <summary>
    ''' Column keys used by LoadDefaultAttributeColumns, ResetFeatureAttributes and the development
    ''' TIN cache; a key must match in all of these places or row lookups will miss the column.
    ''' </summary>
    Private Const sArea As String = "Area"
    Private Const sCount As String = "Count"
    Private Const sLength As String = "Length"
    Private Const sParts As String = "Parts"
    Private Const sDevelopmentTin As String = "Development TIN"



#End Region

    ''' <summary>
    ''' Every constructor below sets this to "Polygon" after the base constructor runs.
    ''' </summary>
    Public Overrides Property SimpleFeatureTypeName As String

    Sub New(name As String, forwardEditRequestsToParent As Boolean)
        MyBase.New(name, forwardEditRequestsToParent)
        SimpleFeatureTypeName = "Polygon"
    End Sub

    Sub New()
        MyBase.New("Polygon Layer")
        SimpleFeatureTypeName = "Polygon"
    End Sub

    Sub New(name As String)
        MyBase.New(name)
        SimpleFeatureTypeName = "Polygon"
    End Sub

    Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        SimpleFeatureTypeName = "Polygon"
    End Sub

    ''' <summary>
    ''' Count, Length and Area are grayed out because ResetFeatureAttributes recomputes them from
    ''' geometry. The TIN column is invisible and holds a cached DevelopmentTin object rather than
    ''' user data.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        AddAttributeColumn(sCount, GetType(Int32), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sLength, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sArea, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDevelopmentTin, GetType(DevelopmentTin), Nothing, DataColumnViewState.Invisible)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        ' Polygon-specific plot options are appended after the base options, so base entries keep
        ' their positions.
        options.AddRange(RasMapperLib.Polygon.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

#Region "Accessors"
    ''' <summary>
    ''' Gets polygon according to FID
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Polygon
        Get
            ' Goes through Polygon(fid), so a slot that does not hold a Polygon yields the null
            ' polygon rather than Nothing.
            Return Me.Polygon(index)
        End Get
    End Property
#End Region

    Overloads Function AddFeature(poly As Polygon) As DataRow

        Return MyBase.AddFeature(poly)

    End Function

    Public Function Polygon(fid As Integer) As Polygon
        ' TryCast gives Nothing when the stored feature is missing or of another type; that case
        ' falls back to ResolveNullFeature.
        Dim pgon As Polygon = TryCast(Feature(fid), Polygon)
        If pgon Is Nothing Then
            Return ResolveNullFeature()
        Else
            Return pgon
        End If
    End Function

    ''' <summary>
    ''' The placeholder used by Polygon(fid) and the indexer whenever a slot holds no Polygon.
    ''' </summary>
    Public Overrides Function ResolveNullFeature() As Feature
        Return RasMapperLib.Polygon.NullPolygon()
    End Function

    ''' <summary>
    ''' A negative signed area means the ring runs the opposite way, so such features are replaced
    ''' with reversed copies. Afterwards every polygon in the layer has non-negative area; for
    ''' example, a unit square with area -1 becomes a square with area 1.
    ''' </summary>
    Protected Sub EnsurePositivePolygonOrientations()
        For i As Integer = 0 To FeatureCount() - 1
            Dim pgon As Polygon = Polygon(i)
            If pgon.Area < 0 Then
                SetFeature(i, pgon.Reverse)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Lazy cache: the triangulation is built on first request and stored in the hidden column.
    ''' ResetFeatureAttributes writes Nothing back, so the next call rebuilds it from the current
    ''' geometry. If ComputeDevelopmentTIN returns Nothing (two or fewer points), the stored value
    ''' is empty again and each later call repeats the attempt.
    ''' </summary>
    Function GetDevelopmentTin(fid As Integer) As DevelopmentTin
        Dim value As Object = FeatureRow(fid)(sDevelopmentTin)
        If value Is Nothing OrElse IsDBNull(value) Then
            Dim devTin As DevelopmentTin = ComputeDevelopmentTIN(Polygon(fid))
            SetDevelopmentTin(fid, devTin)
            Return devTin
        Else
            Return TryCast(value, DevelopmentTin)
        End If
    End Function

    Private Sub SetDevelopmentTin(fid As Integer, devTin As DevelopmentTin)
        FeatureRow(fid)(sDevelopmentTin) = devTin
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing polygon or one with two or fewer points. Otherwise it runs a
    ''' Delaunay triangulation of the polygon alone, with every optional input left empty or NaN and
    ''' only the size-scaled area tolerance supplied.
    ''' </summary>
    Public Shared Function ComputeDevelopmentTIN(pgon As Polygon) As DevelopmentTin
        Dim sw As Stopwatch = Stopwatch.StartNew

        Dim devTIN As DevelopmentTin
        If pgon Is Nothing OrElse pgon.Count <= 2 Then
            devTIN = Nothing
        Else
            Dim areaTol As Double = GetAreaTolerance(pgon)
            Dim tinFactory As New DelaunayTINFactory(areaTol)
            devTIN = tinFactory.ComputeTIN(pgon, Nothing, Nothing, Nothing, False, Double.NaN, Nothing, Nothing, Nothing, Double.NaN, False)
            sw.Stop()
        End If
        Return devTIN
    End Function

    ''' <summary>
    ''' Invalid polygons give Nothing instead of an index, so callers must check the result before
    ''' querying it.
    ''' </summary>
    Public Function GetSegmentSpatialIndex(fid As Integer) As SpatialIndex(Of Integer)
        Dim pgon As Polygon = Me.Polygon(fid)
        If Not RasMapperLib.Polygon.IsValidPolygon(pgon) Then
            Return Nothing
        Else
            Return pgon.GenerateSegmentSpatialIndex
        End If
    End Function

    Public Function GetAreaTolerance(fid As Integer) As Double
        Return GetAreaTolerance(Polygon(fid))
    End Function

    ''' <summary>
    ''' The tolerance scales with the polygon's linear size, and Abs makes it independent of ring
    ''' orientation. Example: an area of 1,000,000 gives Sqrt = 1000, so the tolerance is 0.001. Two
    ''' or fewer points give NaN.
    ''' </summary>
    Public Shared Function GetAreaTolerance(pgon As Polygon) As Double
        If pgon Is Nothing OrElse pgon.Count <= 2 Then Return Double.NaN
        Return Math.Sqrt(Math.Abs(pgon.Area)) / 1000000
    End Function

    ''' <summary>
    ''' Linear scan over all fids in ascending order. The query is lazy, so each enumeration re-runs
    ''' the containment tests against the layer's current contents.
    ''' </summary>
    Function HitTestIndexes(ptm As PointM) As IEnumerable(Of Integer)
        Return Enumerable.Range(0, FeatureCount) _
            .Where(Function(fid) Polygon(fid).Contains(ptm))
    End Function

    ''' <summary>
    ''' Gets features that intersect a point
    ''' </summary>
    Function HitTest(ptm As PointM) As IEnumerable(Of Polygon)
        ' Unlike HitTestIndexes, this returns polygon objects rather than fids, and it only sees
        ' features that are Polygons; Nothing entries are skipped.
        Return Polygons.Where(Function(pgon) pgon IsNot Nothing AndAlso pgon.Contains(ptm))
    End Function

    ''' <summary>
    ''' Replaces the current selection with the fids that pass the row filter and are hit-testable,
    ''' and whose area meets the bound. Both comparisons are inclusive, and Area is the signed
    ''' value, so reversed rings compare as negative numbers.
    ''' </summary>
    Public Sub SelectPolygonsUsingArea(area As Double, greaterThan As Boolean)

        SelectedFeatures.ClearSelection()

        Dim results As New List(Of Integer)
        For fid As Integer = 0 To FeatureCount() - 1
            'Check if it passes the current filter
            If FeatureRowFilter Is Nothing OrElse FeatureRowFilter(FeatureRow(fid)) = True Then
                If FeatureIsHitTestable(fid) Then
                    Dim a As Double = Polygon(fid).Area
                    If greaterThan Then
                        If a >= area Then
                            results.Add(fid)
                        End If
                    Else
                        If a <= area Then
                            results.Add(fid)
                        End If
                    End If
                    SelectedFeatures.AddRange(results)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Only Polygon features may be placed in this layer.
    ''' </summary>
    Overrides Function AvailableFeatureTypes() As List(Of Type)

        Return New Type() _
        {
            GetType(Polygon)
        } _
        .ToList

    End Function

    ''' <summary>
    ''' Refreshes the derived columns for one fid from its geometry. It also clears the cached
    ''' triangulation, so GetDevelopmentTin cannot hand back a mesh built from old geometry.
    ''' </summary>
    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)

        Dim pgon As Polygon = Polygon(fid)
        If pgon Is Nothing Then
            Me.FeatureRow(fid)(sCount) = 0
            Me.FeatureRow(fid)(sLength) = 0.0
            Me.FeatureRow(fid)(sArea) = 0.0
        Else
            Me.FeatureRow(fid)(sCount) = pgon.Count
            Me.FeatureRow(fid)(sLength) = pgon.Length
            ' Stored as the signed area, so a reversed ring shows a negative value in the table.
            Me.FeatureRow(fid)(sArea) = pgon.Area
        End If

        Me.SetDevelopmentTin(fid, Nothing)

    End Sub

    ''' <summary>
    ''' Unions every part of every polygon feature into one new layer; this layer is not modified.
    ''' Clipper works on integer coordinates, so values are scaled by 1000 and rounded, which keeps
    ''' three decimals. Example: x = 12.34567 becomes 12345.67, CLng rounds it to 12346, and it
    ''' comes back as 12.346.
    ''' </summary>
    Public Function MergeAllPolygons() As PolygonFeatureLayer

        Dim c As New Clipper()

        Dim addedFeature As New List(Of IntPoint)

        Dim scaleFactor As Double = 1000

        For fno As Integer = 0 To FeatureCount() - 1

            Dim feat As Feature = Feature(fno)

            ' Features that are not Polygons contribute nothing to the union.
            If TypeOf feat Is Polygon Then

                Dim pgon As Polygon = feat

                For iPart As Integer = 0 To pgon.PartsCount - 1

                    addedFeature.Clear()

                    ' Part end indexes are inclusive, so each part's full point range is copied.
                    For index = pgon.PartStartIndex(iPart) To pgon.PartEndIndex(iPart)

                        Dim pt As PointM = pgon.PointM(index)

                        addedFeature.Add(New IntPoint(CLng(pt.X * scaleFactor), CLng(pt.Y * scaleFactor)))

                    Next

                    ' The first part of feature 0 is the subject and all others are clip paths. A
                    ' union of subject and clip with non-zero fill merges overlapping areas into
                    ' one outline.
                    If fno = 0 And iPart = 0 Then
                        c.AddPath(addedFeature, PolyType.ptSubject, True)
                    Else
                        c.AddPath(addedFeature, PolyType.ptClip, True)
                    End If

                Next

            End If

        Next

        Dim solution As New List(Of List(Of IntPoint))
        Try
            ' If Execute throws, the message is shown and the method carries on with whatever
            ' solution holds. An empty solution ends in Nothing below.
            c.Execute(ClipType.ctUnion, solution, PolyFillType.pftNonZero, PolyFillType.pftNonZero)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' No output paths means there is nothing to merge, and the caller receives Nothing instead
        ' of an empty layer.
        If solution.Count > 0 Then

            Dim partStartIndexes As New List(Of Integer)
            Dim points As New PointMs
            For Each iPart As List(Of IntPoint) In solution

                Dim pt As IntPoint
                If iPart.Count > 0 Then
                    ' Each non-empty output path becomes one part, beginning at the current point
                    ' count. Holes and outer rings are therefore stored alike as parts.
                    partStartIndexes.Add(points.Count)
                    ' Points are copied in reverse, which flips the orientation of each ring
                    ' Clipper returned. Division by the scale factor restores the original units.
                    For iPoint As Integer = iPart.Count - 1 To 0 Step -1

                        pt = iPart(iPoint)

                        points.Add(pt.X / scaleFactor, pt.Y / scaleFactor)

                    Next
                End If

            Next

            ' The result is a new layer named "Merged" holding a single multi-part polygon.
            Dim p As New PolygonFeatureLayer("Merged")
            Dim pgon As New Polygon(points, partStartIndexes.ToArray())
            p.AddFeature(pgon)
            Return p

        Else

            Return Nothing

        End If


    End Function

    Public Sub RasterizePolygonAttributes()

    End Sub

    ''' <summary>
    ''' Runs gdal_rasterize on this layer's source file to burn attColname into rasterFilename,
    ''' echoing tool output and errors to the status log. It then reads the first image's size from
    ''' the TIFF and adds the file as an overlay. The raster must exist after the tool runs, or
    ''' opening the reader fails.
    ''' </summary>
    Public Sub ConvertFeaturesToRaster(rasterFilename As String, attColname As String,
                                       attColType As Type, cellSize As Single)

        SharedData.RasMapper.StatusMessageAdd("Writing raster: " & rasterFilename)

        Dim output As String = ""
        Dim err As String = ""
        Executables.GdalRasterize(GdalRasterizeArgs(SourceFilename, True, attColname, attColType, cellSize, rasterFilename), output, err, Nothing, Nothing, Nothing)
        SharedData.RasMapper.StatusMessageAdd(output)
        If err <> "" Then SharedData.RasMapper.StatusMessageAdd(err)

        Dim rasterWidth As Integer
        Dim rasterHeight As Integer
        ' Only the first image's dimensions are needed for the overlay call, and the reader is
        ' disposed before the overlay opens the file.
        Using tiffReader As New TiffAssist.FloatTiffReader(rasterFilename)
            rasterWidth = tiffReader.GetImageWidth(0)
            rasterHeight = tiffReader.GetImageHeight(0)
        End Using
        InterpolatedLayer.AddOverlays(rasterFilename, rasterWidth, rasterHeight, True, Nothing, Nothing, Nothing)

        SharedData.RasMapper.StatusMessageAdd(output)

    End Sub

    ''' <summary>
    ''' Builds the gdal_rasterize command line. Single and Double map to Float32 with nodata -9999.
    ''' Byte and Int16 map to their own types, and any other type falls back to Int32; all three use
    ''' nodata 0. Example: Double, cell size 10, source zones.shp gives "-ot Float32 -a_nodata -9999
    ''' -co COMPRESS=DEFLATE -co TILED=YES  -a "col" -tr 10 10 -l "zones"" followed by the quoted
    ''' input and output paths.
    ''' </summary>
    Private Function GdalRasterizeArgs(inputfilename As String, isFloat As Boolean, attColname As String,
                                       attColType As Type, cellSize As Single, outputfilename As String) As String

        Dim sType As String
        Dim sNoData As String
        If attColType Is GetType(Single) OrElse attColType Is GetType(Double) Then
            sType = "-ot Float32"
            sNoData = " -a_nodata -9999"
        ElseIf attColType Is GetType(Byte) Then
            sType = "-ot BYTE"
            sNoData = " -a_nodata 0"
        ElseIf attColType Is GetType(Int16) Then
            sType = "-ot Int16"
            sNoData = " -a_nodata 0"
        Else
            sType = "-ot Int32"
            sNoData = " -a_nodata 0"
        End If

        Dim sAtt As String = " -a """ & attColname & """"

        ' Invariant culture keeps the decimal point as "." whatever the machine locale, so GDAL
        ' parses values like 2.5 correctly.
        Dim sCellSize As String = " -tr " & cellSize.ToString(Globalization.CultureInfo.InvariantCulture) & " " & cellSize.ToString(Globalization.CultureInfo.InvariantCulture)

        ' The layer name is the source file name without its extension, which is how GDAL names
        ' the single layer of a shapefile.
        Dim sLayerName As String = " -l """ & System.IO.Path.GetFileNameWithoutExtension(inputfilename) & """"

        ' Paths are wrapped in quotes so that spaces do not split them into separate arguments.
        inputfilename = " """ & inputfilename & """"
        outputfilename = " """ & outputfilename & """"

        Return sType & sNoData _
                & " -co COMPRESS=DEFLATE -co TILED=YES " _
                & sAtt & sCellSize & sLayerName _
                & inputfilename & outputfilename

    End Function

    ''' <summary>
    ''' Each segment is stored in the spatial index under its position in segmentList, and each
    ''' bin's positions are chained on their own. Open chains from all bins then go through one more
    ''' chaining pass, so rings crossing bin borders can close there. Only closed rings that
    ''' GeneratePolygonsFromLines keeps (negative area) are returned.
    ''' </summary>
    Public Shared Function MakePolygonsWithSegmentList(ext As Extent, segmentList As List(Of SegmentM),
                                                       Optional progressReporter As ProgressReporter = Nothing) As List(Of Feature)

        ' A missing reporter is replaced by a no-op reporter, so the calls below need no null
        ' checks.
        If progressReporter Is Nothing Then
            progressReporter = ProgressReporter.None()
        End If

        Dim segmentIndex As New SpatialIndex(Of Integer)(ext, 4096)
        For i As Integer = 0 To segmentList.Count - 1
            segmentIndex.Add(segmentList(i), i)
        Next

        Dim polyLinesList As New List(Of Feature)
        Dim polyLinesSmallestY As New List(Of PointM)
        Dim polyLinesSmallestYIdx As New List(Of Integer)
        Dim polygonList As New List(Of Feature)

        For binIdx As Integer = 0 To segmentIndex.Bins.Length - 1
            Dim currentBin As Integer = binIdx
            progressReporter.ReportMessage("Working on section " & (currentBin + 1).ToString & " of " & segmentIndex.Bins.Length.ToString)
            ' The lambda turns a bin-local position idx into a segment through the bin's list of
            ' segment positions. currentBin is a per-iteration local, so each lambda sees its own
            ' bin.
            GeneratePolygonsFromLines(Function(idx As Integer) New ArbitraryLine(segmentList(segmentIndex.Bins(currentBin)(idx))),
                                      segmentIndex.Bins(binIdx).Count, polyLinesList, polyLinesSmallestY, polyLinesSmallestYIdx, polygonList)
            progressReporter.ReportProgress(CInt(70 * currentBin / segmentIndex.Bins.Length - 1))
        Next

        ' A copy is taken because this pass replaces and appends entries of polyLinesList while it
        ' reads lines. The copy keeps getLineFunc's indexes pointing at the lines as they were.
        Dim combinedLines As New List(Of Feature)(polyLinesList)
        Dim getLineFunc As Func(Of Integer, ArbitraryLine) = Function(idx As Integer) New ArbitraryLine(combinedLines(idx))
        progressReporter.ReportMessage("Combining lines from all sections")
        GeneratePolygonsFromLines(getLineFunc, combinedLines.Count, polyLinesList, polyLinesSmallestY, polyLinesSmallestYIdx, polygonList)
        progressReporter.ReportProgress(100)

        Return polygonList

    End Function

    ''' <summary>
    ''' Maps every line under both endpoints, then tries a walk from each endpoint, following lines
    ''' from A to B. A walk that returns to its start becomes a polygon. A walk that dead-ends is
    ''' stored as an open polyline in the ByRef lists, together with its lowest-Y point and that
    ''' point's index, for a later pass to extend.
    ''' </summary>
    Private Shared Sub GeneratePolygonsFromLines(getLineFunc As Func(Of Integer, ArbitraryLine), lineListCount As Integer,
                                                 ByRef polyLinesList As List(Of Feature),
                                                 ByRef polyLinesSmallestY As List(Of PointM),
                                                 ByRef polyLinesSmallestYIdx As List(Of Integer),
                                                 polygonList As List(Of Feature))

        ' Lines equal by endpoints (see ArbitraryLine.Equals) are registered only once per point,
        ' so repeated segments do not create extra branches.
        Dim linesAtPoint As New Dictionary(Of PointM, List(Of ArbitraryLine))

        Dim line As ArbitraryLine
        For i As Integer = 0 To lineListCount - 1
            line = getLineFunc(i)
            If Not linesAtPoint.ContainsKey(line.A) Then
                linesAtPoint(line.A) = New List(Of ArbitraryLine)
                linesAtPoint(line.A).Add(line)
            ElseIf Not linesAtPoint(line.A).Contains(line) Then
                linesAtPoint(line.A).Add(line)
            End If
            If Not linesAtPoint.ContainsKey(line.B) Then
                linesAtPoint(line.B) = New List(Of ArbitraryLine)
                linesAtPoint(line.B).Add(line)
            ElseIf Not linesAtPoint(line.B).Contains(line) Then
                linesAtPoint(line.B).Add(line)
            End If
        Next

        ' Start point of each open polyline created in this call, mapped to its index in
        ' polyLinesList. A walk that reaches such a point can append that polyline instead of
        ' starting a separate one.
        Dim lineStartIndexes As New Dictionary(Of PointM, Integer)

        For Each kvp As KeyValuePair(Of PointM, List(Of ArbitraryLine)) In linesAtPoint

            Dim points As New PointMs
            Dim smallestYPoint As PointM = PointM.NullPoint()
            Dim smallestYIdx As Integer = -1
            Dim currentPoint As PointM = kvp.Key
            Dim isNewLine As Boolean = True
            Dim smallestYList As List(Of PointM) = polyLinesSmallestY
            Dim smallestYIdxList As List(Of Integer) = polyLinesSmallestYIdx
            Dim lineList As List(Of Feature) = polyLinesList

            ' When the walk reaches the start of a stored open polyline, its points are appended
            ' and the stored entry becomes the combined line. The lowest-Y data is merged with an
            ' index offset by the points already walked; example: 3 walked points and an existing
            ' lowest at index 1 give index 4. The entry is then re-keyed under the combined line's
            ' first point.
            Dim joinExistingLine As Func(Of Boolean) =
                Function()
                    If lineStartIndexes.ContainsKey(currentPoint) Then
                        Dim existingSmallestY As PointM = smallestYList(lineStartIndexes(currentPoint))
                        Dim existingSmallestYIdx As Integer = smallestYIdxList(lineStartIndexes(currentPoint))
                        Dim pointCount As Integer = points.Count
                        points.AddRange(CType(lineList(lineStartIndexes(currentPoint)), Polyline).CopyPoints())
                        Dim joinedIdx As Integer = lineStartIndexes(currentPoint)
                        lineList(joinedIdx) = New Polyline(points)
                        smallestYPoint = CompareSmallestYPoint(existingSmallestY, smallestYPoint)
                        If smallestYPoint.EqualXY(existingSmallestY) Then
                            smallestYIdx = existingSmallestYIdx + pointCount
                        End If
                        smallestYList(joinedIdx) = smallestYPoint
                        smallestYIdxList(joinedIdx) = smallestYIdx
                        lineStartIndexes.Remove(currentPoint)
                        lineStartIndexes.Add(points.First(), joinedIdx)
                        isNewLine = False
                        Return True
                    Else
                        Return False
                    End If
                End Function

            ' Start points whose lines were all consumed by earlier walks, and that join nothing,
            ' are skipped.
            If joinExistingLine() OrElse linesAtPoint(currentPoint).Count <> 0 Then

                If isNewLine Then
                    Do
                        ' Removes two consecutive entries starting at idx, or one if only one is
                        ' left. Choosing entry 0 or 1 clears the first pair, and entry 2 or 3
                        ' clears the second.
                        Dim removeLines As Action(Of Integer) =
                            Sub(idx As Integer)
                                linesAtPoint(currentPoint).RemoveAt(idx)
                                If linesAtPoint(currentPoint).Count > 0 Then
                                    linesAtPoint(currentPoint).RemoveAt(idx)
                                End If
                            End Sub

                        If joinExistingLine() Then
                            Exit Do
                        End If

                        Dim nextLine As ArbitraryLine
                        ' With at most two lines here, the walk continues on the one that starts
                        ' at this point. If none starts here, the walk has dead-ended and becomes
                        ' an open polyline.
                        If linesAtPoint(currentPoint).Count <= 2 Then
                            If linesAtPoint(currentPoint).Count > 0 AndAlso currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) Then
                                nextLine = linesAtPoint(currentPoint)(0)
                                removeLines(0)
                            ElseIf linesAtPoint(currentPoint).Count > 1 AndAlso currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) Then
                                nextLine = linesAtPoint(currentPoint)(1)
                                removeLines(0)
                            Else
                                Exit Do
                            End If
                        ElseIf points.Count = 0 Then
                            If linesAtPoint(currentPoint).Count > 0 AndAlso currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) Then
                                nextLine = linesAtPoint(currentPoint)(0)
                            ElseIf linesAtPoint(currentPoint).Count > 1 AndAlso currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) Then
                                nextLine = linesAtPoint(currentPoint)(1)
                            End If
                            removeLines(0)
                        ElseIf nextLine.A.Y < nextLine.B.Y Then
                            If currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) AndAlso linesAtPoint(currentPoint)(0).B.X < linesAtPoint(currentPoint)(0).A.X Then
                                nextLine = linesAtPoint(currentPoint)(0)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) AndAlso linesAtPoint(currentPoint)(1).B.X < linesAtPoint(currentPoint)(1).A.X Then
                                nextLine = linesAtPoint(currentPoint)(1)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(2).A) AndAlso linesAtPoint(currentPoint)(2).B.X < linesAtPoint(currentPoint)(2).A.X Then
                                nextLine = linesAtPoint(currentPoint)(2)
                                removeLines(2)
                            Else
                                nextLine = linesAtPoint(currentPoint)(3)
                                removeLines(2)
                            End If
                        ElseIf nextLine.A.Y > nextLine.B.Y Then
                            If currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) AndAlso linesAtPoint(currentPoint)(0).B.X > linesAtPoint(currentPoint)(0).A.X Then
                                nextLine = linesAtPoint(currentPoint)(0)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) AndAlso linesAtPoint(currentPoint)(1).B.X > linesAtPoint(currentPoint)(1).A.X Then
                                nextLine = linesAtPoint(currentPoint)(1)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(2).A) AndAlso linesAtPoint(currentPoint)(2).B.X > linesAtPoint(currentPoint)(2).A.X Then
                                nextLine = linesAtPoint(currentPoint)(2)
                                removeLines(2)
                            Else
                                nextLine = linesAtPoint(currentPoint)(3)
                                removeLines(2)
                            End If
                        ElseIf nextLine.A.X < nextLine.B.X Then
                            If currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) AndAlso linesAtPoint(currentPoint)(0).B.Y > linesAtPoint(currentPoint)(0).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(0)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) AndAlso linesAtPoint(currentPoint)(1).B.Y > linesAtPoint(currentPoint)(1).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(1)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(2).A) AndAlso linesAtPoint(currentPoint)(2).B.Y > linesAtPoint(currentPoint)(2).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(2)
                                removeLines(2)
                            Else
                                nextLine = linesAtPoint(currentPoint)(3)
                                removeLines(2)
                            End If
                        ElseIf nextLine.A.X > nextLine.B.X Then
                            If currentPoint.EqualXY(linesAtPoint(currentPoint)(0).A) AndAlso linesAtPoint(currentPoint)(0).B.Y < linesAtPoint(currentPoint)(0).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(0)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(1).A) AndAlso linesAtPoint(currentPoint)(1).B.Y < linesAtPoint(currentPoint)(1).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(1)
                                removeLines(0)
                            ElseIf currentPoint.EqualXY(linesAtPoint(currentPoint)(2).A) AndAlso linesAtPoint(currentPoint)(2).B.Y < linesAtPoint(currentPoint)(2).A.Y Then
                                nextLine = linesAtPoint(currentPoint)(2)
                                removeLines(2)
                            Else
                                nextLine = linesAtPoint(currentPoint)(3)
                                removeLines(2)
                            End If
                        End If

                        ' Each line adds all its points except the last, which the next line or
                        ' the closing step supplies. For a single new point, a zero 2D cross
                        ' product means the previous point lies on a straight run and is dropped.
                        ' Example: (0,0),(1,0) followed by (2,0) gives 1*0 - 0*1 = 0, so (1,0) is
                        ' removed.
                        Dim linePoints As List(Of PointM) = nextLine.AOrAllButLastPoint
                        If linePoints.Count = 1 AndAlso points.Count >= 2 Then
                            Dim p1 As PointM = points(points.Count - 2)
                            Dim p2 As PointM = points(points.Count - 1)
                            Dim p3 As PointM = linePoints(0)
                            If (p2.X - p1.X) * (p3.Y - p2.Y) - (p2.Y - p1.Y) * (p3.X - p2.X) = 0 Then
                                points.RemoveAt(points.Count - 1)
                            End If
                            points.Add(p3)
                        Else
                            points.AddRange(nextLine.AOrAllButLastPoint)
                        End If

                        ' A raw segment updates the lowest-Y tracking with its newly added point.
                        ' A stored polyline instead contributes its recorded lowest point.
                        If TypeOf nextLine.Payload Is SegmentM Then
                            smallestYPoint = CompareSmallestYPoint(points.Last(), smallestYPoint)
                            If smallestYPoint.EqualXY(points.Last()) Then
                                smallestYIdx = points.Count - 1
                            End If
                        Else
                            Dim lineIndex As Integer = polyLinesList.IndexOf(CType(nextLine.Payload, Feature))
                            If lineIndex <> -1 Then
                                smallestYPoint = CompareSmallestYPoint(polyLinesSmallestY(lineIndex), smallestYPoint)
                                If smallestYPoint.EqualXY(polyLinesSmallestY(lineIndex)) Then
                                    smallestYIdx = polyLinesSmallestYIdx(lineIndex)
                                End If
                            End If
                        End If

                        currentPoint = nextLine.B
                    Loop Until currentPoint.EqualXY(kvp.Key)
                End If

                ' The walk closed on its start point. The ring is closed by repeating the start,
                ' and rings of fewer than three distinct points are ignored.
                If currentPoint.EqualXY(kvp.Key) Then
                    If points.Count > 2 Then
                        points.Add(currentPoint)
                        Dim prevIdx As Integer = smallestYIdx - 1
                        If prevIdx < 0 Then
                            prevIdx = points.Count - 2
                        End If
                        Dim ptSmallest As PointM = smallestYPoint
                        Dim ptPrev As PointM = points(prevIdx)
                        Dim ptNext As PointM = points(smallestYIdx + 1)
                        Dim cross As Double = Utilities.Vector.CrossProduct(ptSmallest, ptPrev, ptNext)
                        Dim secondPt As PointM = points(1)
                        Dim firstPt As PointM = points(0)
                        Dim lastPt As PointM = points(points.Count - 2)
                        ' If the start point sits on a straight line between the last and second
                        ' points, the start is dropped and the ring is re-closed at the second
                        ' point. Example: (1,0),(2,0),(2,1),(0,1),(0,0) gives (1-2)*0 - 0*(0-1) =
                        ' 0, so the ring becomes (2,0),(2,1),(0,1),(0,0),(2,0).
                        If (firstPt.X - secondPt.X) * (lastPt.Y - firstPt.Y) - (firstPt.Y - secondPt.Y) * (lastPt.X - firstPt.X) = 0 Then
                            points.RemoveAt(points.Count - 1)
                            points.RemoveAt(0)
                            points.Add(secondPt)
                        End If
                        Dim pgon As New Polygon(points)
                        ' Only rings with negative signed area are kept; rings with the other
                        ' orientation are discarded.
                        If pgon.Area < 0 Then
                            polygonList.Add(pgon)
                        End If
                    End If
                ElseIf isNewLine Then
                    lineStartIndexes.Add(kvp.Key, polyLinesList.Count)
                    polyLinesList.Add(New Polyline(points))
                    polyLinesSmallestY.Add(smallestYPoint)
                    polyLinesSmallestYIdx.Add(smallestYIdx)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Lower Y wins. On equal Y the larger X is kept; example: a current point (5,2) stays against
    ''' (3,2) but is replaced by (7,2). A null current point is always replaced.
    ''' </summary>
    Private Shared Function CompareSmallestYPoint(pt1 As PointM, currentSmallestYPoint As PointM) As PointM
        If currentSmallestYPoint.IsNull() OrElse pt1.Y <= currentSmallestYPoint.Y Then
            If pt1.Y = currentSmallestYPoint.Y AndAlso pt1.X < currentSmallestYPoint.X Then
                Return currentSmallestYPoint
            End If
            currentSmallestYPoint = pt1
        End If
        Return currentSmallestYPoint
    End Function

    ''' <summary>
    ''' Gives raw segments and chained polylines the same view: endpoints A and B, plus the points a
    ''' walk should append. Any other payload is rejected in the constructor.
    ''' </summary>
    Private Class ArbitraryLine

        Public Payload As Object

        Sub New(linePayload As Object)
            If TypeOf linePayload Is SegmentM OrElse
                    TypeOf linePayload Is RasMapperLib.Polyline Then
                Me.Payload = linePayload
            Else
                Throw New NotImplementedException("Only works for segmentM and polyline")
            End If
        End Sub

        Public ReadOnly Property A As PointM
            Get
                If TypeOf Payload Is RasMapperLib.Polyline Then
                    Return CType(Payload, RasMapperLib.Polyline).FirstPointM
                ElseIf TypeOf Payload Is SegmentM Then
                    Return CType(Payload, SegmentM).A
                Else
                    Throw New NotImplementedException
                End If
            End Get
        End Property

        ''' <summary>
        ''' A polyline returns a copy of its points minus the last one, and a segment returns just
        ''' A. Consecutive lines in a walk therefore share each joint point once.
        ''' </summary>
        Public ReadOnly Property AOrAllButLastPoint As List(Of PointM)
            Get
                If TypeOf Payload Is RasMapperLib.Polyline Then
                    Dim ar As PointMs = CType(Payload, RasMapperLib.Polyline).CopyPoints
                    ar.RemoveAt(CType(Payload, RasMapperLib.Polyline).PointMCount - 1)
                    Return ar
                ElseIf TypeOf Payload Is SegmentM Then
                    Dim ar As New List(Of PointM)
                    ar.Add(CType(Payload, SegmentM).A)
                    Return ar
                Else
                    Throw New NotImplementedException
                End If
            End Get
        End Property

        Public ReadOnly Property B As PointM
            Get
                If TypeOf Payload Is RasMapperLib.Polyline Then
                    Return CType(Payload, RasMapperLib.Polyline).LastPointM
                ElseIf TypeOf Payload Is SegmentM Then
                    Return CType(Payload, SegmentM).B
                Else
                    Throw New NotImplementedException
                End If
            End Get
        End Property

        ''' <summary>
        ''' Equality is directional: A must match A and B must match B by XY, so a reversed copy of
        ''' a line is not equal. List.Contains relies on this when lines are registered at their
        ''' endpoints.
        ''' </summary>
        Public Overrides Function Equals(other As Object) As Boolean
            Dim otherLine As ArbitraryLine = CType(other, ArbitraryLine)
            If Me.A.EqualXY(otherLine.A) Then
                Return Me.B.EqualXY(otherLine.B)
            Else
                Return False
            End If
        End Function

    End Class

    ''' <summary>
    ''' Lazily yields only the features of type Polygon, in the order FeaturesOfType returns them.
    ''' </summary>
    Public Iterator Function Polygons() As IEnumerable(Of Polygon)
        For Each pgon As Polygon In FeaturesOfType(Of Polygon)()
            Yield pgon
        Next
    End Function

End Class
