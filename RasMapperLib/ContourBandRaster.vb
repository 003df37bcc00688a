' Builds polygons covering the parts of a triangulated surface (Tin) or a raster grid whose values
' fall inside half-open ranges [min, max), with one range per band. For each band, the contouring
' methods clip triangles, or raster cells split into triangles, to the current band's limits. They
' union the pieces with Clipper and append the rings to that band's temp binary file, which holds
' an Int32 point count followed by Int64 X and Y pairs per ring. Complete, or the shared
' MergeContoursWriteShapefile for several instances, closes the writers and runs an out-of-process
' merge that writes a ".out" file. It reads that file back and saves one polygon feature per band
' to a shapefile. The required order is: construct, contour, then finish once. The _current*
' fields carry the active band between SetCurrentBand and the clipping helpers.
Imports System.IO
Imports Utility.Extensions
Imports RasMapperLib.Utilities
Imports Utility.Buffers
Imports Utility
Imports Utility.Progress
Imports RasMapperLib.Scripting

''' <summary>
''' Every instance opens all its temp files and writers in the constructor, and they stay open until
''' Complete, CloseBinaryWriters or MergeContoursWriteShapefile closes them. Contour calls after
''' that write to closed writers and fail.
''' </summary>
Public Class ContourBandRaster
	' This Class is used to contour a Tin or Raster and create polygons bounded by pairs of values.
	' Where each pair of values defines a half-open range of values [min,max) consisting of all
	'	points such that min <= value < max.  "[" means inclusive and ")"  men exclusive.
	' A single pass is made through the input data, in which all the curves for all the ranges
	'	are derived and these are saved as touching range limits.
	' Saved in binary format to several temp files?
	' With one Temp File for each subrange [min, next min)
	' The +Infinity use value:A Min of Single.MaxValue and Min of Single.MinValue 

	Public Sub New(shapefilename As String, rangeMin As Single, rangeMax As Single)
		' Single-band shorthand: one range [rangeMin, rangeMax) becomes a one-element band list.
		Me.New(shapefilename, New Single() {rangeMin}, New Single() {rangeMax})
	End Sub

	''' <summary>
	''' Missing-value marker. Any triangle vertex or raster value exactly equal to it is left out of
	''' the contouring, using an exact float comparison.
	''' </summary>
	Private ReadOnly _noData As Single = -9999.0F

	''' <summary>
	''' bandMin and bandMax are paired by index, and the band count comes from bandMin, so bandMax
	''' needs at least as many entries. The arrays are copied into the instance. The temp files are
	''' created immediately, so they exist even if no contouring call follows.
	''' </summary>
	Public Sub New(shapefilename As String, bandMin() As Single, bandMax() As Single)
		_shpFilename = shapefilename
		_bandCount = bandMin.Count
		_bandMin = New Single(_bandCount - 1) {}
		_bandMax = New Single(_bandCount - 1) {}
		_bandXYFilename = New String(_bandCount - 1) {}
		_bandBW = New BinaryWriter(_bandCount - 1) {}
		' The contained-polygon file takes a fresh GUID name with ".xy" replaced by
		' ".contained.xy", so it cannot share a name with the band files.
		_containedPolygonFN = GetTempXYName()
		_containedPolygonFN = System.IO.Path.ChangeExtension(_containedPolygonFN, ".contained.xy")
		_containedPolygonBW = New BinaryWriter(File.Open(_containedPolygonFN, FileMode.Create))


		For b = 0 To _bandCount - 1
			_bandMin(b) = bandMin(b)
			_bandMax(b) = bandMax(b)
			_bandXYFilename(b) = GetTempXYName()
			_bandBW(b) = New BinaryWriter(File.Open(_bandXYFilename(b), FileMode.Create))
		Next
	End Sub

	Private Shared Function GetTempXYName() As String
		' The name is a new GUID in the temp folder, so names do not repeat between instances or
		' bands. A leftover file with the same name is deleted before it is reused.
		Dim xyfilename As String = System.IO.Path.GetTempPath() & System.IO.Path.DirectorySeparatorChar & Guid.NewGuid().ToString() & ".xy"
		If File.Exists(xyfilename) Then
			File.Delete(xyfilename)
		End If
		Return xyfilename
	End Function

	Private Shared Function RangeName(v As Single) As String
		' Turns a range limit into the text stored in the shapefile attributes. Single.MaxValue
		' and Single.MinValue stand for open ends and become "Max" and "Min". Any other value goes
		' through Format, so 2.5 becomes "2.5".
		Return If(v = Single.MaxValue, "Max", If(v = Single.MinValue, "Min", Format(v)))
	End Function

	''' <summary>
	''' All clipping helpers read the _current* fields rather than taking the band as an argument,
	''' so this must run before any triangle or cell of band b is processed.
	''' </summary>
	Private Sub SetCurrentBand(b As Integer)
		_currentRangeMin = _bandMin(b)
		_currentRangeMax = _bandMax(b)
		_currentBW = _bandBW(b)
		_currentXYFilename = _bandXYFilename(b)
	End Sub

	Private ReadOnly _shpFilename As String
	Private ReadOnly _bandCount As Integer
	Private ReadOnly _bandMin() As Single
	Private ReadOnly _bandMax() As Single
	Private ReadOnly _bandXYFilename() As String
	Private ReadOnly _bandBW() As BinaryWriter

	Private _currentRangeMin As Single
	Private _currentRangeMax As Single
	Private _currentBW As BinaryWriter
	Private _currentXYFilename As String

	''' <summary>
	''' values is indexed by Tin point index, so it needs an entry for every point that a triangle
	''' references.
	''' </summary>
	Public Sub ContourTINValues(TIN As Tin, values() As Single, Optional reporter As ProgressReporter = Nothing)
		ContourTIN(TIN, Function(i) values(i), reporter)
	End Sub

	Public Sub ContourTINZ(TIN As Tin)
		ContourTIN(TIN, Function(i) CSng(TIN.Z(i)))
	End Sub
	Public Sub ContourTINM(TIN As Tin)
		ContourTIN(TIN, Function(i) CSng(TIN.M(i)))
	End Sub

	''' <summary>
	''' Triangles are binned spatially. Then, for each band and each bin, every triangle with three
	''' valid values is clipped to the band, and the clipped pieces are unioned in one Clipper and
	''' appended as rings to the band file. Because each bin is unioned on its own, a band file can
	''' hold several touching rings per region, and these are joined later by the out-of-process
	''' merge.
	''' </summary>
	Private Sub ContourTIN(TIN As Tin, v As Func(Of Integer, Single), Optional reporter As ProgressReporter = Nothing)
		If reporter Is Nothing Then
			reporter = ProgressReporter.None()
		End If
		reporter.ReportProgress(0)
		' A Tin with no triangles reports 0 and returns, writing nothing. Complete then finds
		' empty band files and adds no features.
		If TIN.TriangleCount = 0 Then
			Return
		End If
		Dim clipper As Clipper
		Dim clipperPathCount As Integer
		Dim intPoly As List(Of IntPoint)
		Dim points As PointMs
		clipper = New Clipper
		intPoly = New List(Of IntPoint)
		points = New PointMs
		points.Capacity = 5
		' This is one bin per 4096 triangles, capped at 64. For example, 100,000 triangles gives
		' 24.4, which CInt rounds to 24; 300,000 triangles gives 64; 1,000 triangles gives 0.24,
		' which rounds to 0 and is raised to 1 on the next line.
		Dim bins As Integer = CInt(Math.Min(64, TIN.TriangleCount / 1024 / 4))
		If bins <= 0 Then bins = 1
		' This does not seem to respect multi-band input data (values() specifically)
		Dim ptsi As New SpatialIndex(Of Integer)(TIN, bins)
		For t As Integer = 0 To TIN.TriangleCount - 1
			ptsi.Add(TIN.TriangleExtent(t), t)
		Next
		reporter.ReportProgress(10)
		Dim progressValue As Integer = 10
		' Each band takes an equal share of the 90 percent left after indexing. With 2 bands, band
		' 1 and bin index 1 of 4, the progress is 10 + 90 × 1.5 × 0.5 = 77.5.
		Dim oneBandProgress As Single = 1 / _bandCount
		For b = 0 To _bandCount - 1
			SetCurrentBand(b)
			For bin = 0 To ptsi.Bins.Count - 1
				Dim fractionProgress As Single = CSng((bin + 1) / ptsi.Bins.Count)
				reporter.ReportProgress(10 + (90 * (b + fractionProgress) * oneBandProgress))
				If ptsi.Bins(bin).Count = 0 Then
					Continue For
				End If
				' The Clipper and the path counter are reset together so that the first ring of
				' this bin is added as the subject and the rest as clip paths.
				clipper.Clear()
				clipperPathCount = 0



				For Each t As Integer In ptsi.Bins(bin)
					Dim i0, i1, i2 As Integer
					TIN.TrianglePoints(t, i0, i1, i2)
					' A single missing vertex value drops the whole triangle, so holes appear in
					' the output where data is missing.
					If v(i0) = _noData OrElse v(i1) = _noData OrElse v(i2) = _noData Then
						Continue For
					End If
					' Triangle Values could be computed, extrapolated or defined
					' by native value.  As now, suppose that they are all computed first
					Dim pt0 As PointM = TIN.PointM(i0)
					Dim pt1 As PointM = TIN.PointM(i1)
					Dim pt2 As PointM = TIN.PointM(i2)
					Dim tinPolyN As Boolean = ContourBandTriangle(pt0, v(i0), pt1, v(i1), pt2, v(i2), points)
					If tinPolyN Then
						AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
					End If
				Next t
				' The Integer count is converted implicitly to Boolean: zero means no ring was
				' added, and the merge and write are skipped for this bin.
				If clipperPathCount Then
					Dim polygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clipper)
					WriteClipperPolygonsToBinary(_currentBW, polygons)
				End If
			Next
			progressValue += oneBandProgress * 100
		Next
		reporter.ReportProgress(100)
	End Sub

	''' <summary>
	''' Returns True after appending to points the part of the triangle whose interpolated value
	''' lies in the current band. A flat triangle counts as inside only when min &lt;= v &lt; max.
	''' The whole triangle is out when the band lies entirely above or below its values. Three
	''' vertices are appended when every value is inside. Otherwise each edge, taken in ring order,
	''' adds its in-range portion, so a triangle can give up to six points.
	''' </summary>
	Private Function ContourBandTriangle(pt0 As PointM, v0 As Single, pt1 As PointM, v1 As Single, pt2 As PointM, v2 As Single, points As PointMs) As Boolean
		Dim vMin As Single, vMax As Single
		MaxMin3(v0, v1, v2, vMax, vMin)
		If (vMin = vMax) Then
			Dim v As Single = vMin
			If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
				points.Add(pt0)
				points.Add(pt1)
				points.Add(pt2)
				Return True
			Else
				Return False
			End If
		End If
		If _currentRangeMax <= vMin OrElse _currentRangeMin > vMax Then
			Return False
		End If
		If _currentRangeMin <= vMin AndAlso _currentRangeMax > vMax Then
			points.Add(pt0)
			points.Add(pt1)
			points.Add(pt2)
			Return True
		End If
		' Worked example with vertex values 0, 10, 20 and band [5, 15). The first edge adds its
		' midpoint and pt1. The second adds pt1 and its midpoint. The third edge (20 to 0) adds
		' the points 0.25 and 0.75 of the way from pt2 to pt0.
		ContourBandTriangleEdge(pt0, v0, pt1, v1, points)
		ContourBandTriangleEdge(pt1, v1, pt2, v2, points)
		ContourBandTriangleEdge(pt2, v2, pt0, v0, points)
		Return True
	End Function

	''' <summary>
	''' Appends the part of edge A→B whose linearly interpolated value lies within the current band,
	''' always in A-to-B order so that consecutive edges chain into one ring. Unlike the triangle
	''' test, both limits are treated as closed, so an endpoint exactly on a limit is emitted as a
	''' vertex. The return value is not read by the callers.
	''' </summary>
	Private Function ContourBandTriangleEdge(ptA As PointM, vA As Single, ptB As PointM, vB As Single, points As PointMs) As Boolean
		Dim vMin As Single
		Dim vMax As Single
		If vA < vB Then
			vMin = vA
			vMax = vB
		Else
			vMin = vB
			vMax = vA
		End If
		If _currentRangeMax < vMin OrElse _currentRangeMin > vMax Then
			Return False
		ElseIf _currentRangeMin <= vMin AndAlso _currentRangeMax >= vMax Then
			points.AddNew(ptA)
			points.AddNew(ptB)
			Return True
		Else
			' The signed difference is never zero here. When vA equals vB, the two tests above
			' have already classified the edge as wholly out or wholly in.
			Dim range As Single = vB - vA
			If vA < vB Then
				If _currentRangeMin <= vA Then
					points.AddNew(ptA)
				Else
					' The fraction is always measured from A, so it also works when values fall
					' from A to B. For vA = 20, vB = 0 and a band max of 15, the fraction is (15 −
					' 20) / (0 − 20) = 0.25.
					Dim fractionBetween As Double = (_currentRangeMin - vA) / range
					points.AddNew(ptA.AtFractionBetween(ptB, fractionBetween))
				End If
				If _currentRangeMax >= vB Then
					points.AddNew(ptB)
				Else
					Dim fractionBetween As Double = (_currentRangeMax - vA) / range
					points.AddNew(ptA.AtFractionBetween(ptB, fractionBetween))
				End If
			Else
				If _currentRangeMax >= vA Then
					points.AddNew(ptA)
				Else
					Dim fractionBetween As Double = (_currentRangeMax - vA) / range
					points.AddNew(ptA.AtFractionBetween(ptB, fractionBetween))
				End If
				If _currentRangeMin <= vB Then
					points.AddNew(ptB)
				Else
					Dim fractionBetween As Double = (_currentRangeMin - vA) / range
					points.AddNew(ptA.AtFractionBetween(ptB, fractionBetween))
				End If
			End If
			Return True
		End If
	End Function

	''' <summary>
	''' The raster currently being contoured. It is set by the raster methods and read by the
	''' RenderBlockPoint functions, which need it for cell coordinates.
	''' </summary>
	Private _currentRasterM As RasterM
	''' <summary>
	''' Produce contours for raster
	''' </summary>
	Public Sub ContourRaster(raster As RasterM, values() As Single)
		Dim clipper As New Clipper()
		Dim clipperPathCount As Integer
		Dim intPoly As New List(Of IntPoint)
		_currentRasterM = raster
		Dim rows As Integer = raster.Rows
		Dim cols As Integer = raster.Cols
		Dim points As New PointMs()
		' The array has one slot per column but only the first cols − 1 are ever set, so the last
		' slot stays False and stops the run scan below.
		Dim usePerCell(cols - 1) As Boolean

		For b = 0 To _bandCount - 1
			SetCurrentBand(b)
			clipper.Clear()
			clipperPathCount = 0

			' Each RenderBlock row
			For rbrow = 0 To rows - 2
				' Marks are cleared for each row, because runs of whole cells are joined only
				' within a row.
				ArraySetAllVB(usePerCell, False)
				For rbcol = 0 To cols - 2
					Dim startIndex As Integer = rbcol + rbrow * cols
					Dim v0 As Single = values(startIndex)
					Dim v1 As Single = values(startIndex + 1)
					Dim v2 As Single = values(startIndex + cols + 1)
					Dim v3 As Single = values(startIndex + cols)

					Dim cellvalues As Integer = 0
					If v0 <> _noData Then cellvalues += 1
					If v1 <> _noData Then cellvalues += 1
					If v2 <> _noData Then cellvalues += 1
					If v3 <> _noData Then cellvalues += 1
					' Blocks with fewer than three valid corners add nothing.
					If cellvalues = 4 Then
						Dim vMin As Single = v0
						If vMin > v1 Then
							vMin = v1
						End If
						If vMin > v2 Then
							vMin = v2
						End If
						If vMin > v3 Then
							vMin = v3
						End If
						Dim vMax As Single = v0
						If vMax < v1 Then
							vMax = v1
						End If
						If vMax < v2 Then
							vMax = v2
						End If
						If vMax < v3 Then
							vMax = v3
						End If
						' A block entirely within the band, flat or not, is only marked. It is
						' later joined with its neighbours into one rectangle instead of being
						' split into triangles.
						If vMax = vMin Then
							Dim v As Single = vMax
							If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
								usePerCell(rbcol) = True
							End If
						ElseIf _currentRangeMax <= vMin OrElse _currentRangeMin > vMax Then
							' All outside Raster range
						ElseIf _currentRangeMin <= vMin AndAlso _currentRangeMax > vMax Then
							usePerCell(rbcol) = True
						Else
							' Mixed blocks are split into four triangles that share the apex pt4,
							' and the apex value is the mean of the corners. Corners 1, 2, 3, 4
							' give midV = 2.5, and with band [2, 5) the block is clipped because 1
							' is below the band.
							Dim midV As Single = CSng((v0 + v1 + v2 + v3) * 0.25)
							Dim pt0 As PointM = RenderBlockPointA(rbrow, rbcol)
							Dim pt1 As PointM = RenderBlockPointB(rbrow, rbcol)
							Dim pt2 As PointM = RenderBlockPointC(rbrow, rbcol)
							Dim pt3 As PointM = RenderBlockPointD(rbrow, rbcol)
							Dim pt4 As PointM = RenderBlockPointE(rbrow, rbcol)
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						End If
					ElseIf cellvalues = 3 Then
						' With one corner missing, the apex takes the mean of the three valid
						' values (for example 3, 6, 9 gives 6). Only the two triangles that avoid
						' the missing corner are clipped.
						Dim midV As Single = 0
						If v0 <> _noData Then
							midV += v0
						End If
						If v1 <> _noData Then
							midV += v1
						End If
						If v2 <> _noData Then
							midV += v2
						End If
						If v3 <> _noData Then
							midV += v3
						End If
						midV /= 3
						Dim pt0 As PointM = RenderBlockPointA(rbrow, rbcol)
						Dim pt1 As PointM = RenderBlockPointB(rbrow, rbcol)
						Dim pt2 As PointM = RenderBlockPointC(rbrow, rbcol)
						Dim pt3 As PointM = RenderBlockPointD(rbrow, rbcol)
						Dim pt4 As PointM = RenderBlockPointE(rbrow, rbcol)
						If v0 = _noData Then
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v1 = _noData Then
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v2 = _noData Then
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v3 = _noData Then
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						End If
					End If
				Next

				' Process runs of True usePerCell() as a single box
				Dim startCol As Integer = 0
				Dim endCol As Integer = 0
				' Each run of marked blocks becomes one rectangle from the left edge of its first
				' block to the right edge of its last. For example, marked blocks 3 to 5 span from
				' the centre of column 3 to the centre of column 6. The inner loop always stops at
				' the last slot, which is never marked.
				While startCol <> cols
					If usePerCell(startCol) = True Then
						endCol = startCol
						While usePerCell(endCol + 1)
							endCol += 1
						End While
						' use pt0 and pt1 from first cell in run
						points.Add(RenderBlockPointA(rbrow, startCol))
						points.Add(RenderBlockPointD(rbrow, startCol))
						' use ptb and pt2 from last cell in run
						points.Add(RenderBlockPointC(rbrow, endCol))
						points.Add(RenderBlockPointB(rbrow, endCol))
						' If the above is outside the current Levee Range (unlikely) will it get dropped?
						AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
						startCol = endCol + 1
					Else
						startCol += 1
					End If
				End While
			Next


			' Should this not be working with LongPoint?
			Dim polygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clipper)
			WriteClipperPolygonsToBinary(_currentBW, polygons)

		Next


	End Sub

	''' <summary>
	''' Accepts only a single band and otherwise throws NotImplementedException. Cell handling
	''' matches ContourRaster. After the first union, every resulting ring is added to a new Clipper
	''' and merged again. The rings are then split by ContainedPolygons: rings strictly inside the
	''' raster extent go to the contained file, and the others go to the band file.
	''' </summary>
	Public Sub ContourRaster_CompletedPolygonOptimization_DONOTUSE(raster As RasterM, values() As Single)
		If _bandCount <> 1 Then
			Throw New NotImplementedException()
		End If
		Dim clipper As New Clipper()
		Dim clipperPathCount As Integer
		Dim intPoly As New List(Of IntPoint)
		_currentRasterM = raster
		Dim rows As Integer = _currentRasterM.Rows
		Dim cols As Integer = _currentRasterM.Cols
		Dim points As New PointMs()
		Dim usePerCell(cols - 1) As Boolean

		For b = 0 To _bandCount - 1
			SetCurrentBand(b)
			clipper.Clear()
			clipperPathCount = 0

			For rbrow = 0 To rows - 2
				' Each RenderBlock row
				ArraySetAllVB(usePerCell, False)
				For rbcol = 0 To cols - 2
					Dim startIndex As Integer = rbcol + rbrow * cols
					Dim v0 As Single = values(startIndex)
					Dim v1 As Single = values(startIndex + 1)
					Dim v2 As Single = values(startIndex + cols + 1)
					Dim v3 As Single = values(startIndex + cols)

					Dim cellvalues As Integer = 0
					If v0 <> _noData Then cellvalues += 1
					If v1 <> _noData Then cellvalues += 1
					If v2 <> _noData Then cellvalues += 1
					If v3 <> _noData Then cellvalues += 1
					If cellvalues = 4 Then
						Dim vMin As Single = v0
						If vMin > v1 Then
							vMin = v1
						End If
						If vMin > v2 Then
							vMin = v2
						End If
						If vMin > v3 Then
							vMin = v3
						End If
						Dim vMax As Single = v0
						If vMax < v1 Then
							vMax = v1
						End If
						If vMax < v2 Then
							vMax = v2
						End If
						If vMax < v3 Then
							vMax = v3
						End If
						If vMax = vMin Then
							Dim v As Single = vMax
							If _currentRangeMin <= v AndAlso _currentRangeMax > v Then
								usePerCell(rbcol) = True
							End If
						ElseIf _currentRangeMax <= vMin OrElse _currentRangeMin > vMax Then
							' All outside Raster range
						ElseIf _currentRangeMin <= vMin AndAlso _currentRangeMax > vMax Then
							usePerCell(rbcol) = True
						Else
							Dim midV As Single = CSng((v0 + v1 + v2 + v3) * 0.25)
							Dim pt0 As PointM = RenderBlockPointA(rbrow, rbcol)
							Dim pt1 As PointM = RenderBlockPointB(rbrow, rbcol)
							Dim pt2 As PointM = RenderBlockPointC(rbrow, rbcol)
							Dim pt3 As PointM = RenderBlockPointD(rbrow, rbcol)
							Dim pt4 As PointM = RenderBlockPointE(rbrow, rbcol)
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						End If
					ElseIf cellvalues = 3 Then
						Dim midV As Single = 0
						If v0 <> _noData Then
							midV += v0
						End If
						If v1 <> _noData Then
							midV += v1
						End If
						If v2 <> _noData Then
							midV += v2
						End If
						If v3 <> _noData Then
							midV += v3
						End If
						midV /= 3
						Dim pt0 As PointM = RenderBlockPointA(rbrow, rbcol)
						Dim pt1 As PointM = RenderBlockPointB(rbrow, rbcol)
						Dim pt2 As PointM = RenderBlockPointC(rbrow, rbcol)
						Dim pt3 As PointM = RenderBlockPointD(rbrow, rbcol)
						Dim pt4 As PointM = RenderBlockPointE(rbrow, rbcol)
						If v0 = _noData Then
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v1 = _noData Then
							If ContourBandTriangle(pt3, v3, pt2, v2, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v2 = _noData Then
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt0, v0, pt3, v3, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						ElseIf v3 = _noData Then
							If ContourBandTriangle(pt1, v1, pt0, v0, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
							If ContourBandTriangle(pt2, v2, pt1, v1, pt4, midV, points) Then
								AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
							End If
						End If
					End If
				Next

				' Process runs of True usePerCell() as a single box
				Dim startCol As Integer = 0
				Dim endCol As Integer = 0
				While startCol <> cols
					If usePerCell(startCol) = True Then
						endCol = startCol
						While usePerCell(endCol + 1)
							endCol += 1
						End While
						' use pt0 and pt1 from first cell in run
						points.Add(RenderBlockPointA(rbrow, startCol))
						points.Add(RenderBlockPointD(rbrow, startCol))
						' use ptb and pt2 from last cell in run
						points.Add(RenderBlockPointC(rbrow, endCol))
						points.Add(RenderBlockPointB(rbrow, endCol))
						' If the above is outside the current Levee Range (unlikely) will it get dropped?
						AddPointsToClipper(clipper, clipperPathCount, intPoly, points)
						startCol = endCol + 1
					Else
						startCol += 1
					End If
				End While
			Next


			' Should this not be working with LongPoint?
			Dim polygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clipper)

			' If member of Top Range or polygon on Raster border, then write to Polygon output
			' If a polygon not on the border, but contains the top, then write to _containedPolygonBW
			' If not in top polygon, then write to Polygon output (_currentBW)
			Dim mergerClipper As New Clipper
			' This is a path counter for AddLongPointsToClipper, so the first merged ring becomes
			' the subject.
			Dim mergerIntPoly As Integer = 0
			For Each polygon In polygons
				AddLongPointsToClipper(mergerClipper, mergerIntPoly, polygon)
			Next
			polygons = GeoProcessing.MergeClipperPoints(mergerClipper)


			Dim contained As List(Of List(Of IntPoint)) = Nothing
			Dim notContained As List(Of List(Of IntPoint)) = Nothing
			ContainedPolygons(polygons, _currentRasterM, contained, notContained)

			WriteClipperPolygonsToBinary(_currentBW, notContained)
			WriteClipperPolygonsToBinary(_containedPolygonBW, contained)
		Next

	End Sub

	Public Shared Sub DebugPrint(pts As List(Of List(Of IntPoint)))
		For Each polygon In pts
			For Each pt In polygon
			Next
			Dim f As IntPoint = polygon.First
		Next
	End Sub

	''' <summary>
	''' Sorts merged rings by bounding box against the box spanned by the first and last cell
	''' centres, scaled by the same factor of 1000. The inequalities are strict, so a ring that
	''' reaches the outermost cell centres counts as not contained. For example, with centres scaled
	''' to 500 through 99500, a ring spanning x from 600 to 900 and y from 600 to 900 is contained,
	''' while one reaching x = 500 is not.
	''' </summary>
	Private Shared Sub ContainedPolygons(merged As List(Of List(Of IntPoint)), raster As RasterM, ByRef contained As List(Of List(Of IntPoint)), ByRef notContained As List(Of List(Of IntPoint)))
		contained = New List(Of List(Of IntPoint))
		notContained = New List(Of List(Of IntPoint))

		Dim pointMs As New PointMs
		pointMs.Add(raster.CellCenter(0, 0))
		pointMs.Add(raster.CellCenter(raster.Rows - 1, raster.Cols - 1))
		Dim longPts As New List(Of IntPoint)
		GeoProcessing.ConvertDoublePointsToLongPoints(pointMs, longPts, 1000)
		' Row 0's centre is taken as minimum X and maximum Y, and the last cell as maximum X and
		' minimum Y, so rows are assumed to run from high Y to low Y.
		Dim rminX As Long = longPts(0).X, rmaxY As Long = longPts(0).Y
		Dim rmaxX As Long = longPts(1).X, rminY As Long = longPts(1).Y

		For Each polygon In merged
			Dim maxX As Long = Long.MinValue, maxY As Long = Long.MinValue
			Dim minX As Long = Long.MaxValue, minY As Long = Long.MaxValue
			For Each pt In polygon
				If maxX < pt.X Then maxX = pt.X
				If maxY < pt.Y Then maxY = pt.Y
				If minX > pt.X Then minX = pt.X
				If minY > pt.Y Then minY = pt.Y
			Next
			If rminX < minX AndAlso rmaxY > maxY AndAlso rmaxX > maxX AndAlso rminY < minY Then
				' this is contained
				contained.Add(polygon)
			Else
				notContained.Add(polygon)
			End If
		Next
	End Sub


	Private _containedPolygonFN As String
	Private _containedPolygonBW As BinaryWriter

	''' <summary>
	''' Centre of the block's own cell (row, col), used as the block's first corner.
	''' </summary>
	Public Function RenderBlockPointA(rbrow As Integer, rbcol As Integer) As PointM
		Return New PointM(_currentRasterM.CellCenterX(rbcol), _currentRasterM.CellCenterY(rbrow))
	End Function

	''' <summary>
	''' Centre of the cell one column to the right.
	''' </summary>
	Public Function RenderBlockPointB(rbrow As Integer, rbcol As Integer) As PointM
		Return New PointM(_currentRasterM.CellCenterX(rbcol + 1), _currentRasterM.CellCenterY(rbrow))
	End Function

	''' <summary>
	''' Centre of the cell diagonally below and to the right.
	''' </summary>
	Public Function RenderBlockPointC(rbrow As Integer, rbcol As Integer) As PointM
		Return New PointM(_currentRasterM.CellCenterX(rbcol + 1), _currentRasterM.CellCenterY(rbrow + 1))
	End Function

	''' <summary>
	''' Centre of the cell one row below.
	''' </summary>
	Public Function RenderBlockPointD(rbrow As Integer, rbcol As Integer) As PointM
		Return New PointM(_currentRasterM.CellCenterX(rbcol), _currentRasterM.CellCenterY(rbrow + 1))
	End Function

	''' <summary>
	''' The cell corner at the column's maximum X and the row's minimum Y, used as the shared apex
	''' of the block's triangles.
	''' </summary>
	Public Function RenderBlockPointE(rbrow As Integer, rbcol As Integer) As PointM
		Return New PointM(_currentRasterM.CellMaxX(rbcol), _currentRasterM.CellMinY(rbrow))
	End Function

	''' <summary>
	''' Finishes the instance. It deletes any existing shapefile, then discards the
	''' contained-polygon file, whose rings are not used here. For each band it closes the writer,
	''' merges a non-empty file out of process, reads the ".out" rings and adds one feature with
	''' Range Min and Range Max text. Bands whose file is empty or whose ".out" is missing add no
	''' feature. The temp files are deleted, and File.Delete does not throw when a file is already
	''' gone.
	''' </summary>
	Public Function Complete() As PolygonFeatureLayer
		ShapefileStorage.Delete(_shpFilename)

		Dim polLayer As New PolygonFeatureLayer("Contour Bands")
		Dim minField As String = "Range Min"
		Dim maxField As String = "Range Max"
		polLayer.AddAttributeColumn(minField, GetType(String), Nothing, DataColumnViewState.FreeRange)
		polLayer.AddAttributeColumn(maxField, GetType(String), Nothing, DataColumnViewState.FreeRange)

		_containedPolygonBW.Close()
		' Since thereis no raster it would be easier to write the contained stuff as polygons
		' This is only for rasters that are polygon ranged
		' The polygon for Min to +Infinity
		' This approach doesn't work if you write the polygons to any other form than Clipper Points
		If File.Exists(_containedPolygonFN) Then
			File.Delete(_containedPolygonFN)
		End If

		For b = 0 To _bandCount - 1
			SetCurrentBand(b)
			_currentBW.Close()

			Dim fi As New FileInfo(_currentXYFilename)
			If fi.Length > 0 Then
				MergePolygonCommand.ExecuteOutOfProcess(_currentXYFilename)
				Dim outputXYFilename = CreateOutputFilename(_currentXYFilename)
				If File.Exists(outputXYFilename) Then
					Dim merged As New List(Of List(Of IntPoint))

					Using _currentXY_Reader = New BinaryReader(File.Open(outputXYFilename, FileMode.Open))
						While _currentXY_Reader.BaseStream.Position < _currentXY_Reader.BaseStream.Length
							Dim intPoly As New List(Of IntPoint)
							' The record layout matches WriteClipperPolygonsToBinary: an Int32
							' count, then that many Int64 X and Y pairs.
							Dim polygonNumPoints As Integer = _currentXY_Reader.ReadInt32()
							If intPoly.Capacity < polygonNumPoints Then
								intPoly.Capacity = polygonNumPoints
							End If
							For i = 1 To polygonNumPoints
								Dim x = _currentXY_Reader.ReadInt64()
								Dim y = _currentXY_Reader.ReadInt64()
								intPoly.Add(New IntPoint(x, y))
							Next
							merged.Add(intPoly)
						End While
					End Using
					If merged.Count > 0 Then
						' The factor of 1000 matches the one used to turn coordinates into
						' integers when they were added to Clipper, so coordinates return to their
						' original scale.
						Dim pg As Polygon = GeoProcessing.ConvertClipperPointsToPolygon(merged, Double.NaN, 1000)
						Dim row As DataRow = polLayer.AddFeature(pg)
						row(minField) = RangeName(_currentRangeMin)
						row(maxField) = RangeName(_currentRangeMax)
					End If
				End If
				File.Delete(outputXYFilename)
			End If
			File.Delete(_currentXYFilename)

		Next

		polLayer.SourceFilename = _shpFilename
		polLayer.Save()
		Return polLayer
	End Function

	''' <summary>
	''' Joins the band-0 output of several instances into one feature. All instances must have the
	''' same band count, and only one band is handled. Their band files are joined byte by byte and
	''' merged out of process. The contained files are appended to the merged result without further
	''' merging. The range, shapefile name and attributes come from the first instance.
	''' </summary>
	Public Shared Function MergeContoursWriteShapefile(cbrs As IList(Of ContourBandRaster)) As FeatureLayer

		' Merge the
		' polygons into polygons bounded by a range start AndAlso a range end
		' Write to a shapefile
		If cbrs.IsNullOrEmpty() Then
			' Thrown when IsNullOrEmpty holds for the list.
			Throw New ArgumentNullException(NameOf(cbrs))
		End If
		For Each cbr In cbrs
			' Every writer is closed first so that all buffered records reach disk before the
			' files are read.
			cbr.CloseBinaryWriters()
		Next
		Dim bandCount As Integer = cbrs.First._bandCount
		For i = 1 To cbrs.Count - 1
			If cbrs(i)._bandCount <> bandCount Then
				Throw New ArgumentException("Each ContourBandRaster must have the same number of bands.", NameOf(cbrs))
			End If
		Next

		' For now, only handle 1 band
		If bandCount <> 1 Then
			Throw New NotImplementedException()
		End If

		Dim cb0 As ContourBandRaster = cbrs.First
		Dim shpFilename As String = cb0._shpFilename
		Dim rangeMin As Single = cb0._bandMin.First
		Dim rangeMax As Single = cb0._bandMax.First
		Dim xyfilenames As List(Of String) = cbrs.Select(Function(cbr) cbr._bandXYFilename(0)).ToList
		Dim containedFilenames As List(Of String) = cbrs.Select(Function(cbr) cbr._containedPolygonFN).ToList

		' Only the local reference is dropped. The names and ranges needed later were copied
		' above.
		cbrs = Nothing

		' So it appears that the 
		' FileStream of the BinaryWriters
		' needs to be closed before reading them again
		' So these should all be written

		Dim mergedXY As String = GetTempXYName()
		Using bigXY As New BinaryWriter(File.Open(mergedXY, FileMode.Create))
			' This is a 1 MiB copy buffer. Each record states its own length, so joining files
			' byte by byte still gives a valid record stream.
			Dim buffer(&H10_0000 - 1) As Byte
			For Each xyfilename In xyfilenames
				If File.Exists(xyfilename) Then
					Using r As New BinaryReader(File.OpenRead(xyfilename))
						Dim count As Integer = 0
						count = r.Read(buffer, 0, buffer.Count)
						While count > 0
							bigXY.Write(buffer, 0, count)
							count = r.Read(buffer, 0, buffer.Count)
						End While
					End Using
					File.Delete(xyfilename)
				End If
			Next
		End Using

		' The old shapefile is removed before the empty-input check, so an all-empty run returns
		' Nothing and leaves no shapefile.
		ShapefileStorage.Delete(shpFilename)

		Dim polLayer As New PolygonFeatureLayer("Contour Bands")
		Dim minField As String = "Range Min"
		Dim maxField As String = "Range Max"
		polLayer.AddAttributeColumn(minField, GetType(String), Nothing, DataColumnViewState.FreeRange)
		polLayer.AddAttributeColumn(maxField, GetType(String), Nothing, DataColumnViewState.FreeRange)

		Dim fi As New FileInfo(mergedXY)
		If fi.Length = 0 Then
			File.Delete(mergedXY)
			For Each containedFilename In containedFilenames
				File.Delete(containedFilename)
			Next
			Return Nothing
		End If
		MergePolygonCommand.ExecuteOutOfProcess(mergedXY)
		Dim outputXYFilename = CreateOutputFilename(mergedXY)
		' A missing ".out" file after a non-empty input means the out-of-process merge produced
		' nothing, and this is treated as an error.
		If Not File.Exists(outputXYFilename) Then
			Throw New Exception("Compute maps failed to create inundation boundary " & System.IO.Path.GetFileName(shpFilename))
		End If
		' Merge in the contained polygons
		Using bigXY As New BinaryWriter(File.Open(outputXYFilename, FileMode.Append))
			Dim buffer(&H10_0000 - 1) As Byte
			For Each containedFilename In containedFilenames
				If File.Exists(containedFilename) Then
					Using r As New BinaryReader(File.OpenRead(containedFilename))
						Dim count As Integer = 0
						count = r.Read(buffer, 0, buffer.Count)
						While count > 0
							bigXY.Write(buffer, 0, count)
							count = r.Read(buffer, 0, buffer.Count)
						End While
					End Using
					File.Delete(containedFilename)
				End If
			Next
		End Using
		Dim mergedsimpleRings As New List(Of List(Of IntPoint))

		Using _currentXY_Reader = New BinaryReader(File.Open(outputXYFilename, FileMode.Open))
			While _currentXY_Reader.BaseStream.Position < _currentXY_Reader.BaseStream.Length
				Dim polygonNumPoints As Integer = _currentXY_Reader.ReadInt32()
				Dim intPoly As New List(Of IntPoint)(polygonNumPoints)
				For i = 1 To polygonNumPoints
					Dim x = _currentXY_Reader.ReadInt64()
					Dim y = _currentXY_Reader.ReadInt64()
					intPoly.Add(New IntPoint(x, y))
				Next
				mergedsimpleRings.Add(intPoly)
			End While
		End Using

		File.Delete(mergedXY)
		File.Delete(outputXYFilename)

		' The merged rings must be counterclockwise outer or clockwise inner
		' Is this consistent with ClipperLib convention?

		If mergedsimpleRings.Count <= 0 Then
			Return Nothing
		End If

		GC.Collect(0, GCCollectionMode.Forced)
		GC.Collect(1, GCCollectionMode.Forced)
		GC.Collect(2, GCCollectionMode.Forced)

		' Like Complete's conversion, this uses the factor of 1000 and NaN, and all rings become
		' one feature.
		Dim pg As Polygon = GeoProcessing.ConvertClipperPointsToPolygon_MEMORYREUSE(mergedsimpleRings, Double.NaN, 1000)
		Dim row As DataRow = polLayer.AddFeature(pg)
		row(minField) = RangeName(rangeMin)
		row(maxField) = RangeName(rangeMax)

		polLayer.SourceFilename = shpFilename
		polLayer.Save()
		Return polLayer
	End Function

	''' <summary>
	''' Closes the contained writer and every band writer. MergeContoursWriteShapefile uses it so
	''' that each instance's files are complete before they are read.
	''' </summary>
	Private Sub CloseBinaryWriters()
		_containedPolygonBW.Close()
		For b = 0 To _bandCount - 1
			_bandBW(b).Close()
		Next
	End Sub

	''' <summary>
	''' Null adds nothing to the file. Each ring is written as its Int32 count followed by Int64 X
	''' and Y for every point, which is the layout every reader in this class expects.
	''' </summary>
	Private Shared Sub WriteClipperPolygonsToBinary(bw As BinaryWriter, polygons As List(Of List(Of IntPoint)))
		If polygons Is Nothing Then
			Return
		End If
		For Each intPoly In polygons
			' save to both point shape file And To binary
			bw.Write(intPoly.Count)
			For Each ip In intPoly
				bw.Write(ip.X)
				bw.Write(ip.Y)
			Next
		Next
	End Sub

	''' <summary>
	''' Scales the double coordinates by 1000 into integer points and adds them as one closed path.
	''' </summary>
	Private Sub AddPointsToClipper(clipper As Clipper, ByRef clipperPathCount As Integer, intPolygon As List(Of IntPoint), points As PointMs)
		GeoProcessing.ConvertDoublePointsToLongPoints(points, intPolygon, 1000)
		AddLongPointsToClipper(clipper, clipperPathCount, intPolygon)
	End Sub

	''' <summary>
	''' The first path after a reset becomes the subject and every later one a clip path. The
	''' counter must restart at zero whenever the Clipper is cleared. The list is emptied after
	''' AddPath so that the caller can reuse it for the next ring.
	''' </summary>
	Private Shared Sub AddLongPointsToClipper(clipper As Clipper, ByRef clipperPathCount As Integer, intPolygon As List(Of IntPoint))
		If clipperPathCount = 0 Then
			clipper.AddPath(intPolygon, PolyType.ptSubject, True)
		Else
			clipper.AddPath(intPolygon, PolyType.ptClip, True)
		End If
		clipperPathCount += 1
		intPolygon.Clear()
	End Sub

	''' <summary>
	''' For example, "abc.xy" becomes "abc.xy.out". This is the name that the merge writes and that
	''' the readers in this class look for.
	''' </summary>
	Public Shared Function CreateOutputFilename(filename As String) As String
		Return filename & ".out"
	End Function

	''' <summary>
	''' Reads every ring from the file into one Clipper, with the first as the subject and the rest
	''' as clip paths. It merges them and writes the result in the same format to the ".out" name.
	''' </summary>
	Public Shared Sub ExternalProcessMerge(xyfilename As String)
		Dim clipper As New Clipper()

		Using xy_Reader = New BinaryReader(File.Open(xyfilename, FileMode.Open))
			Dim intPoly As New List(Of IntPoint)
			Dim clipperPathCount As Integer = 0
			While xy_Reader.BaseStream.Position < xy_Reader.BaseStream.Length
				Dim polygonNumPoints As Integer = xy_Reader.ReadInt32()
				If intPoly.Capacity < polygonNumPoints Then
					intPoly.Capacity = polygonNumPoints
				End If
				For i = 1 To polygonNumPoints
					Dim x = xy_Reader.ReadInt64()
					Dim y = xy_Reader.ReadInt64()
					intPoly.Add(New IntPoint(x, y))
				Next
				AddLongPointsToClipper(clipper, clipperPathCount, intPoly)
			End While
		End Using

		Dim polygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clipper)
		Dim outputXY As String = CreateOutputFilename(xyfilename)
		Using out_Writer = New BinaryWriter(File.Open(outputXY, FileMode.Create))
			WriteClipperPolygonsToBinary(out_Writer, polygons)
		End Using

		' Necessary to release data in Clipper
		clipper = Nothing
		GC.Collect()
	End Sub

	''' <summary>
	''' Adds the last ring as the subject and all earlier rings as clip paths, then merges them and
	''' writes the ".out" file. An empty input file makes Last throw, because there is no ring to
	''' use as the subject.
	''' </summary>
	Public Shared Sub ExternalProcessMergeNew(xyfilename As String)
		Dim clipper As New Clipper()

		Using xy_Reader = New BinaryReader(File.Open(xyfilename, FileMode.Open))
			Dim simpleRings As New List(Of List(Of IntPoint))
			While xy_Reader.BaseStream.Position < xy_Reader.BaseStream.Length
				Dim polygonNumPoints As Integer = xy_Reader.ReadInt32()
				Dim intPoly As New List(Of IntPoint)(polygonNumPoints)
				For i = 1 To polygonNumPoints
					Dim x = xy_Reader.ReadInt64()
					Dim y = xy_Reader.ReadInt64()
					intPoly.Add(New IntPoint(x, y))
				Next
				simpleRings.Add(intPoly)
			End While

			' There are no holes now: the outer ring is counterclockwise, all the rest are clockwise
			' now all the brings save the last are holes
			clipper.AddPath(simpleRings.Last, PolyType.ptSubject, True)
			simpleRings.RemoveAt(simpleRings.Count - 1)
			If simpleRings.Count > 0 Then
				clipper.AddPaths(simpleRings, PolyType.ptClip, True)
			End If
		End Using

		Dim polygons As List(Of List(Of IntPoint)) = GeoProcessing.MergeClipperPoints(clipper)
		Dim outputXY As String = CreateOutputFilename(xyfilename)
		Using out_Writer = New BinaryWriter(File.Open(outputXY, FileMode.Create))
			WriteClipperPolygonsToBinary(out_Writer, polygons)
		End Using

		' Necessary to release data in Clipper
		clipper = Nothing
		GC.Collect()
	End Sub


End Class
