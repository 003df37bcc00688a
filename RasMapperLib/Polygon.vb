Imports Utility.DotNetR
Imports Utility.Extensions
Imports Utility.Buffers
Imports System.Runtime.CompilerServices

Public Class Polygon
	Inherits Polyline
	Implements IAreaGeometry

	Private _area As Double = Double.NaN
	Private _partArea() As Double
	Private _centroid As Point = Nothing

#Region "Initialization"

	Public Shared Function NullPolygon() As Polygon
		Return _nullPolygon
	End Function
	''' <summary>
	''' One shared empty instance, so callers must not modify it.
	''' </summary>
	Private Shared _nullPolygon As New Polygon(New PointMs)

	Public Overrides ReadOnly Property UsingQuadTree() As Boolean
		Get
			Return False
		End Get
	End Property

	Protected Sub New()
		MyBase.New()
	End Sub
	Public Sub New(pointMs As PointMs)
		MyClass.New(pointMs, Nothing)
	End Sub
	Protected Sub New(pointMs As PointMs, ByVal partStartIndex As IList(Of Int32))
		' The points are closed before the base constructor receives them, so the base always sees
		' a closed ring.
		MyBase.New(EnsureFirstPointEqualsLast(pointMs, partStartIndex), partStartIndex)
		Initialize()
	End Sub
	Public Sub New(pointMs As PointMs, ByVal partStartIndex() As Int32)
		MyBase.New(EnsureFirstPointEqualsLast(pointMs, partStartIndex), partStartIndex)
		Initialize()
	End Sub

	Public Sub Stream(bw As System.IO.BinaryWriter)
		' Only X and Y are written, interleaved, so Z and M are not kept.
		Dim vals(_pointM.Count * 2 - 1) As Double
		For i As Int32 = 0 To _pointM.Count - 1
			vals(i * 2) = _pointM(i).X
			vals(i * 2 + 1) = _pointM(i).Y
		Next
		Utility.Systems.Pipe.WriteArray(Of Double)(bw, vals)
	End Sub
	Public Shared Function Stream(br As System.IO.BinaryReader) As Polygon
		Dim vals() As Double = Utility.Systems.Pipe.ReadArray(Of Double)(br)
		' An empty array reads back as Nothing, not an empty polygon.
		If vals.Count = 0 Then Return Nothing
		Dim pts(CInt(vals.Count / 2) - 1) As PointM
		For i As Int32 = 0 To pts.Count - 1
			pts(i) = New PointM(vals(i * 2), vals(i * 2 + 1))
		Next
		Return New Polygon(New PointMs(pts))
	End Function

	Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
		Return New List(Of PlotOption)({New PlotOption(sLabelSegments, "", False), New PlotOption(sLabelPoints, "", False), New PlotOption(sDrawPoints, "", False)})
	End Function

	Protected Overrides Sub PointDataChanged()
		MyBase.PointDataChanged()
		' Cached derived values depend on the points and are cleared here.
		_area = Double.NaN
		_centroid = Nothing
		_partSpIndex = Nothing
	End Sub

	Public Shared Function FromExtent(ext As IExtent) As Polygon
		Dim pms As New PointMs
		' The corners go top-right, top-left, bottom-left, bottom-right, counterclockwise with y
		' up; the constructor adds the closing fifth point.
		pms.Add(ext.MaxX, ext.MaxY)
		pms.Add(ext.MinX, ext.MaxY)
		pms.Add(ext.MinX, ext.MinY)
		pms.Add(ext.MaxX, ext.MinY)
		Return New Polygon(pms)
	End Function
	Public Shared Function FromBuffers(points As IList(Of PointM)) As Polygon
		Dim result = New Polygon(New PointMs)
		result.OverrideBuffersAndReinitialize(points)
		Return result
	End Function

	Private Sub Initialize()
		' One NaN slot per part marks that part's area as not computed.
		Array.Resize(_partArea, PartsCount)
		Utility.Buffers.ArraySetAllVB(_partArea, Double.NaN)
	End Sub

	''' <summary>
	''' Insures that the first point [0] = last point [n].  This is treating the Polygon as a
	''' closed linestring.
	''' </summary>
	''' <param name="pms">Collection of points to enforce</param>
	''' <param name="partStartIndex">Optional zero based list of indexes that indicate where the "part" begins.</param>
	''' <returns>Returns a new pointMs instance if the first point needs to be added, otherwise returns the original.</returns>
	Protected Overloads Shared Function EnsureFirstPointEqualsLast(pms As IList(Of PointM), Optional partStartIndex As IList(Of Int32) = Nothing) As IList(Of PointM)
		' Only single-ring input is closed here; multipart rings are used as given.
		If pms.IsNullOrEmpty Then Return pms
		If partStartIndex Is Nothing OrElse partStartIndex.Count <= 1 Then
			Dim firstPt = pms.First
			Dim lastPt = pms.Last
			If Not firstPt.EqualXY(lastPt) Then
				' The caller's list is copied before the closing point is added, so it is not
				' modified.
				pms = pms.ToList
				pms.Add(firstPt)
			End If
		End If
		Return pms
	End Function
	''' <summary>
	''' Given a list of pointMs instances this will concat them into 1 pointMs instance.
	''' </summary>
	''' <param name="ptMsList">List of pointMs instances.</param>
	''' <param name="mergedPtms">The result, one large pointMs instance.</param>
	''' <param name="partStartIndex">An index that gives indication of the part start index.</param>
	Protected Shared Sub MergePointMs(ptMsList As List(Of PointMs), ByRef mergedPtms As PointMs, ByRef partStartIndex As IList(Of Int32))
		'Put all points from all of the sub polygons into a single pointMs.  For this to work all of the sub polygons must be sorted already.
		Dim ptMIdx As Int32 = 0
		For Each ptMAnnex As PointMs In ptMsList
			If ptMAnnex.Count > 2 Then
				'This verifies the first vertex of the subpoly also equals the last - it's a closed loop.
				If ptMAnnex.First.Equal(ptMAnnex.Last) = False Then
					ptMAnnex.Add(ptMAnnex.First)
				End If
				ptMIdx += ptMAnnex.Count
			End If
		Next
		' When no ring has more than 2 points, the ByRef outputs are left unchanged.
		If ptMIdx = 0 Then Return
		mergedPtms = New PointMs(ptMIdx)
		partStartIndex = New List(Of Int32)
		For Each ptMAnnex As PointMs In ptMsList
			partStartIndex.Add(mergedPtms.Count)
			mergedPtms.AddRange(ptMAnnex)
		Next
	End Sub
	''' <summary>
	''' Insures that the first point [0] = last point [n].  This is treating the Polygon as a
	''' closed linestring.
	''' </summary>
	''' <param name="pms">Collection of points to enforce</param>
	''' <param name="partStartIndex">Optional zero based list of indexes that indicate where the "part" begins.</param>
	''' <returns>Returns a new pointMs instance if the first point needs to be added, otherwise returns the original.</returns>
	Protected Overloads Shared Function EnsureFirstPointEqualsLast(pms As PointMs, Optional partStartIndex As IList(Of Int32) = Nothing) As PointMs
		If pms.IsNullOrEmpty Then Return pms
		If partStartIndex Is Nothing OrElse partStartIndex.Count <= 1 Then
			Dim firstPt = pms.First
			Dim lastPt = pms.Last
			If Not firstPt.EqualXY(lastPt) Then
				pms = pms.Clone
				pms.Add(firstPt)
			End If
		End If
		Return pms
	End Function
	Protected Overloads Sub EnsureFirstPointEqualsLast()
		If _pointM.Count <= 0 Then Return
		If Not _pointM.First.EqualXY(_pointM.Last) Then
			' A fixed-size array cannot grow through Add, so it is resized and reassigned.
			If TypeOf (_pointM) Is PointM() Then
				Dim pms() As PointM = CType(_pointM, PointM())
				ReDim Preserve pms(_pointM.Count)
				pms(pms.Count - 1) = pms(0)
				_pointM = pms
			Else
				_pointM.Add(_pointM.Item(0))
			End If
		End If
	End Sub
	Public Shared Function IsValidPolygon(pgon As Polygon) As Boolean
		If pgon Is Nothing Then Return False
		Return pgon.IsValid
	End Function
	Public Overrides Function IsValid() As Boolean
		If Count = 0 Then Return False
		' A closed ring needs 4 points (3 corners plus the repeat of the first); an open one needs
		' 3.
		If _pointM.First.EqualXY(_pointM.Last) Then
			If Count < 4 Then Return False
		ElseIf Count < 3 Then
			Return False
		End If
		Return True
	End Function
	Public Shared Function FromBuffersMutable(points As IList(Of PointM), partStartIndexes As IList(Of Int32)) As Polygon
		Dim result = New Polygon(New PointMs)
		result.OverrideBuffersAndReinitialize(points, partStartIndexes)
		Return result
	End Function
	Protected Overloads Sub OverrideBuffersAndReinitialize(points As IList(Of PointM), partStartIndexes As IList(Of Int32))
		MyBase.OverrideBuffersAndReinitialize(EnsureFirstPointEqualsLast(points, partStartIndexes), partStartIndexes)
		Initialize()
	End Sub

#End Region

#Region "Geom Properties"
	''' <summary>
	''' From Wikipedia, very interesting - normalizes coordinates so pts between 3 cs (longer arm)
	''' instead of 
	''' C = (ax * bx + ay * by) / bx ^ 2 + by ^ 2
	''' </summary>
	Public Overrides Function Centroid() As PointM
		If _centroid Is Nothing Then
			Dim Cx As Double = 0
			Dim Cy As Double = 0
			Dim A As Double
			Dim ax, ay, bx, by As Double
			' These early returns are not cached; only the full computation sets _centroid.
			If _pointM.Count = 0 Then Return New PointM(Double.NaN, Double.NaN)
			If _pointM.Count <= 2 Then Return _pointM.First
			' Each ring is fanned into triangles from its first vertex. bx is twice a triangle's
			' signed area, and ax and ay are three times its centroid.
			For p As Int32 = 0 To PartsCount - 1
				Dim startIdx = PartStartIndex(p) + 1
				For i As Int32 = startIdx To PartEndIndex(p) - 1
					ax = _pointM(PartStartIndex(p)).X + _pointM(i).X + _pointM(i + 1).X
					ay = _pointM(PartStartIndex(p)).Y + _pointM(i).Y + _pointM(i + 1).Y
					bx = (_pointM(i).X - _pointM(PartStartIndex(p)).X) * (_pointM(i + 1).Y - _pointM(PartStartIndex(p)).Y) - (_pointM(i + 1).X - _pointM(PartStartIndex(p)).X) * (_pointM(i).Y - _pointM(PartStartIndex(p)).Y)
					Cx += bx * ax
					Cy += bx * ay
					A += bx
				Next
				' Example for the ring (0,0), (2,0), (0,2), (0,0): the first triangle gives bx = 4
				' and ax = ay = 2, the second has bx = 0, so Cx = Cy = 8 / (3 * 4) = 2/3.
			Next
			Cx = Cx / (3 * A)
			Cy = Cy / (3 * A)
			_centroid = New Point(Cx, Cy)
		End If
		Return _centroid.PointM
	End Function
	Public Overloads ReadOnly Property Area() As Double
		Get
			' NaN marks the cached area as not computed; PointDataChanged resets it to NaN.
			If Double.IsNaN(_area) Then
				_area = 0
				' Heights are measured from MinY, so each term is a trapezoid between the segment
				' and the line y = MinY, and its sign comes from DeltaX. Example: DeltaX of 3 with
				' end heights 2 and 4 adds 0.5 * (2 + 4) * 3 = 9.
				Dim yref As Double = MinY
				For p As Int32 = 0 To PartsCount - 1
					Dim A As Double = 0
					For i As Int32 = 0 To PartSegmentCount(p) - 1
						Dim sm As SegmentM = PartSegment(p, i)
						Dim segLength As Double = sm.DeltaX
						Dim avgHeight As Double = (sm.A.Y - yref) + (sm.B.Y - yref)
						A += avgHeight * segLength
					Next
					A *= 0.5
					_area += A
				Next
			End If
			Return _area
		End Get
	End Property
#End Region

#Region "Modify Shape"

	Public Function Add(point As PointM) As Polygon
		If Count = 0 Then Return Insert(point, 0)
		If Count = 1 Then Return Insert(point, 1)
		' New points go before the closing point, so the ring stays closed.
		Return Insert(point, Count - 1)
	End Function
	Public Overloads Function Insert(point As PointM, insertIndex As Int32) As Polygon
		Dim pms As New PointMs
		Dim startIdxs As New List(Of Int32)
		Insert(point, insertIndex, pms, startIdxs)
		Return New Polygon(pms, startIdxs.ToArray)
	End Function
	Public Overloads Function Remove(removeIndex As Int32) As Polygon
		Dim pms As New PointMs
		Dim startIdxs As New List(Of Int32)
		Remove(removeIndex, pms, startIdxs, 3)
		' A closed ring needs at least 4 points, so smaller results give Nothing.
		If pms.Count > 3 Then
			Return New Polygon(pms, startIdxs.ToArray)
		Else
			Return Nothing
		End If
	End Function
#End Region

#Region "Inclusion"
	''' <summary>
	''' Returns True if the feature contains or intersects the point, otherwise False.  Inspired by Sedgewick.
	''' </summary>
	''' <param name="PointM">3D point.</param>
	''' <returns>True if the feature contains or intersects the point, otherwise False.</returns>
	Public Function Contains(PointM As PointM) As Boolean Implements IAreaGeometry.Contains
		Return Contains(PointM.X, PointM.Y)
	End Function
	Public Function ContainsAny(pts As IPoints) As Boolean
		For i As Int32 = 0 To pts.PointMCount - 1
			If Contains(pts.PointM(i)) Then Return True
		Next
		Return False
	End Function
	Public Function ContainsAll(pts As IPoints) As Boolean
		For i As Int32 = 0 To pts.PointMCount - 1
			If Not Contains(pts.PointM(i)) Then Return False
		Next
		Return True
	End Function
	Public Function ContainsAny(pts As IPoints, tol As Double) As Boolean
		For i As Int32 = 0 To pts.PointMCount - 1
			Dim ptm = pts.PointM(i)
			If ContainsFuzzy(ptm.X, ptm.Y, tol) Then Return True
		Next
		Return False
	End Function
	Public Function ContainsAll(pts As IPoints, tol As Double) As Boolean
		For i As Int32 = 0 To pts.PointMCount - 1
			Dim ptm = pts.PointM(i)
			If Not ContainsFuzzy(ptm.X, ptm.Y, tol) Then Return False
		Next
		Return True
	End Function
	Public Function Contains(px As Double, py As Double) As Boolean
		' Points outside the bounding box are rejected before any edges are scanned.
		If px < MinX OrElse px > MaxX OrElse py < MinY OrElse py > MaxY Then Return False
		' Cast a ray in a direction in the plane, from the point to infinity.  
		' in the positive x direction is good because it means we only need the x coordinates of the 
		' line segments, and the y coordinates must satisfy the inequality
		' minY <= y < maxY.
		Dim xflips As Int32 = 0
		For i As Int32 = 0 To SegmentCount - 1
			Dim sm As SegmentM = Segment(i)
			' The half-open test (one end <= px, the other > px) counts a vertex shared by two
			' edges only once, and it never selects a vertical edge.
			If sm.A.X <= px AndAlso sm.B.X > px OrElse sm.B.X <= px AndAlso sm.A.X > px Then
				' Counts edges that straddle px and pass below the point; an odd count means the
				' point is inside.
				If py > sm.InterpolatedY(px) Then xflips += 1
			End If
		Next
		Return (xflips Mod 2) > 0
	End Function
	''' <summary>
	''' Uses ordinary contains, but also checks to see if the point is within a small distance of the perimeter, in which case it returns true.
	''' </summary>
	Public Function ContainsFuzzy(ptm As PointM, Optional tol As Double = 0.00001) As Boolean
		Return ContainsFuzzy(ptm.X, ptm.Y, tol)
	End Function
	Public Function ContainsFuzzy(px As Double, py As Double, Optional tol As Double = 0.00001) As Boolean
		' Every bound is widened by tol, so points just outside the box can still be found on the
		' edge.
		If px + tol < MinX OrElse px - tol > MaxX OrElse py + tol < MinY OrElse py - tol > MaxY Then Return False
		Dim xflips As Int32 = 0
		For i As Int32 = 0 To SegmentCount - 1
			Dim sm As SegmentM = Segment(i)
			If sm.A.X - tol <= px AndAlso sm.B.X + tol > px OrElse sm.B.X - tol <= px AndAlso sm.A.X + tol > px Then
				Dim deltaY As Double = sm.InterpolatedY(px) - py
				' A point within tol vertically of an edge counts as on the perimeter and is
				' accepted at once.
				If Math.Abs(deltaY) < tol Then Return True
				' For an edge whose ends nearly share X, the interpolated Y says little about
				' distance, so the point counts as on the edge when its Y lies within the edge's Y
				' span widened by tol.
				If Math.Abs(sm.A.X - px) < tol AndAlso Math.Abs(sm.A.X - sm.B.X) < tol Then
					Dim ymin, ymax As Double
					If sm.A.Y > sm.B.Y Then
						ymax = sm.A.Y
						ymin = sm.B.Y
					Else
						ymax = sm.B.Y
						ymin = sm.A.Y
					End If
					If py - tol < ymax AndAlso py + tol > ymin Then
						Return True
					End If
				End If
				If deltaY < 0 Then xflips += 1
			End If
		Next
		Return (xflips Mod 2) > 0
	End Function
	Public Function Contains(pgon As Polygon) As Boolean
		Return Contains(CType(pgon, Polyline))
	End Function
	''' <summary>
	''' All points of polyline are on or in and no line crosses
	''' </summary>
	Public Function Contains(pline As Polyline) As Boolean Implements IAreaGeometry.Contains
		' Both checks are needed: every vertex can be inside while an edge still leaves through a
		' concave notch.
		If Not ContainsAll(pline) Then Return False
		If Intersects(pline) Then Return False
		Return True
	End Function
	Public Function ContainsFuzzy(pline As Polyline, Optional tol As Double = 0.00001) As Boolean
		For i As Int32 = 0 To pline.PointMCount - 1
			Dim ptm = pline.PointM(i)
			If Not ContainsFuzzy(ptm, tol) Then Return False
		Next
		If Intersects(pline) Then Return False
		Return True
	End Function
	Public Function Contains(ext As Extent) As Boolean
		Return Contains(ext.ToPolygon)
	End Function
	Public Function AreaIntersects(pgon As Polygon) As Boolean
		' Overlap exists when either shape has a vertex inside the other or their boundaries
		' cross.
		If ContainsAny(pgon) Then Return True
		If Intersects(pgon) Then Return True
		If pgon.ContainsAny(Me) Then Return True
		If pgon.Intersects(Me) Then Return True
		Return False
	End Function
	Public Function AreaIntersects(ext As Extent) As Boolean
		Return AreaIntersects(ext.ToPolygon)
	End Function
	Public Function AreaIntersectsBuffered(pgon As Polygon, buffer As Double) As Boolean
		If ContainsAny(pgon, buffer) Then Return True
		If Intersects(pgon, buffer) Then Return True
		If pgon.ContainsAny(Me, buffer) Then Return True
		If pgon.Intersects(Me, buffer) Then Return True
		Return False
	End Function
	Public Function ContainsOrIntersects(pline As Polyline) As Boolean
		' The bounding-box test is only a fast reject.
		If Not GetExtent.MBROverlaps(pline) Then Return False
		If ContainsAny(pline) OrElse Intersects(pline) Then Return True
		Return False
	End Function

#End Region

#Region "Polyline Connections"

	''' <summary>
	''' Clips the polyline to within the perimeter, until the polygon perimeter is exited.
	''' </summary>
	''' <param name="pline">The line to clip.</param>
	''' <returns>The pieces of the line that lie within the perimeter, or Nothing if the line is invalid or lies completely outside.</returns>
	Public Function ClipPolyline(pline As Polyline) As List(Of Polyline)
		If Not Polyline.IsValidPolyline(pline) Then
			Return Nothing
		End If

		Dim ptints = GetLineIntersectionMulti(CType(pline, Polyline), Nothing)
		' With no crossings the line is wholly inside or wholly outside, and its first point
		' decides which.
		If ptints.IsNullOrEmpty Then
			'Check if the line is completely within the perimeter
			If Contains(pline.FirstPointM) Then
				Return {pline.Clone}.ToList
			End If
			Return Nothing 'Either outside completely or bad perim.
		End If
		Dim results As New List(Of Polyline)
		'Create line segments in and out
		ptints = (From ptint In ptints Order By ptint.BSegmentIndex Ascending, ptint.BFraction Ascending).ToList
		Dim exited = If(Contains(pline.FirstPointM), False, True)

		'Add a dummy intersection at the end of the polyline and make ptmex[-1] = last point on pline
		Dim popPrev = pline.FirstPointOnPolyline
		' The extra pass uses the line's last point as the end of a final piece that is still
		' inside.
		For i As Int32 = 0 To ptints.Count
			Dim pop As PointOnPolyline
			If i = ptints.Count Then
				pop = pline.LastPointOnPolyline
			Else
				pop = ptints(i).BPointOnPolyline
			End If
			If exited Then
				popPrev = pop
				exited = False
			Else
				Dim ptms As New PointMs
				ptms.Add(popPrev.PointM)
				Dim firstIdx = popPrev.SegmentIndex + 1
				' A crossing that lies on a vertex, within 0.0001 of a segment end, has that
				' vertex skipped so it is not added twice.
				If popPrev.Fraction > 0.9999 Then firstIdx += 1
				Dim lastIdx = pop.SegmentIndex
				If pop.Fraction < 0.0001 Then lastIdx -= 1
				For j As Int32 = firstIdx To lastIdx
					ptms.Add(pline.PointM(j))
				Next
				ptms.Add(pop.PointM)
				results.Add(New Polyline(ptms))
				exited = True
			End If
		Next
		Return results
	End Function
	''' <summary>
	''' Finds the first and last entry and exit points into the polygon.  To be valid, both pline and polygon rings must be closed.
	''' </summary>
	''' <returns>May be null or empty, otherwise each item is contains both the entry and exit points</returns>
	Public Function EntryExitPoints(pline As Polyline) As List(Of Tuple(Of PointOnPolyline, PointOnPolyline))
		Dim ptints = pline.GetLineIntersectionMulti(Me, Nothing)
		Dim popIn As List(Of PointOnPolyline) = (From pointIntersect In ptints Select pointIntersect.APointOnPolyline).ToList
		Dim firstPtM = pline.FirstPointM
		Dim lastPtM = pline.LastPointM
		' An inside end point that is not already a crossing is added so that entries and exits
		' pair up.
		If (From pop In popIn Where pop.PointM.EqualXY(firstPtM)).Count <> 1 Then
			If Contains(firstPtM) Then
				popIn.Insert(0, pline.FirstPointOnPolyline)
			End If
		End If
		If (From pop In popIn Where pop.PointM.EqualXY(lastPtM)).Count <> 1 Then
			If Contains(lastPtM) Then
				popIn.Add(pline.LastPointOnPolyline)
			End If
		End If
		popIn = (From pop In popIn Order By pop.SegmentIndex, pop.Fraction).ToList
		Dim results As New List(Of Tuple(Of PointOnPolyline, PointOnPolyline))
		' Points are paired in order; an odd point left at the end is dropped.
		For i As Int32 = 0 To popIn.Count - 2 Step 2
			Dim eentryPoint = popIn(i)
			Dim exitPoint = popIn(i + 1)
			Dim entryExit = New Tuple(Of PointOnPolyline, PointOnPolyline)(eentryPoint, exitPoint)
			results.Add(entryExit)
		Next
		Return results
	End Function
	''' <summary>
	''' Find all of the subsegments of the polyline that lie completely within the polygon.  
	''' Returns list of Tuples that begin and end in cumulative distance from the start of the polyline.
	''' </summary>
	''' <param name="polyline">The subject of the query.</param>
	''' <returns>Array of Tuples describing subsegments that lie within the polygon.  May return an empty instance but not nothing.</returns>
	Public Function GetContainedSubsegments(polyline As Polyline, ByRef segmentSpatialIdx As SpatialIndex(Of Integer)) As List(Of Tuple(Of Double, Double))

		Dim result As New List(Of Tuple(Of Double, Double))
		If Not GetExtent.MBROverlaps(polyline) Then Return result
		If Not Polyline.IsValidPolyline(polyline) Then Return result
		If polyline.PartsCount <> 1 Then Throw New NotImplementedException

		' The index is passed back through ByRef so repeated calls on this polygon can reuse it.
		If segmentSpatialIdx Is Nothing Then segmentSpatialIdx = GenerateSegmentSpatialIndex()

		Dim ptints = GetLineIntersectionMulti(polyline, segmentSpatialIdx)
		ptints = (From ptint In ptints Order By polyline.DistanceAlong(ptint.BPointOnPolyline)).ToList

		'Verify that the polyline's first point is not within a small distance of the perimeter (side stepping precision problems).
		Dim willStartInside As Boolean = True
		Dim startSM As SegmentM = polyline.Segment(0)
		Dim startPt = startSM.A
		Dim tol As Double = 0.00001
		' A start point within tol of the perimeter makes containment ambiguous, so it is moved
		' tol along the first segment. A crossing within tol of the start is the same boundary
		' touch and is dropped.
		If PointCloseToPerimeter(startPt, tol, segmentSpatialIdx) Then
			startPt = startSM.PointAtDistance(tol)
			If ptints.Count > 0 Then
				Dim firstPtInt = ptints.First
				If firstPtInt.BSegmentIndex = 0 AndAlso firstPtInt.BFraction * startSM.Length < tol Then ptints.RemoveAt(0)
			End If
		End If
		If Contains(startPt) Then
			If ptints.Count = 0 Then
				result.Add(New Tuple(Of Double, Double)(0, polyline.Length))
				Return result
			Else
				willStartInside = True
			End If
		Else
			If ptints.Count = 0 Then Return result
			willStartInside = False
		End If

		Dim cumSegLengths = polyline.CumulativeSegmentLengths()
		Dim locationThreshold As Double = 0
		For i As Int32 = 0 To ptints.Count - 1
			Dim ptint = ptints(i)
			Dim segIdx As Int32 = ptint.BPointOnPolyline.SegmentIndex
			Dim segFrac As Double = ptint.BFraction
			' Distance along the line is the length of the earlier segments plus the fraction of
			' this one. Example: cumulative lengths [10, 25] and a crossing at fraction 0.4 of
			' segment 1, which is 15 long, give 10 + 6 = 16.
			Dim locationDist As Double = polyline.Segment(segIdx).Length * segFrac
			If segIdx <> 0 Then locationDist += cumSegLengths(segIdx - 1)
			If willStartInside Then
				' Pieces of zero length are not reported.
				If locationThreshold <> locationDist Then
					result.Add(New Tuple(Of Double, Double)(locationThreshold, locationDist))
				End If
				willStartInside = False
			Else
				locationThreshold = locationDist
				willStartInside = True
			End If
		Next
		'This would only occur if the exterior polyline doesn't close.
		If willStartInside AndAlso locationThreshold <> polyline.Length Then
			result.Add(New Tuple(Of Double, Double)(locationThreshold, polyline.Length))
		End If
		Return result
	End Function
	''' <summary>
	''' Find all of the subsegments of the polyline that lie completely within the polygon.  
	''' Returns list of Tuples that begin and end in cumulative distance from the start of the polyline.
	''' </summary>
	''' <param name="polyline">The subject of the query.</param>
	''' <returns>Array of Tuples describing subsegments that lie within the polygon.</returns>
	Public Function GetContainedSubsegments(polyline As Polyline) As List(Of Tuple(Of Double, Double)) Implements IAreaGeometry.GetContainedSubsegments
		Return GetContainedSubsegments(polyline, Nothing)
	End Function


#Region "Near Segment"


	Public Function GeneratePartSpatialIndex() As DistinctSpatialIndex
		'Given to points in pointM, return a list of pointM that are in that cell range.
		Dim result As New DistinctSpatialIndex(Me, PartsCount, 4096)
		For p As Int32 = 0 To PartsCount - 1
			Dim countInPart = PointCountInPart(p)
			If countInPart = 0 Then Continue For
			Dim parts As New List(Of Point2Double)(countInPart)
			For i As Int32 = PartStartIndex(p) To PartEndIndex(p)
				parts.Add(New Point2Double(_pointM(i)))
			Next
			Dim pgextent As New Extent(parts)
			result.Add(pgextent, p)
		Next
		Return result
	End Function
	Private _partSpIndex As DistinctSpatialIndex = Nothing
	Public Function GetPartSpatialIndex() As DistinctSpatialIndex
		' Cached until PointDataChanged clears it.
		If _partSpIndex IsNot Nothing Then Return _partSpIndex
		_partSpIndex = GeneratePartSpatialIndex()
		Return _partSpIndex
	End Function

	Public Function PointCloseToPerimeter(point As PointM, nearDistance As Double) As Boolean
		For i As Int32 = 0 To SegmentCount - 1
			Dim sm As SegmentM = Segment(i)
			If sm.DistanceToPoint(point) < nearDistance Then Return True
		Next
		Return False
	End Function
	Public Function PointCloseToPerimeter(point As PointM, nearDistance As Double, segmentSpatialIndex As SpatialIndex(Of Int32)) As Boolean
		If segmentSpatialIndex Is Nothing Then segmentSpatialIndex = GenerateSegmentSpatialIndex()
		' Only index cells within nearDistance of the point are searched; returning on the first
		' hit makes repeats of a segment across cells harmless.
		Dim mapRange = segmentSpatialIndex.Raster.RowColRange(point, nearDistance, True)
		For r As Int32 = mapRange.MinRow To mapRange.MaxRow
			For c As Int32 = mapRange.MinCol To mapRange.MaxCol
				Dim segList = segmentSpatialIndex(r, c)
				If segList IsNot Nothing Then
					For Each segidx In segList
						Dim sm As SegmentM = Segment(segidx)
						If sm.DistanceToPoint(point) < nearDistance Then Return True
					Next
				End If
			Next
		Next
		Return False
	End Function

#End Region

#Region "Travel Directions"

	''' <summary>
	''' Given three points on the polygon outline, and an assumption that the items are orders as: 
	''' StartPoint -> MidPoint -> EndPoint, determine the travel direction using the shortest arc.
	''' </summary>
	''' <param name="startPoP">first point on the polygon perimeter.</param>
	''' <param name="midPoP">midpoint on the polygon perimeter.</param>
	''' <param name="endPoP">An point after midpoint, and before a full traversal of the polygon.</param>
	''' <returns>-1 for clockwise, 1 for counter clockwise</returns>
	Public Function GetTravelDirection(startPoP As PointOnPolyline, midPoP As PointOnPolyline, endPoP As PointOnPolyline) As Int32
		'GIS coordinate systems have order of north = y positive, east = x positive.  CW traversal
		If IsPointBetweenCCW(startPoP, midPoP, endPoP) Then Return 1
		Return -1
	End Function
	''' <summary>
	''' Given two points, finds the shortest path from one to the other, and returns the travel direction.
	''' </summary>
	''' <param name="startPoP">The beginning point.</param>
	''' <param name="endPoP">the ending point.</param>
	''' <returns>-1 for clockwise, 1 for counter clockwise.</returns>
	Public Function GetTravelDirectionShortestArc(startPoP As PointOnPolyline, endPoP As PointOnPolyline) As Int32
		Dim distBegin = DistanceAlong(startPoP)
		Dim distCW = DistanceAlong(endPoP) - distBegin
		' Forward distance wraps around the perimeter. Example: Length 100, start at 90 and end at
		' 10 gives -80 + 100 = 20, which is within half the length.
		If distCW < 0 Then distCW += [Length]
		If distCW <= 0.5 * [Length] Then
			'Clockwise shorter
			Return 1
		Else
			Return -1
		End If
	End Function

	''' <summary>
	''' Determines whether the mid point is traversed when going from start to end in the CCW direction.
	''' Starting point is inclusive, ending point is exclusive.
	''' </summary>
	''' <param name="startPoP">The point at which traversal begins.</param>
	''' <param name="midPoP">The point in question, which may lie between, equal, or exclusive of the start and end points.</param>
	''' <param name="endPoP">The point at which traversal ends.</param>
	''' <returns>True if the traversal start->mid->end is counter clockwise.</returns>
	Public Function IsPointBetweenCCW(startPoP As PointOnPolyline, midPoP As PointOnPolyline, endPoP As PointOnPolyline) As Boolean
		If startPoP.SegmentIndex = endPoP.SegmentIndex Then
			' Equal start and end mean a full loop, so only a mid point equal to the start counts
			' as between.
			If startPoP.Fraction = endPoP.Fraction Then
				'Means that there is a complete traversal, to that either mid is begin and thus inclusive, or within and thus exclusive
				If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso midPoP.Fraction = startPoP.Fraction Then
					Return True
				Else
					Return False
				End If
			ElseIf startPoP.Fraction < endPoP.Fraction Then
				'Traversal within segment is CCW.  If mid is within, it is exclusive to the end, but inclusive to the start, thus whether it is between.
				If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso midPoP.Fraction > startPoP.Fraction AndAlso midPoP.Fraction < endPoP.Fraction Then
					Return True
				Else
					Return False
				End If
			Else
				'Means that we have a CW direction and to be true, the mid point must lie outside the bounds.
				If midPoP.SegmentIndex = startPoP.SegmentIndex AndAlso midPoP.Fraction > endPoP.Fraction AndAlso midPoP.Fraction < startPoP.Fraction Then
					Return False
				Else
					Return True
				End If
			End If
		Else
			' Walks segments forward from the start's segment and wraps at SegmentCount. Reaching
			' mid's segment first means between; reaching end's segment first means not.
			Dim i As Int32 = startPoP.SegmentIndex
			Do
				If i = SegmentCount Then i = 0
				If i = midPoP.SegmentIndex Then
					'Begins in the closed set, ends in the open set.
					If midPoP.SegmentIndex = startPoP.SegmentIndex Then
						If midPoP.Fraction > startPoP.Fraction Then Return True
						Return False
					ElseIf midPoP.SegmentIndex = endPoP.SegmentIndex Then
						If midPoP.Fraction < endPoP.Fraction Then Return True
						Return False
					Else
						Return True
					End If
				ElseIf i = endPoP.SegmentIndex Then
					'Ends on open point, means it is NOT between.
					Return False
				End If
				i += 1
			Loop
		End If
	End Function
#End Region

	''' <summary>
	''' Given an integer raster, with geo-location, marks any cell that intersects the polygon as true.  Returns true if at least one cell was marked.
	''' </summary>
	''' <param name="raster">A rmjRaster instance.  While rmjRasterUInt32 would work best, the function does mark the cells as true.</param>
	''' <param name="mask">A Boolean array that is dimensioned to the same size as the raster.</param>
	''' <returns>True if any cells are marked.</returns>
	Public Function Rasterize(raster As RasterM, mask() As Boolean) As Boolean
		Dim markAnyCell As Boolean = False
		' The lambda sets markAnyCell, so the result is true only when at least one cell was
		' visited.
		Dim actionMarkCellTrue As Action(Of Int32) = Sub(n As Int32)
														 mask(n) = True
														 markAnyCell = True
													 End Sub
		' Nothing is marked when the raster does not overlap the polygon.
		If raster.Overlaps(Me) Then
			Dim comp = New RasterizePolygon(raster)
			comp.ComputeCells(Me, actionMarkCellTrue)
		End If
		Return markAnyCell
	End Function

	''' <summary>
	''' Given an integer raster, with a geo-location, marks any cell that intersects the polygon as the setValue.  Returns true if at least one cell was marked.
	''' </summary>
	''' <typeparam name="T">Any numeric datatype.</typeparam>
	''' <param name="raster">A raster instance.</param>
	''' <param name="mask">An array that is dimensioned to the same size as the raster.</param>
	''' <returns>True if any cells are marked.</returns>
	Public Function RasterizeOnto(Of T As Structure)(raster As RasterM, mask() As T, setValue As T) As Boolean
		Dim markAnyCell As Boolean = False
		Dim actionMarkCellvalue As Action(Of Int32) = Sub(n As Int32)
														  mask(n) = setValue
														  markAnyCell = True
													  End Sub
		If raster.Overlaps(Me) Then
			Dim comp = New RasterizePolygon(raster)
			comp.ComputeCells(Me, actionMarkCellvalue)
		End If
		Return markAnyCell
	End Function

	Public Function PartArea(partIndex As Int32) As Double
		'Because we have a guarantee that the end point equals the start point, we can iterate from 1 thru n-1
		'because the "first" point is used by both ends.
		Dim sm As SegmentM
		' Same trapezoid sum as Area, restricted to one ring and using the whole polygon's MinY as
		' the reference height.
		If Double.IsNaN(_partArea(partIndex)) Then
			_partArea(partIndex) = 0
			For i As Int32 = PartStartIndex(partIndex) + 1 To PartEndIndex(partIndex)
				sm.A = PointM(i - 1)
				sm.B = PointM(i)
				Dim segLength As Double = sm.DeltaX
				Dim avgHeight As Double = (sm.A.Y - MinY) + (sm.B.Y - MinY)
				_partArea(partIndex) += 0.5 * avgHeight * segLength
			Next
		End If
		Return _partArea(partIndex)
	End Function
	Public Function PartPoints(partIndex As Int32) As PointMs
		Dim pms As New PointMs
		For i As Int32 = PartStartIndex(partIndex) To PartEndIndex(partIndex)
			pms.Add(PointM(i))
		Next
		Return pms
	End Function

	''' <summary>
	''' Ring role is read only from the sign of its area, so it depends on the winding of each ring.
	''' </summary>
	Public Function PartIsInterior(partIndex As Int32) As Boolean
		Return PartArea(partIndex) < 0
	End Function
	Public Function PartIsExterior(partIndex As Int32) As Boolean
		Return PartArea(partIndex) > 0
	End Function

	Public Shared Function MergeToMultipartPolygon(polygons As IList(Of Polygon)) As Polygon
		' Null and empty polygons are dropped; Nothing is returned when none remain.
		polygons = (From pg In polygons Where pg IsNot Nothing AndAlso pg.Count > 0).ToList
		If polygons.Count = 0 Then Return Nothing
		Dim psum = (From pg In polygons Select pg.PartsCount).Sum
		Dim pms As New PointMs
		Dim partIdxs(psum - 1) As Int32
		Dim partIdx As Int32 = 0
		For i As Int32 = 0 To polygons.Count - 1
			Dim pg = polygons(i)
			For p As Int32 = 0 To pg.PartsCount - 1
				' Each part's start is its offset in the merged list; ring winding is kept as it
				' is.
				partIdxs(partIdx) = pms.Count
				pg.CopyTo(pms, p)
				partIdx += 1
			Next
		Next
		Return New Polygon(pms, partIdxs)
	End Function
	Public Function ExplodeMultipartPolygon(Optional forcePositiveArea As Boolean = False) As List(Of Polygon)
		Dim results As New List(Of Polygon)
		If PartsCount = 1 Then
			' Reversing flips the winding and so the sign of Area.
			If forcePositiveArea AndAlso Area < 0 Then
				results.Add(Reverse)
			Else
				results.Add(EnsureImmutable)
			End If
			Return results
		End If
		For p As Int32 = 0 To PartsCount - 1
			Dim pg = GetPartAsPolygon(p)
			If forcePositiveArea AndAlso pg.Area < 0 Then pg = pg.Reverse
			results.Add(pg)
		Next
		Return results
	End Function
	Public Function GetPartPoints(partIdx As Int32) As PointMs
		Dim strIdx = PartStartIndex(partIdx)
		Dim endIdx = PartEndIndex(partIdx)
		Dim pms As New PointMs
		' The closing repeat is left out; the Polygon constructor adds it back. PartPoints
		' includes it.
		For i As Int32 = strIdx To endIdx - 1
			pms.Add(PointM(i))
		Next
		Return pms
	End Function
	Public Function GetPartAsPolygon(partIdx As Int32) As Polygon
		Dim pms = GetPartPoints(partIdx)
		Return New Polygon(pms)
	End Function

	Public Function ExplodeMultipartPolygonMaintainHoles() As List(Of Polygon)
		'Explodes a multipart polygon into one that maintains holes.
		Dim results As New List(Of Polygon)
		If PartsCount = 1 Then
			results.Add(EnsureImmutable)
			Return results
		End If
		Dim areas As New List(Of Tuple(Of Int32, Double))(PartsCount)
		For p As Int32 = 0 To PartsCount - 1
			Dim partAreaValue As Double = PartArea(p)
			areas.Add(New Tuple(Of Int32, Double)(p, partAreaValue))
		Next
		areas = (From kvp In areas Order By kvp.Item2 Descending).ToList
		Dim indexUsed(PartsCount - 1) As Boolean
		' Parts are visited in descending signed-area order. Each unused part collects every later
		' unused part it contains as extra rings of one output polygon.
		For i As Int32 = 0 To areas.Count - 1
			Dim polyIdx = areas(i).Item1
			If indexUsed(polyIdx) Then Continue For
			'This is a new polygon, not yet marked
			Dim pms = PartPoints(polyIdx)
			Dim partIdxs As New List(Of Int32)
			partIdxs.Add(0)

			Dim pg = GetPartAsPolygon(polyIdx)
			For iinner As Int32 = i + 1 To areas.Count - 1
				Dim polyInnerIdx = areas(iinner).Item1
				If indexUsed(polyInnerIdx) Then Continue For
				Dim pmsInner = PartPoints(polyInnerIdx)
				Dim pginner As New Polygon(pmsInner)
				If pg.Contains(pginner) Then
					partIdxs.Add(pms.Count)
					pms.AddRange(pmsInner)
					indexUsed(polyInnerIdx) = True
				End If
			Next
			results.Add(New Polygon(pms, partIdxs.ToArray))
			indexUsed(polyIdx) = True
		Next
		Return results
	End Function

	Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
		Return Centroid()
	End Function

	Public Function Reverse() As Polygon
		Dim pms As New PointMs
		pms.Capacity = Count
		Dim partIdxs(PartsCount - 1) As Int32
		For p As Int32 = 0 To PartsCount - 1
			partIdxs(p) = pms.Count
			For i As Int32 = PartEndIndex(p) To PartStartIndex(p) Step -1
				pms.Add(PointM(i))
			Next
		Next
		Return New Polygon(pms, partIdxs)
	End Function
	''' <summary>
	''' Rotates the polygon about an axis.
	''' </summary>
	''' <param name="angleRotationDegrees">Degrees of rotation.</param>
	''' <param name="centerPt">Optional center point.  If not defined, the center of the extenty will be used.</param>
	''' <returns>A new rotated polygon shape.</returns>
	''' <remarks>The rotation is measured from the positive X axis.</remarks>
	Public Function Rotate(angleRotationDegrees As Double, Optional centerPt As PointM = Nothing) As Polygon
		' When no center is given, the center of the extent is used.
		If centerPt.Equals(Nothing) Then centerPt = GetExtent.CenterPointM
		Dim pms As PointMs = AffineFeature.RotatePointsAroundCenterPoint(CopyPoints, centerPt, angleRotationDegrees)
		Return New Polygon(pms)
	End Function

#End Region

#Region "Filtering"
	Public Function FilterXY(tolerance As Double) As Polygon
		If PartsCount = 1 Then
			Dim pms As New PointMs
			CopyTo(pms)
			pms.FilterXY(tolerance)
			Return New Polygon(pms)
		End If
		Dim partMs As New List(Of PointMs)
		For i As Int32 = 0 To PartsCount - 1
			Dim pms As PointMs = PartPoints(i)
			pms.FilterXY(tolerance)
			' Rings left with 2 or fewer points after filtering are dropped.
			If pms.Count > 2 Then partMs.Add(pms)
		Next
		Dim pmsFinal As PointMs = Nothing
		Dim psfinal As IList(Of Int32) = Nothing
		MergePointMs(partMs, pmsFinal, psfinal)
		Return New Polygon(pmsFinal, psfinal)
	End Function
	Public Function FilterXYIterative(iterationCount As Int32, targetPointCount As Int32) As Polygon
		Dim pms As New PointMs
		CopyTo(pms)
		If PointMCount <= targetPointCount Then Return New Polygon(pms)
		' Starts at tolerance 1 and halves or doubles it up to 100 times to bracket the target,
		' then bisects iterationCount times. Example: target 50, tolerance 1 gives 80 points and 2
		' gives 40, so the first midpoint is 1.5.
		Dim startTolerance As Double = 1.0#
		Dim greaterTolerance As Double
		Dim lesserTolerance As Double
		Dim lesserFiltereedPoly As Polygon = Nothing
		Dim filteredPoly = FilterXY(startTolerance)
		If filteredPoly.PointMCount = targetPointCount Then Return filteredPoly
		If filteredPoly.PointMCount < targetPointCount Then
			'The poly is smaller than desired, try reducing the tolerance until we are larger, or equal.
			greaterTolerance = startTolerance
			lesserFiltereedPoly = filteredPoly
			Dim tryTolerance As Double = startTolerance
			Dim i As Int32
			For i = 0 To 99
				tryTolerance /= 2
				Dim filteredPolyTry = FilterXY(tryTolerance)
				If filteredPolyTry.PointMCount = targetPointCount Then Return filteredPolyTry
				If filteredPolyTry.PointMCount < targetPointCount Then
					greaterTolerance = tryTolerance
					lesserFiltereedPoly = filteredPolyTry
				Else
					'We pass here, we're done, we have a lower and upper bound adjacent to the target value
					lesserTolerance = tryTolerance
					Exit For
				End If
			Next
			' When no bracket is found, an unfiltered copy is returned.
			If i = 100 Then
				Return New Polygon(pms)
			End If
		Else
			'The poly is larger than desired, try increasing the tolerance until we are smaller or equal.
			lesserTolerance = startTolerance
			Dim tryTolerance As Double = startTolerance
			Dim i As Int32
			For i = 0 To 99
				tryTolerance *= 2
				Dim filteredPolyTry = FilterXY(tryTolerance)
				If filteredPolyTry.PointMCount = targetPointCount Then Return filteredPolyTry
				If filteredPolyTry.PointMCount > targetPointCount Then
					lesserTolerance = tryTolerance
				Else
					'We pass here, we're done, we have a lower and upper bound adjacent to the target value
					greaterTolerance = tryTolerance
					lesserFiltereedPoly = filteredPolyTry
					Exit For
				End If
			Next
			If i = 100 Then
				Return New Polygon(pms)
			End If
		End If

		For i As Int32 = 0 To iterationCount - 1
			'Get the mid point between the larger and smaller values.
			Dim midPoint As Double = (lesserTolerance + greaterTolerance) / 2
			Dim filteredPolyMid = FilterXY(midPoint)
			If filteredPolyMid.PointMCount = targetPointCount Then Return filteredPolyMid
			If filteredPolyMid.PointMCount > targetPointCount Then
				lesserTolerance = midPoint
			Else
				lesserFiltereedPoly = filteredPolyMid
				greaterTolerance = midPoint
			End If
		Next
		' The result is from the bracket side at or below the target point count.
		Return lesserFiltereedPoly
	End Function
	''' <summary>
	''' Reduces a polygon by removing the smallest areas first, until either 3 points remain
	''' </summary>
	''' <param name="maxPoints">Maximum number of points in result</param>
	''' <returns>A new polygon with points removed</returns>
	Public Function FilterByArea(maxPoints As Int32, Optional usePseudoPQueue As Boolean = True, Optional pQueueSize As Int32 = 1000) As Polygon
		' A closed ring needs at least 3 points here, so smaller requests are raised to 3.
		If maxPoints < 3 Then maxPoints = 3
		Dim pms As New PointMs(maxPoints)
		CopyTo(pms)
		If usePseudoPQueue Then
			Dim pq As New PseudoPriorityQueue(Nothing, pQueueSize)
			For i As Int32 = 0 To pms.PointMCount - 1
				Dim ptArea As Double = GetArea(i, pms)
				pq.TryAdd(i, ptArea)
			Next
			While pms.Count > maxPoints
				'Find and remove least area.
				Dim idx = pq.TakeMin()
				' The queue emptied because of its size cap, so all remaining points are scored
				' again.
				If idx = -1 Then
					'Rare, put all points into the queue again.
					pq.Regenerate()
					For i As Int32 = 0 To pms.PointMCount - 1
						Dim ptArea As Double = GetArea(i, pms)
						pq.TryAdd(i, ptArea)
					Next
					idx = pq.TakeMin()
				End If
				pms.RemoveAt(idx)
				'If necessary, reevaulate the updated points, but only if they are already in the 
				pq.NotifyValueChanged(idx - 1, GetArea(idx - 1, pms))
				pq.NotifyValueChanged(idx, GetArea(idx, pms))
			End While
		Else
			Dim areas As New List(Of Double)
			For i As Int32 = 0 To PointMCount - 1
				Dim ptArea As Double = GetArea(i, pms)
				areas.Add(ptArea)
			Next
			While pms.Count > maxPoints
				'Find and remove least area
				Dim idx As Int32 = 0
				For i As Int32 = 1 To pms.Count - 1
					If areas(i) < areas(idx) Then idx = i
				Next
				pms.RemoveAt(idx)
				areas.RemoveAt(idx)
				If areas(idx - 1) < Double.MaxValue Then areas(idx - 1) = GetArea(idx - 1, pms)
				If areas(idx) < Double.MaxValue Then areas(idx) = GetArea(idx, pms)
			End While
		End If
		Return New Polygon(pms)
	End Function
	Private Function GetArea(i As Int32, pms As PointMs) As Double
		' The first and last points score Double.MaxValue, so they are never removed and the
		' closing point stays equal to the first.
		If i = 0 OrElse i = pms.Count - 1 Then Return Double.MaxValue
		' Area of the triangle formed by a point and its two neighbours. Example: (0,0), (2,0),
		' (0,2) gives |0 + 0 + 0 - (0 + 4 + 0)| / 2 = 2.
		Return Math.Abs(pms(i - 1).Y * pms(i).X + pms(i).Y * pms(i + 1).X + pms(i + 1).Y * pms(i - 1).X _
			- (pms(i - 1).X * pms(i).Y + pms(i).X * pms(i + 1).Y + pms(i + 1).X * pms(i - 1).Y)) / 2
	End Function
	''' <summary>
	''' A fixed-size sorted array of (original index, value) pairs that keeps only the smallest
	''' values; items sliced off by the size limit are recovered by regenerating from the current
	''' points.
	''' </summary>
	Public Class PseudoPriorityQueue
		Public LastValidIndex As Int32 = -1
		''' <summary>
		''' An array of original indexes that correspond to the value array.
		''' </summary>
		Public Indexes() As Int32
		''' <summary>
		''' An array of values in ascending order.
		''' </summary>
		Public Values() As Double

		''' <summary>
		''' Creates an array of values in a non-decreasing order.
		''' </summary>
		''' <param name="sz">clipped to a minimum of 16</param>
		Public Sub New(Optional data As IList(Of Double) = Nothing, Optional sz As Int32 = 100)
			If sz < 16 Then sz = 16
			ReDim Indexes(sz - 1)
			ReDim Values(sz - 1)
			Regenerate(data)

		End Sub

		Public Sub Regenerate(Optional data As IList(Of Double) = Nothing)
			LastValidIndex = -1
			For i As Int32 = 0 To Indexes.Length - 1
				Indexes(i) = -1
				Values(i) = Double.MaxValue
			Next
			If data Is Nothing Then Return
			For i As Int32 = 0 To data.Count - 1
				Me.TryAdd(i, data(i))
			Next
		End Sub

		''' <summary>
		''' Inserts or ignores data into the queue in ascending order.
		''' </summary>
		''' <param name="idx">An original index to add.</param>
		''' <param name="value">The value corresponding to the orginal index.</param>
		Public Sub TryAdd(idx As Int32, value As Double)
			If LastValidIndex = -1 Then
				Indexes(0) = idx
				Values(0) = value
				LastValidIndex = 0
				Return
			End If
			' A value at or above the current largest is appended only while there is room; in a full
			' queue it is dropped, and the point comes back only through Regenerate.
			If value >= Values(LastValidIndex) Then
				If LastValidIndex <> Values.Count - 1 Then
					LastValidIndex += 1
					Indexes(LastValidIndex) = idx
					Values(LastValidIndex) = value
				End If
				Return
			End If
			Dim innerLoop As Action(Of Int32, Int32) = Sub(start As Int32, last As Int32)
														   For i As Int32 = start To last
															   Dim testValue = Values(i)
															   If value < testValue Then
																   Me.InsertAndPushBack(i, idx, value)
																   Exit Sub
															   End If
														   Next
													   End Sub
			'Value is within range of values
			If LastValidIndex < 8 Then
				'Do it the slow way, just check values one at a time
				innerLoop(0, LastValidIndex)
				Return
			End If
			'Get the inner most pillar, the one in the center.
			Dim curPillar As Int32 = LastValidIndex \ 2
			Dim subPillars As Int32 = curPillar \ 2
			Do
				If curPillar <= 0 OrElse subPillars <= 4 Then
					If curPillar < 0 Then curPillar = 0
					Dim len = 2 * subPillars + 1
					Dim startIdx = curPillar - len
					If startIdx < 0 Then startIdx = 0
					Dim endIdx = curPillar + len
					If endIdx > LastValidIndex Then endIdx = LastValidIndex
					innerLoop(startIdx, endIdx)
					Return
				End If
				Dim pillarValue = Values(curPillar)
				If value = pillarValue Then
					'Just stick it right here.  We are at an obvious middle.
					Me.InsertAndPushBack(curPillar, idx, value)
					Return
				End If
				If value < pillarValue Then
					'Try the cell one lower
					Dim lowerValue = Values(curPillar - 1)
					If value >= lowerValue Then
						Me.InsertAndPushBack(curPillar, idx, value)
						Return
					End If
					curPillar -= subPillars
					subPillars \= 2
				Else
					'always try to skip the next value 
					curPillar += subPillars
					subPillars \= 2
				End If
			Loop
		End Sub
		''' <summary>
		''' Gets the index of the smallest value in the queue.
		''' </summary>
		''' <returns>Returns -1 if there are no items in the queue.</returns>
		Public Function TakeMin() As Int32
			If LastValidIndex = -1 Then
				Return -1
			End If
			' Values are kept ascending, so slot 0 always holds the smallest kept value.
			Dim result As Int32 = Indexes(0)
			For i As Int32 = 1 To LastValidIndex
				Dim origIdx As Int32 = Indexes(i)
				' The caller removes the returned point from its list right after this, so every
				' stored index above it is shifted down by one here to stay aligned with that
				' list.
				If origIdx > result Then origIdx -= 1
				Indexes(i - 1) = origIdx
				Values(i - 1) = Values(i)
			Next
			LastValidIndex -= 1
			Return result
		End Function
		''' <summary>
		''' Call this when the idx's value changes.  
		''' </summary>
		''' <param name="idx">Original index in question.</param>
		''' <param name="newValue">If the new value is less than that of the last value in the queue, and it is not in the queue, it will be added.</param>
		Public Sub NotifyValueChanged(idx As Int32, newValue As Double)
			Dim hasIt As Boolean = False
			For i As Int32 = 0 To LastValidIndex
				If Indexes(i) = idx Then
					RemoveAndPull(i)
					hasIt = True
					Exit For
				End If
			Next
			' An index that was not already in the queue is not added back, so the queue can empty
			' before enough points are removed; FilterByArea then regenerates it.
			If hasIt AndAlso LastValidIndex > 0 Then
				Dim lastValue = Values(LastValidIndex)
				If newValue < lastValue Then
					TryAdd(idx, newValue)
				End If
			End If

		End Sub
		Private Sub RemoveAndPull(localIdx As Int32)
			For i As Int32 = localIdx + 1 To LastValidIndex
				Indexes(i - 1) = Indexes(i)
				Values(i - 1) = Values(i)
			Next
			LastValidIndex -= 1
		End Sub
		Private Sub InsertAndPushBack(localIdx As Int32, pushIdx As Int32, value As Double)
			Dim pushOrig As Int32 = pushIdx
			Dim pushValue As Double = value
			For i As Int32 = localIdx To LastValidIndex + 1
				' When the buffer is full the largest entry falls off the end and the count is not
				' raised, so the queue keeps only the smallest pQueueSize values.
				If i >= Indexes.Length Then Return
				Dim oldOrig As Int32 = Indexes(i)
				Dim oldValue As Double = Values(i)
				Indexes(i) = pushOrig
				Values(i) = pushValue
				pushOrig = oldOrig
				pushValue = oldValue
			Next
			LastValidIndex += 1
		End Sub
	End Class

#End Region

#Region "Densify"
	Public Function Densify(maxSegmentLength As Double) As Polygon
		Dim pms As New PointMs
		CopyTo(pms)
		pms.Densify(maxSegmentLength)
		Return New Polygon(pms)
	End Function
#End Region

#Region "Labeling"
	Public Function IsVertexVerticallyBetweenNeighbors(partIndex As Int32, partPointIndex As Int32) As Boolean
		Dim vert As Double = _pointM(partPointIndex).Y
		Dim nextPt As Int32 = GetNextPointOnPart(partIndex, partPointIndex)
		Dim prevPt As Int32 = GetPreviousPointOnPart(partIndex, partPointIndex)
		Dim nextDelta As Double = _pointM(nextPt).Y - vert
		Dim prevDelta As Double = _pointM(prevPt).Y - vert
		If nextDelta = 0 AndAlso prevDelta = 0 Then Return False
		If nextDelta = 0 Then Return prevDelta > 0
		If prevDelta = 0 Then Return nextDelta > 0
		' True when the neighbours lie on opposite sides in Y. With one flat neighbour, the other
		' must lie above.
		Return Math.Sign(nextDelta) <> Math.Sign(prevDelta)
	End Function
	Public Function IsVertexVerticallyBetweenNeighborsPrev(partIndex As Int32, partPointIndex As Int32) As Boolean
		Dim pt As Int32 = partPointIndex
		Dim vert As Double = _pointM(pt).Y
		Do
			' Flat neighbours are skipped in both directions, so the part must have at least one
			' vertex with a different Y or these loops do not end.
			pt = GetNextPointOnPart(partIndex, pt)
		Loop Until _pointM(pt).Y <> vert
		Dim nextPt As Int32 = pt
		pt = partPointIndex
		Do
			pt = GetPreviousPointOnPart(partIndex, pt)
		Loop Until _pointM(pt).Y <> vert
		Dim nextDelta As Double = _pointM(nextPt).Y - vert
		Dim prevDelta As Double = vert - Me.PointM(pt).Y
		Return Math.Sign(nextDelta) = Math.Sign(prevDelta)

	End Function
	Public Function GetNextPointOnPart(partIndex As Int32, pointIndex As Int32) As Int32
		Dim idx As Int32 = pointIndex + 1
		If idx > PartEndIndex(partIndex) Then
			Return PartStartIndex(partIndex) + 1
		End If
		Return idx
	End Function
	Public Function GetPreviousPointOnPart(partIndex As Int32, pointIndex As Int32) As Int32
		Dim idx As Int32 = pointIndex - 1
		If idx < PartStartIndex(partIndex) Then
			' Wraps to the point before the closing repeat, since the last point equals the first.
			Return PartEndIndex(partIndex) - 1
		End If
		Return idx
	End Function
#End Region

#Region "IFeaturePart"

	Public Overrides Function PolylineSubsection(startPoint As PointOnPolyline, endPoint As PointOnPolyline) As Polyline
		Dim pms As New PointMs
		PointsBetweenInclusive(startPoint, endPoint, pms)
		Return New Polyline(pms)
	End Function
	Public Sub PointsBetweenInclusive(startPoint As PointOnPolyline, endPoint As PointOnPolyline, pointMs As PointMs)

		pointMs.Add(startPoint.PointM)
		PointsBetweenExclusive(startPoint, endPoint, pointMs)
		' At fraction 0 the end point is the vertex already added by the exclusive pass, so it is
		' not added again.
		If endPoint.Fraction > 0 Then pointMs.Add(endPoint.PointM)
	End Sub

	Public Sub PointsBetweenExclusive(startPoint As PointOnPolyline, endPoint As PointOnPolyline, pointMs As PointMs)
		Dim spartIdx, spartFrac, epartIdx, epartFrac As Int32
		GetPartialSegmentIndex(startPoint.SegmentIndex, spartIdx, spartFrac)
		GetPartialSegmentIndex(endPoint.SegmentIndex, epartIdx, epartFrac)
		If spartIdx = epartIdx Then
			If startPoint.LessThan(endPoint) Then
				For i As Int32 = PartStartIndex(spartIdx) + spartFrac + 1 To PartStartIndex(spartIdx) + epartFrac
					pointMs.Add(_pointM(i))
				Next
			Else
				' When the start lies after the end, the walk runs to the end of the ring,
				' skipping the closing repeat, and then continues from the ring's first point.
				For i As Int32 = PartStartIndex(spartIdx) + spartFrac + 1 To PartEndIndex(spartIdx) - 1
					pointMs.Add(_pointM(i))
				Next
				For i As Int32 = PartStartIndex(spartIdx) To PartStartIndex(spartIdx) + epartFrac
					pointMs.Add(_pointM(i))
				Next
			End If
		End If
	End Sub
#End Region

#Region "Self Intersection"
	''' <summary>
	''' Iterates through all parts of the polygon looking for self crosses.
	''' </summary>
	''' <returns>True if at least one self-crossing segment intersection was detected, otherwise false.</returns>
	Public Function SelfIntersects() As Boolean
		For p As Int32 = 0 To PartsCount - 1
			If SelfIntersects(p) Then Return True
		Next
		Return False
	End Function

	Public Function SelfIntersects(partIndex As Int32) As Boolean
		'Check for intersections with all segments that do not share a vertex with the current segment.
		Dim segments As New List(Of SegmentM)
		For s As Int32 = 0 To PartSegmentCount(partIndex) - 1
			segments.Add(PartSegment(partIndex, s))
		Next
		For i As Int32 = 0 To segments.Count - 1
			'Do not match up the shared vertex.
			Dim prevOfCurrent As Int32 = i - 1
			Dim nextOfCurrent As Int32 = i + 1
			If prevOfCurrent < 0 Then prevOfCurrent = segments.Count - 1
			If nextOfCurrent > segments.Count - 1 Then nextOfCurrent = 0
			For j As Int32 = 0 To segments.Count - 1
				' Neighbouring segments share a vertex and would always touch, so they are
				' skipped; the wrap makes the last and first segments neighbours.
				If j = prevOfCurrent OrElse j = i OrElse j = nextOfCurrent Then Continue For
				'these guys do not share a vertex, check for an intersection.
				If segments(i).Intersects(segments(j), 0.01) Then Return True
			Next
		Next
		Return False
	End Function
#End Region

#Region "Clipping"

	''' <summary>
	''' Cohen-Sutherland clipping algorithm for line segments
	''' </summary>
	Public Function ClipPolygon(extent As IExtent, startIndex As Int32, endIndex As Int32, ByRef nc As Int32,
						ByRef cx() As Double, ByRef cy() As Double) As Boolean

		Dim xfp As Double, yfp As Double
		Dim tfp As Double, tlp As Double
		Dim t1 As Double, t2 As Double
		nc = 0
		' Each edge adds at most 3 points, so the buffers are sized for 3 per vertex and reused
		' when already large enough.
		Dim cxsize As Int32 = ((endIndex - startIndex) + 1) * 3
		If cx Is Nothing OrElse cx.Count < cxsize Then ReDim cx(cxsize - 1)
		If cy Is Nothing OrElse cy.Count < cxsize Then ReDim cy(cxsize - 1)
		If _pointM.Count <= 2 Then Return False

		For i As Int32 = startIndex To endIndex
			' if i=n then the first point = last point in data
			' else next point
			If i < endIndex Then
				xfp = _pointM(i + 1).X - _pointM(i).X
				yfp = _pointM(i + 1).Y - _pointM(i).Y
			Else
				xfp = _pointM(startIndex).X - _pointM(i).X
				yfp = _pointM(startIndex).Y - _pointM(i).Y
			End If
			' Code for each edge so buildup values can be found 
			Dim leftIfPositive As Double
			Dim rightIfPositive As Double
			If (xfp > 0 Or (xfp = 0 And _pointM(i).X > extent.MaxX)) Then
				leftIfPositive = extent.MinX
				rightIfPositive = extent.MaxX
			Else
				leftIfPositive = extent.MaxX
				rightIfPositive = extent.MinX
			End If
			Dim bottomIfPositive As Double
			Dim topIfPositive As Double
			If (yfp > 0 Or (yfp = 0 And _pointM(i).Y > extent.MaxY)) Then
				bottomIfPositive = extent.MinY
				topIfPositive = extent.MaxY
			Else
				bottomIfPositive = extent.MaxY
				topIfPositive = extent.MinY
			End If
			' t runs from 0 at vertex i to 1 at the next vertex. A zero delta on an axis gives
			' Double.MinValue, so that axis never limits entry.
			If (xfp <> 0) Then
				tlp = (leftIfPositive - _pointM(i).X) / xfp
			Else
				tlp = Double.MinValue
			End If
			If (yfp <> 0) Then
				t1 = (bottomIfPositive - _pointM(i).Y) / yfp
			Else
				t1 = Double.MinValue
			End If
			If (tlp < t1) Then
				tfp = tlp
				t2 = t1
			Else
				tfp = t1
				t2 = tlp
			End If
			If (tfp <= 1) Then
				' Line segment hits any edge - at least partly
				If (tfp > 0) Then
					' Only add start point if line start point not 
					' inside clip area
					ClipPolygonAdd(leftIfPositive, bottomIfPositive, nc, cx, cy)
				End If
				If (t2 <= 1) Then
					Dim trp As Double
					If (xfp <> 0) Then
						trp = (rightIfPositive - _pointM(i).X) / xfp
					Else
						If (extent.MinX <= _pointM(i).X And _pointM(i).X <= extent.MaxX) Then
							trp = Double.MaxValue
						Else
							trp = Double.MinValue
						End If
					End If
					Dim t3 As Double
					If (yfp <> 0) Then
						t3 = (topIfPositive - _pointM(i).Y) / yfp
					Else
						If (extent.MinY <= _pointM(i).Y And _pointM(i).Y <= extent.MaxY) Then
							t3 = Double.MaxValue
						Else
							t3 = Double.MinValue
						End If
					End If
					Dim tmin As Double
					If (trp < t3) Then
						tmin = trp
					Else
						tmin = t3
					End If
					If (t2 > 0 Or tmin > 0) Then
						' line segment present
						If (t2 <= tmin) Then
							' Last point is inside clip area - this is easy
							If (t2 > 0) Then
								' Last point is outside clip area
								' Add calculated intersect of line and edge
								If (tlp > t1) Then
									ClipPolygonAdd(leftIfPositive, _pointM(i).Y + tlp * yfp, nc, cx, cy)
								Else
									ClipPolygonAdd(_pointM(i).X + t1 * xfp, bottomIfPositive, nc, cx, cy)
								End If
							End If
							If (tmin < 1) Then
								' Last point is outside clip area - easy
								If (trp < t3) Then
									ClipPolygonAdd(rightIfPositive, _pointM(i).Y + trp * yfp, nc, cx, cy)
								Else
									ClipPolygonAdd(_pointM(i).X + t3 * xfp, topIfPositive, nc, cx, cy)
								End If
							Else
								'     Original programming did nothing here. ?
								'     The original program in book gave next point
								If (i < endIndex) Then
									ClipPolygonAdd(_pointM(i + 1).X, _pointM(i + 1).Y, nc, cx, cy)
								Else
									ClipPolygonAdd(_pointM(startIndex).X, _pointM(startIndex).Y, nc, cx, cy)
								End If
							End If
						Else
							' Last point is inside clip area
							' add calculated intersection of line and edge
							If (tlp > t1) Then
								ClipPolygonAdd(leftIfPositive, topIfPositive, nc, cx, cy)
							Else
								ClipPolygonAdd(rightIfPositive, bottomIfPositive, nc, cx, cy)
							End If
						End If
					End If
				End If
			End If
		Next
		' Fewer than 3 clipped points enclose no area.
		Return (nc > 2)
	End Function
	Private Sub ClipPolygonAdd(x As Double, y As Double, ByRef nc As Int32,
							   ByRef cx() As Double, ByRef cy() As Double)
		cx(nc) = x
		cy(nc) = y
		nc += 1
	End Sub


#End Region

#Region "Intersection"
	Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
		Return Contains(PointM) OrElse PointCloseToPerimeter(PointM, nearDistance)
	End Function
	Public Overrides Function Intersects(extent As Extent) As Boolean
		If Not extent.MBROverlaps(Me) Then Return False
		' With no boundary crossing, the extent is either wholly inside or wholly outside the
		' polygon, and one corner decides which.
		If Not MyBase.Intersects(extent) Then Return Contains(extent.UpperLeft)
		Return True
	End Function
#End Region

#Region "Labels"
	Public Overrides Function ToString() As String
		Return "Polygon" & PointLabel(HasZ, HasM)
	End Function
#End Region


#Region "IFeatureGeom"
	Public Overrides ReadOnly Property UsesPointSymbol As Boolean
		Get
			Return _UsesPointSymbol
		End Get
	End Property
	Private _UsesPointSymbol As Boolean = False
	Public Overrides ReadOnly Property UsesPen As Boolean
		Get
			Return _UsesPen
		End Get
	End Property
	Private _UsesPen As Boolean = True
	Public Overrides ReadOnly Property UsesBrush As Boolean
		Get
			Return _UsesBrush
		End Get
	End Property
	Private _UsesBrush As Boolean = True
	Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
		Get
			Return _UsesSurfaceFill
		End Get
	End Property
	Private _UsesSurfaceFill As Boolean = False
#End Region

#Region "Mutable View"

	Public Overrides Function GetMutableView() As IEditableFeature
		Return New PolygonEditable(Me)
	End Function
#End Region

End Class
