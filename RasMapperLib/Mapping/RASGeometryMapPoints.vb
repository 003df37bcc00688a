Namespace Mapping
''' <summary>
''' The map points of one storage area: the input indexes (pixels or points) that lie in its polygon.
''' </summary>
<DebuggerDisplay("SA {ID}: {MapPoints.Count} points"), Runtime.InteropServices.ComVisible(False)>
Public Class MappedSA
  Public ID As Integer
  Public MapPoints As New List(Of Integer)

  Public Sub New(id As Integer)
    Me.ID = id
  End Sub
End Class

''' <summary>
''' Ties a set of input locations (the pixel centres of a raster, a list of points, or samples along
''' a line) to the parts of a geometry that hold them: 1D interpolation surfaces (with the upstream
''' weight Z and the normalized station M of each location), storage areas, and 2D mesh cells. The
''' renderers read the results of a plan through these maps. Each location belongs to one part at
''' most: 2D cells are mapped first, then the cross section interpolation surfaces, then storage
''' areas. InputCount is -1 until a compute succeeds.
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Class RASGeometryMapPoints

  Private ReadOnly _geometry As RASGeometry
  Private _raster As RasterM
  Private _inputCount As Integer = -1
  Private _mapped As Boolean()

  Public MappedXSISs As New List(Of MappedXSIS)
  Public MappedSAs As New List(Of MappedSA)
  Public FlatMapped2DAreas As New List(Of FlatMeshMap)
  Public SlopingMapped2DAreas As New List(Of SlopingMeshMap)
  Private _joined As New Dictionary(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap))

  ' The input locations: count, coordinates and the indexes lying in a box.
  Private _x As Func(Of Integer, Double)
  Private _y As Func(Of Integer, Double)
  Private _inBox As Func(Of Double, Double, Double, Double, IEnumerable(Of Integer))
  Private _inputExtent As Extent

  Public Sub New(geometry As RASGeometry)
    _geometry = geometry
  End Sub

  ''' <summary>
  ''' The raster last mapped by ComputeForRaster or ComputeFor1D, Nothing for points and lines.
  ''' </summary>
  Public ReadOnly Property Raster As RasterM
    Get
      Return _raster
    End Get
  End Property

  ''' <summary>
  ''' The number of input locations (pixels or points); -1 when nothing was mapped or mapping failed.
  ''' </summary>
  Public ReadOnly Property InputCount As Integer
    Get
      Return _inputCount
    End Get
  End Property

  ''' <summary>
  ''' One flag per input location: True where the location was mapped to some part of the geometry.
  ''' </summary>
  Public ReadOnly Property MappedPixels As Boolean()
    Get
      Return _mapped
    End Get
  End Property

  Public ReadOnly Property MappedPixelCount As Integer
    Get
      If _mapped Is Nothing Then Return 0
      Return _mapped.Count(Function(b) b)
    End Get
  End Property

  Public Function HasMapped1DAreas() As Boolean
    Return MappedXSISs.Count > 0
  End Function

  Public Function HasMappedStorageAreas() As Boolean
    Return MappedSAs.Count > 0
  End Function

  Public Function HasMapped2DCells() As Boolean
    Return FlatMapped2DAreas.Any(Function(m) m.Cells.Count > 0) OrElse SlopingMapped2DAreas.Any(Function(m) m.Cells.Count > 0)
  End Function

  ''' <summary>
  ''' The indexes of the meshes with mapped cells, ascending.
  ''' </summary>
  Public Function AllMappedMeshIndexes() As List(Of Integer)
    Return _joined.Keys.OrderBy(Function(k) k).ToList
  End Function

  ''' <summary>
  ''' Per mesh index, its flat map and its sloping map (either may hold no cells, neither is Nothing).
  ''' </summary>
  Public Function JoinedMappedMeshes() As Dictionary(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap))
    Return _joined
  End Function

  ''' <summary>
  ''' Every mapped cell of a mesh, flat and sloping alike, as a cell index with its map points.
  ''' </summary>
  Public Function AllMappedCells(meshIdx As Integer) As List(Of FlatCellMap)
    Dim cells As New List(Of FlatCellMap)
    Dim pair As Tuple(Of FlatMeshMap, SlopingMeshMap) = Nothing
    If Not _joined.TryGetValue(meshIdx, pair) Then Return cells
    cells.AddRange(pair.Item1.Cells)
    For Each sc In pair.Item2.Cells
      cells.Add(New FlatCellMap(sc.Index, sc.MapPoints.Select(Function(p) p.Index).ToList))
    Next
    Return cells
  End Function

#Region " Inputs "

  ''' <summary>
  ''' Maps the pixel centres of a raster; cells of 2D areas are mapped with sloping weights.
  ''' </summary>
  Public Sub ComputeForRaster(raster As RasterM)
    SetRaster(raster)
    Compute(True, True, True, False, Nothing)
  End Sub

  ''' <summary>
  ''' Maps only the 1D interpolation surfaces of a raster's pixel centres.
  ''' </summary>
  Public Sub ComputeFor1D(raster As RasterM)
    SetRaster(raster)
    Compute(False, True, False, False, Nothing)
  End Sub

  ''' <summary>
  ''' Maps a list of points. With flatCells the points of 2D cells get no facepoint weights (values
  ''' are read at the cell); otherwise they are mapped with sloping weights.
  ''' </summary>
  Public Sub ComputeForPoints(pts As IPoints, flatCells As Boolean, Optional progress As ProgressReporter = Nothing)
    _raster = Nothing
    Dim n = pts.PointMCount
    Dim xs(n - 1) As Double
    Dim ys(n - 1) As Double
    For i = 0 To n - 1
      Dim p = pts.PointM(i)
      xs(i) = p.X
      ys(i) = p.Y
    Next
    _x = Function(i) xs(i)
    _y = Function(i) ys(i)
    _inputCount = n
    If n = 0 Then
      _inputExtent = Nothing
      _inBox = Function(a, b, c, d) Enumerable.Empty(Of Integer)()
    Else
      ' The index box is padded so that a single point or a straight row of points still has area.
      Dim ext As New Extent(xs.Max + 1, xs.Min - 1, ys.Max + 1, ys.Min - 1)
      Dim index As New DistinctSpatialIndex(ext, n)
      index.AddRange(pts)
      _inputExtent = ext
      _inBox = Function(minX, maxX, minY, maxY) index.GetDistinctElements(minX, maxX, minY, maxY)
    End If
    Compute(True, True, True, flatCells, progress)
  End Sub

  ''' <summary>
  ''' Maps samples along a line: its vertices, and points no further apart than maxSegmentLen (NaN:
  ''' vertices only). intersections receives the samples in order along the line, one per map point.
  ''' </summary>
  Public Sub ComputeForLine(cutline As Polyline, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN)
    ComputeForLine(cutline, New List(Of PointOnPolyline), intersections, maxSegmentLen)
  End Sub

  ''' <summary>
  ''' As above; with NaN as spacing, the finest cell size of the terrain is used.
  ''' </summary>
  Public Sub ComputeForLine(cutline As Polyline, cutTerrain As TerrainLayer, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN)
    If Double.IsNaN(maxSegmentLen) AndAlso cutTerrain IsNot Nothing AndAlso cutTerrain.RasterFileCount > 0 Then
      maxSegmentLen = Enumerable.Range(0, cutTerrain.RasterFileCount).Min(Function(i) cutTerrain.RasterFileCellSize(i))
    End If
    ComputeForLine(cutline, New List(Of PointOnPolyline), intersections, maxSegmentLen)
  End Sub

  ''' <summary>
  ''' As above, with extraPoints (points on the line) sampled too.
  ''' </summary>
  Public Sub ComputeForLine(cutline As Polyline, extraPoints As List(Of PointOnPolyline), ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN)
    Dim samples As New List(Of PointOnPolyline)
    For s = 0 To cutline.SegmentCount - 1
      Dim seg = cutline.Segment(s)
      Dim len = Math.Sqrt((seg.B.X - seg.A.X) ^ 2 + (seg.B.Y - seg.A.Y) ^ 2)
      Dim steps As Integer = 1
      If Not Double.IsNaN(maxSegmentLen) AndAlso maxSegmentLen > 0 Then steps = Math.Max(1, CInt(Math.Ceiling(len / maxSegmentLen)))
      For k = 0 To steps - 1
        Dim f = k / steps
        samples.Add(New PointOnPolyline(New PointM(seg.A.X + (seg.B.X - seg.A.X) * f, seg.A.Y + (seg.B.Y - seg.A.Y) * f), s, f))
      Next
      If s = cutline.SegmentCount - 1 Then samples.Add(New PointOnPolyline(seg.B, s, 1.0))
    Next
    If extraPoints IsNot Nothing Then samples.AddRange(extraPoints.Where(Function(p) p IsNot Nothing AndAlso p.IsValid))
    samples.Sort(AddressOf PointOnPolyline.Compare)
    intersections = samples
    ComputeForPoints(New PointMs(samples.Select(Function(p) p.PointM)), False)
  End Sub

  Private Sub SetRaster(raster As RasterM)
    _raster = raster
    Dim cols = raster.Cols
    _inputCount = raster.CellCount
    _x = Function(i) raster.CellCenterX(i Mod cols)
    _y = Function(i) raster.CellCenter(i \ cols, i Mod cols).Y
    _inputExtent = New Extent(raster.MaxX, raster.MinX, raster.MaxY, raster.MinY)
    _inBox = Function(minX, maxX, minY, maxY) RasterCellsIn(raster, minX, maxX, minY, maxY)
  End Sub

  Private Shared Iterator Function RasterCellsIn(raster As RasterM, minX As Double, maxX As Double, minY As Double, maxY As Double) As IEnumerable(Of Integer)
    If Not raster.Overlaps(minX, maxX, minY, maxY) Then Return
    Dim range = raster.RowColRange(New Extent(maxX, minX, maxY, minY), True)
    For r = range.MinRow To range.MaxRow
      For c = range.MinCol To range.MaxCol
        Yield raster.CellIndex(r, c)
      Next
    Next
  End Function

#End Region

#Region " Mapping "

  Private Sub Compute(do2D As Boolean, do1D As Boolean, doSA As Boolean, flatCells As Boolean, progress As ProgressReporter)
    MappedXSISs = New List(Of MappedXSIS)
    MappedSAs = New List(Of MappedSA)
    FlatMapped2DAreas = New List(Of FlatMeshMap)
    SlopingMapped2DAreas = New List(Of SlopingMeshMap)
    _joined = New Dictionary(Of Integer, Tuple(Of FlatMeshMap, SlopingMeshMap))
    ReDim _mapped(Math.Max(_inputCount, 0) - 1)
    If _inputCount <= 0 OrElse _geometry Is Nothing Then Return

    Try
      If do2D AndAlso _geometry.D2FlowArea IsNot Nothing Then Map2D(flatCells)
      progress?.ReportProgress(40)
      If do1D AndAlso _geometry.XSInterpolationSurface IsNot Nothing Then Map1D()
      progress?.ReportProgress(80)
      If doSA AndAlso _geometry.StorageArea IsNot Nothing Then MapSA()
      progress?.ReportProgress(100)
    Catch ex As Exception
      ' The callers read -1 as "the geometry could not be mapped".
      _inputCount = -1
    End Try
  End Sub

  Private Sub Map2D(flatCells As Boolean)
    Dim meshes = _geometry.D2FlowArea.Meshes.ToList
    For meshIdx = 0 To meshes.Count - 1
      Dim mesh = meshes(meshIdx)
      If mesh Is Nothing OrElse mesh.CellCount = 0 Then Continue For
      Dim cellIndex = SharedData.GetMeshCellSpatialIndex(mesh)
      Dim flatList As New List(Of FlatCellMap)
      Dim slopeList As New List(Of SlopingCellMap)
      Dim faces As New HashSet(Of Integer)
      Dim fps As New HashSet(Of Integer)
      Dim faceList As New List(Of Integer)
      Dim fpList As New List(Of Integer)

      For Each c In cellIndex.GetDistinctElements(_inputExtent)
        Dim pgon = mesh.CellPolygon(c)
        Dim inside As New List(Of Integer)
        For Each i In _inBox(pgon.MinX, pgon.MaxX, pgon.MinY, pgon.MaxY)
          If Not _mapped(i) AndAlso pgon.Contains(_x(i), _y(i)) Then
            _mapped(i) = True
            inside.Add(i)
          End If
        Next
        If inside.Count = 0 Then Continue For

        Dim cellFPs = mesh.CellFacePoints(c)
        Dim cellFaces = mesh.Cell(c).Faces
        For Each f In cellFaces
          If faces.Add(f) Then faceList.Add(f)
        Next
        For Each fp In cellFPs
          If fps.Add(fp) Then fpList.Add(fp)
        Next

        Dim slopingPts As List(Of SlopingCellPoint) = Nothing
        If Not flatCells AndAlso cellFPs.Count >= 3 Then slopingPts = SlopingPoints(mesh, cellFPs, cellFaces, inside)
        If slopingPts Is Nothing Then
          flatList.Add(New FlatCellMap(c, inside))
        Else
          slopeList.Add(New SlopingCellMap(c, slopingPts))
        End If
      Next

      If flatList.Count = 0 AndAlso slopeList.Count = 0 Then Continue For
      Dim flatMap As New FlatMeshMap(meshIdx, flatList, faceList, fpList)
      Dim slopeMap As New SlopingMeshMap(meshIdx, slopeList, faceList, fpList)
      If flatList.Count > 0 Then FlatMapped2DAreas.Add(flatMap)
      If slopeList.Count > 0 Then SlopingMapped2DAreas.Add(slopeMap)
      _joined(meshIdx) = New Tuple(Of FlatMeshMap, SlopingMeshMap)(flatMap, slopeMap)
    Next
  End Sub

  ''' <summary>
  ''' Weights of each point: mean value coordinates over the cell's facepoints (FPPrevWeights), and
  ''' over the facepoints with the face midpoints between them (VelocityWeights: facepoints first,
  ''' then faces). Nothing when the cell polygon is degenerate, so the cell is mapped flat.
  ''' </summary>
  Private Function SlopingPoints(mesh As MeshFV2D, cellFPs As List(Of Integer), cellFaces As IList(Of Integer), inside As List(Of Integer)) As List(Of SlopingCellPoint)
    Dim n = cellFPs.Count
    Dim fpX(n - 1), fpY(n - 1) As Double
    Dim ringX(2 * n - 1), ringY(2 * n - 1) As Double
    For k = 0 To n - 1
      Dim p = mesh.FacePoints(cellFPs(k)).Point
      fpX(k) = p.X
      fpY(k) = p.Y
    Next
    For k = 0 To n - 1
      Dim face = mesh.Faces(cellFaces(k))
      Dim a = mesh.FacePoints(face.fpA).Point
      Dim b = mesh.FacePoints(face.fpB).Point
      ringX(2 * k) = fpX(k)
      ringY(2 * k) = fpY(k)
      ringX(2 * k + 1) = (a.X + b.X) / 2
      ringY(2 * k + 1) = (a.Y + b.Y) / 2
    Next

    Dim pts As New List(Of SlopingCellPoint)(inside.Count)
    For Each i In inside
      Dim px = _x(i), py = _y(i)
      Dim fpW = MeanValueWeights(fpX, fpY, px, py)
      Dim ringW = MeanValueWeights(ringX, ringY, px, py)
      If fpW Is Nothing OrElse ringW Is Nothing Then Return Nothing
      Dim velW(2 * n - 1) As Single
      For k = 0 To n - 1
        velW(k) = ringW(2 * k)
        velW(n + k) = ringW(2 * k + 1)
      Next
      pts.Add(New SlopingCellPoint(i, fpW, velW))
    Next
    Return pts
  End Function

  ''' <summary>
  ''' Mean value coordinates of (px, py) in the polygon (vx, vy): weights that sum to 1 and
  ''' reproduce linear functions. A point on a vertex or an edge gets the vertex or the linear edge
  ''' weights. Nothing for a degenerate polygon.
  ''' </summary>
  Public Shared Function MeanValueWeights(vx As Double(), vy As Double(), px As Double, py As Double) As Single()
    Dim n = vx.Length
    Dim w(n - 1) As Single
    Dim dx(n - 1), dy(n - 1), r(n - 1) As Double
    For k = 0 To n - 1
      dx(k) = vx(k) - px
      dy(k) = vy(k) - py
      r(k) = Math.Sqrt(dx(k) * dx(k) + dy(k) * dy(k))
      If r(k) < 0.000000001 Then
        w(k) = 1
        Return w
      End If
    Next
    Dim tanHalf(n - 1) As Double
    For k = 0 To n - 1
      Dim k1 = (k + 1) Mod n
      Dim cross = dx(k) * dy(k1) - dy(k) * dx(k1)
      Dim dot = dx(k) * dx(k1) + dy(k) * dy(k1)
      Dim denom = r(k) * r(k1) + dot
      If Math.Abs(cross) < 0.000000001 * r(k) * r(k1) AndAlso dot < 0 Then
        ' On the edge from k to k1: linear between its two ends.
        Dim t = r(k) / (r(k) + r(k1))
        w(k) = CSng(1 - t)
        w(k1) = CSng(t)
        Return w
      End If
      tanHalf(k) = cross / denom
    Next
    Dim sum As Double = 0
    Dim raw(n - 1) As Double
    For k = 0 To n - 1
      Dim kPrev = (k + n - 1) Mod n
      raw(k) = (tanHalf(kPrev) + tanHalf(k)) / r(k)
      sum += raw(k)
    Next
    If sum = 0 OrElse Double.IsNaN(sum) OrElse Double.IsInfinity(sum) Then Return Nothing
    For k = 0 To n - 1
      w(k) = CSng(raw(k) / sum)
    Next
    Return w
  End Function

  Private Sub Map1D()
    Dim xsis = _geometry.XSInterpolationSurface
    For fid = 0 To xsis.FeatureCount - 1
      Dim tin = xsis.GetNormalizedMTIN(fid)
      If tin Is Nothing Then tin = xsis.Tin(fid)
      If tin Is Nothing Then Continue For
      Dim map As New MappedXSIS(fid)
      For t = 0 To tin.TriangleCount - 1
        Dim ext = tin.TriangleExtent(t)
        Dim p0, p1, p2 As PointM
        tin.TrianglePointMs(t, p0, p1, p2)
        For Each i In _inBox(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
          If _mapped(i) Then Continue For
          Dim l0, l1, l2 As Double
          tin.TriangleBarycentricCoordinates(_x(i), _y(i), t, l0, l1, l2)
          Const tol As Double = -0.000000001
          If l0 < tol OrElse l1 < tol OrElse l2 < tol Then Continue For
          _mapped(i) = True
          map.Add(i, CSng(l0 * p0.Z + l1 * p1.Z + l2 * p2.Z), CSng(l0 * p0.M + l1 * p1.M + l2 * p2.M))
        Next
      Next
      If map.MapPoints.Count > 0 Then MappedXSISs.Add(map)
    Next
  End Sub

  Private Sub MapSA()
    Dim sas = _geometry.StorageArea
    For fid = 0 To sas.FeatureCount - 1
      Dim pgon = TryCast(sas.Feature(fid), Polygon)
      If pgon Is Nothing Then Continue For
      Dim map As New MappedSA(fid)
      For Each i In _inBox(pgon.MinX, pgon.MaxX, pgon.MinY, pgon.MaxY)
        If Not _mapped(i) AndAlso pgon.Contains(_x(i), _y(i)) Then
          _mapped(i) = True
          map.MapPoints.Add(i)
        End If
      Next
      If map.MapPoints.Count > 0 Then MappedSAs.Add(map)
    Next
  End Sub

#End Region

End Class
End Namespace
