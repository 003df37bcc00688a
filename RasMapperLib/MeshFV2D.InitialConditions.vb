' Computes an initial water-surface elevation for every cell of a 2D mesh from user points, and
' adds segment enumeration, a text dump of the mesh and several small nested structures.
' SolveInitialConditions first compares its inputs with those cached in the prev* fields and
' returns the cached result on a match. Otherwise it seeds the cells that contain points, spreads
' each point's level outward along a downward slope taken from its M value, and runs smoothing
' passes through ElevationFromICs on two swapped buffers. It then stores the inputs and result for
' the next call. The editing overrides all throw NotImplementedException.
Imports System.Runtime.InteropServices
Imports System.Text
Imports RasMapperLib.Mesh
Imports Utility.DataContainers
Imports Utility.Extensions

Partial Public Class MeshFV2D
    Inherits Feature

#Region "Properites/Variables"

#End Region 'Properties/Variables

#Region "Methods"

#Region "InitialConditions"

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="pts"></param>
    ''' <param name="boundingPolys">Polygon boundaries of initial areas specified by the user.</param>
    ''' <returns></returns>
    Public Function SolveInitialConditions(pts As List(Of PointM), boundingPolys As List(Of Polygon), approachFactor As Single, numIterations As Integer) As Single()
        ' A null polygon list is replaced with an empty one so the count comparison below and the
        ' cached copy have a list to work with.
        If boundingPolys Is Nothing Then boundingPolys = New List(Of Polygon)
        ' The cache is only consulted when point and polygon counts match the previous call; then
        ' each point and polygon is compared in order.
        If prevPts IsNot Nothing AndAlso prevPts.Count = pts.Count AndAlso prevPolys IsNot Nothing AndAlso prevPolys.Count = boundingPolys.Count Then
            Dim polysEqual As Boolean = True
            For i As Integer = 0 To pts.Count - 1
                If prevPts(i).EqualXYZMWithNaN(pts(i)) = False Then 'EqualXYZM detects NaN = NaN equality and says true as well.
                    polysEqual = False
                    Exit For
                End If
            Next
            If polysEqual Then
                For i As Integer = 0 To boundingPolys.Count - 1
                    If prevPolys(i).EqualXY(boundingPolys(i)) = False Then
                        polysEqual = False
                        Exit For
                    End If
                Next
            End If
            ' A different approach factor or pass count also forces a full recompute, even when
            ' the geometry is unchanged.
            If prevApprFactor <> approachFactor Then polysEqual = False
            If prevIterCt <> numIterations Then polysEqual = False
            ' On a cache hit the same array instance stored by the last solve is returned.
            If polysEqual Then Return prevICSln
        End If

        Dim isCellDefined(CellCount - 1) As Boolean
        Dim elev(CellCount - 1) As Single
        Dim tmpElev(CellCount - 1) As Single
        Dim ICs(CellCount - 1) As Single

        '' initialize all values
        For i As Integer = 0 To CellCount - 1
            ' -9999 marks a cell not fixed by a point; ElevationFromICs tests for exactly this
            ' value.
            ICs(i) = -9999
            ' Every cell starts at its lowest ground elevation, so a cell never reached by a point
            ' stays at that level.
            elev(i) = CellMinimumElevation(i)
            isCellDefined(i) = False
        Next

        ' The query box collapses to the point itself and returns candidate cells; the Contains
        ' test then picks the cell that actually holds the point.
        Dim sidx As DistinctSpatialIndex = Me.ComputeCellSpatialIndex(True)
        For i As Integer = 0 To pts.Count - 1
            Dim pM As PointM = pts(i)
            Dim elms As List(Of Integer) = sidx.GetDistinctElements(pM.X, pM.X, pM.Y, pM.Y)
            For Each cIdx As Integer In elms
                If CellPolygon(cIdx).Contains(pM) Then
                    ICs(cIdx) = CSng(pM.Z)
                    elev(cIdx) = CSng(pM.Z)
                    isCellDefined(cIdx) = True
                    'Mark all neighbors as available for computation.
                    For Each f In _cells(cIdx).Faces
                        ' Neighbours are flagged so the smoothing passes may move them, even
                        ' though their level is not fixed.
                        isCellDefined(Faces(f).OtherCell(cIdx)) = True
                    Next

                    ' Exit For leaves the candidate loop, so a point seeds at most one cell;
                    ' points without M do not spread further.
                    If Not pM.HasM Then Exit For
                    Dim m As Single = CSng(pM.M)
                    ' M is the drop in level per unit of distance between cell centres and must
                    ' lie in 0..1.
                    If m > 1 OrElse m < 0 Then Throw New ArgumentException()

                    ' We're going to keep track of two elev values, the one directly at the point and the adjusted one. 
                    Dim cellsToCheck As New List(Of Integer)
                    cellsToCheck.Add(cIdx)

                    ' Depth-first spread using the list as a stack: each popped cell tries to
                    ' raise its neighbours from its own current level.
                    Do While cellsToCheck.Count > 0
                        Dim idx As Integer = cellsToCheck.Last
                        Dim cell As Mesh.Cell = _cells(idx)
                        Dim cellElev As Single = elev(idx)
                        cellsToCheck.RemoveAt(cellsToCheck.Count - 1)

                        For Each fIdx As Integer In _cells(idx).Faces
                            Dim f As Mesh.Face = Faces(fIdx)
                            Dim oIdx As Integer = f.OtherCell(idx)
                            isCellDefined(oIdx) = True
                            Dim dist As Double = cell.Point.DistanceTo(_cells(oIdx).Point)

                            ' The level halfway to the neighbour must clear the face's lowest
                            ' ground. For example, level 100, distance 10 and M 0.01 give 99.95 at
                            ' the face and 99.9 for the neighbour.
                            If cellElev - 0.5 * dist * m > f.MinimumElevation Then
                                Dim neighborElev As Single = CSng(cellElev - (dist * m))

                                ' A neighbour is raised and revisited only if the new level is
                                ' strictly higher. Overlapping spreads therefore keep the highest
                                ' level, and the loop ends even when M is 0.
                                If neighborElev > elev(oIdx) Then
                                    elev(oIdx) = neighborElev
                                    cellsToCheck.Add(oIdx)
                                End If
                            End If
                        Next
                    Loop

                    Exit For
                End If
            Next
        Next

        ' Each pass reads only elev and writes only tmpElev, so the parallel ranges never see
        ' half-updated values. With zero passes the spread levels are returned as they are.
        For i As Integer = 0 To numIterations - 1
            Utility.Parallel.SmartFor(CellCount, Sub(start, finish)
                                                     For j As Integer = start To finish
                                                         tmpElev(j) = ElevationFromICs(j, elev, ICs, isCellDefined, approachFactor)
                                                     Next
                                                 End Sub, 4000)

            ' Swapping the buffers makes this pass's output the next pass's input; after the loop,
            ' elev holds the last pass.
            Dim tmp() As Single = elev
            elev = tmpElev
            tmpElev = tmp
        Next

        ' The caller's list objects and the result array are kept by reference for the cache
        ' comparison on the next call.
        prevPts = pts
        prevPolys = boundingPolys
        prevICSln = elev
        prevApprFactor = approachFactor
        prevIterCt = numIterations
        Return elev
    End Function

    ''' <summary>
    ''' One smoothing pass for a cell of the initial conditions: a cell given by a point keeps its
    ''' level, a cell not reached keeps its level, and any other moves by approachFactor (0 to 1)
    ''' toward the mean level of its neighbours, never below its lowest ground.
    ''' </summary>
    Private Function ElevationFromICs(c As Integer, elev As Single(), ICs As Single(), isCellDefined As Boolean(), approachFactor As Single) As Single
        ' Cells seeded directly by a point are pinned to their point's level on every pass.
        If ICs(c) <> -9999 Then Return ICs(c)
        ' Cells never reached by a point or its spread keep their current level, which is normally
        ' their minimum ground.
        If Not isCellDefined(c) Then Return elev(c)
        Dim sum As Double = 0
        Dim n As Integer = 0
        For Each f In _cells(c).Faces
            Dim o = Faces(f).OtherCell(c)
            ' Neighbour indexes outside the cell array are skipped and are left out of the mean.
            If o < 0 OrElse o >= elev.Length Then Continue For
            sum += elev(o)
            n += 1
        Next
        ' A cell with no usable neighbours keeps its level.
        If n = 0 Then Return elev(c)
        ' For example, level 10, neighbour mean 14 and factor 0.5 give 12; a factor of 1 jumps
        ' straight to the mean.
        Dim moved = elev(c) + approachFactor * (CSng(sum / n) - elev(c))
        ' For example, level 10, mean 4 and factor 0.5 give 7, which is raised to the cell's
        ' minimum of 8.
        Return Math.Max(moved, CellMinimumElevation(c))
    End Function

#End Region 'Initial Conditions

#Region "IEditableFeature Interface (Not Supported)"

    ''' <summary>
    ''' Every editing member in this region throws, so this mesh cannot be altered through the
    ''' Feature editing calls.
    ''' </summary>
    Public Overrides Function GetMutableView() As IEditableFeature
        Throw New NotImplementedException
    End Function

    Public Overrides Function SetZAll(z As Double) As Feature
        Throw New NotImplementedException()
    End Function

    Public Overrides Function SetMAll(m As Double) As Feature
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Throw New NotImplementedException()
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Throw New NotImplementedException()
    End Function

#End Region

#Region "Segments"
    ''' <summary>
    ''' Yields the pieces of each face of the cell in face order; each face keeps its own fpA-to-fpB
    ''' direction, not a direction around the cell.
    ''' </summary>
    Public Iterator Function CellSegments(c As Integer) As IEnumerable(Of SegmentM)
        For Each f As Integer In _cells(c).Faces
            For Each seg As SegmentM In FaceSegments(f)
                Yield seg
            Next
        Next
    End Function

    ''' <summary>
    ''' A face with k internal points yields k+1 segments. For example, two internal points give
    ''' fpA–I0, I0–I1 and I1–fpB.
    ''' </summary>
    Public Iterator Function FaceSegments(f As Integer) As IEnumerable(Of SegmentM)
        Dim seg As SegmentM
        Dim face As Mesh.Face = Faces(f)
        seg.A = FacePoints(face.fpA).PointM()
        ' A face without internal points is a single straight segment between its two face points.
        If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
            seg.B = FacePoints(face.fpB).PointM()
            Yield seg
            Return
        End If

        seg.B = face.InternalPoints(0)
        Yield seg

        For i As Integer = 0 To face.InternalPoints.Count - 2
            seg.A = face.InternalPoints(i)
            seg.B = face.InternalPoints(i + 1)
            Yield seg
        Next

        seg.A = face.InternalPoints.Last
        seg.B = FacePoints(face.fpB).PointM()
        Yield seg
    End Function
#End Region 'Segments

#Region "Debugging"
    ''' <summary>
    ''' Builds a plain-text dump: counts first, then one line per cell, face and face point, each
    ''' listing its indexes.
    ''' </summary>
    Public Function SerializeMesh() As String
        Dim sb As New StringBuilder
        sb.AppendLine("CELLS: " & CellCount.ToString)
        sb.AppendLine("FACES: " & FaceCount.ToString)
        sb.AppendLine("FACEPOINTS: " & FacePointCount.ToString)

        For i As Integer = 0 To CellCount - 1
            Dim c = _cells(i)
            sb.AppendLine(String.Format("C[{0}]: F={1}", i, String.Join(",", c.Faces.ToArray)))
        Next

        For i As Integer = 0 To FaceCount - 1
            Dim f = Faces(i)
            Dim intPts = f.InternalPoints
            Dim ip As String = "(NONE)"
            ' Faces with a null or empty internal-point list are written as (NONE).
            If Not intPts.IsNullOrEmpty Then
                ip = String.Join("|", intPts)
            End If
            sb.AppendLine(String.Format("F[{0}]: CA={1} CB={2} FPA={3} FPB={4}, INTERNAL:{5}", i, f.cellA, f.cellB, f.fpA, f.fpB, ip))
        Next

        For i As Integer = 0 To FacePointCount - 1
            Dim fp = FacePoints(i)
            sb.AppendLine(String.Format("FP[{0}]: F={1}, PT={2}", i, String.Join(",", fp.Faces), fp.Point))
        Next

        Return sb.ToString
    End Function
#End Region 'Debugging

    Public Structure TestStruct
        Public Value As Integer

        Public Sub New(v As Integer)
            Value = v
        End Sub

        ''' <summary>
        ''' Because this is a structure, calling Increment on a copy, such as one read from a list,
        ''' leaves the stored value unchanged.
        ''' </summary>
        Public Sub Increment()
            Value += 1
        End Sub
    End Structure

#End Region 'Methods

#Region "Nested Types"

    ''' <summary>
    ''' Pairs a face with a range of face-point indexes and a station interval. The constructor
    ''' stores the values as given, without checking their order.
    ''' </summary>
    Public Structure ProfileFaceRange
        Public Face As Integer
        Public FPStartIdx As Integer
        Public FPEndIdx As Integer
        Public StationStart As Double
        Public StationEnd As Double

        Public Sub New(f As Integer, fpStart As Integer, fpEnd As Integer, sStart As Double, sEnd As Double)
            Face = f
            FPStartIdx = fpStart
            FPEndIdx = fpEnd
            StationStart = sStart
            StationEnd = sEnd
        End Sub
    End Structure

    Public Structure ProfileCellRange
        Public Cell As Integer
        Public StationStart As Double
        Public StationEnd As Double

        Public Sub New(c As Integer, sStart As Double, sEnd As Double)
            Cell = c
            StationStart = sStart
            StationEnd = sEnd
        End Sub

        ''' <summary>
        ''' Orders ranges ascending by StationStart, for use as a sort comparison; ties return 0.
        ''' </summary>
        Public Shared Function CompareStationStart(a As ProfileCellRange, b As ProfileCellRange) As Integer
            If a.StationStart < b.StationStart Then Return -1
            If a.StationStart = b.StationStart Then Return 0
            Return 1
        End Function
    End Structure

    ''' <summary>
    ''' Accumulates cells draining to one sink. Fields not set in the constructor start at zero.
    ''' </summary>
    Private Structure SinkStruct
        Public Cell As Integer
        Public RidgeFaces As List(Of Integer)
        Public ContributingCellCount As Integer
        Private _ContributingArea As Double
        Private _ContributingAreaElevation As Double

        Public Sub New(c As Integer)
            Cell = c
            RidgeFaces = New List(Of Integer)
        End Sub

        ''' <summary>
        ''' Keeps running totals rather than averages. For example, cells of area 2 at 10 and area 3
        ''' at 20 give an area of 5 and a weighted sum of 80, whose quotient is the area-weighted
        ''' level 16.
        ''' </summary>
        Public Sub AddCell(cellArea As Double, cellElevation As Double)
            ContributingCellCount += 1
            _ContributingArea += cellArea
            _ContributingAreaElevation += cellArea * cellElevation
        End Sub
    End Structure

    ''' <summary>
    ''' Holds a point together with the index of a cell and an elevation.
    ''' </summary>
    Public Structure PointCellElev
        Public Point As PointM
        Public CellIndex As Integer
        Public Elevation As Single

        Public Sub New(p As PointM, c As Integer, elev As Single)
            Point = p
            CellIndex = c
            Elevation = elev
        End Sub
    End Structure

#End Region 'Nested Types

End Class
