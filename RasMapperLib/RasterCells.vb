''' <summary>
''' A cell of a raster by row and column.
''' </summary>
Public Structure RowColM
    Public Row As Integer
    Public Col As Integer

    Public Sub New(row As Integer, col As Integer)
        Me.Row = row
        Me.Col = col
    End Sub
End Structure

''' <summary>
''' An inclusive block of raster rows and columns.
''' </summary>
Public Structure RowColRangeM
    Public MinRow As Integer
    Public MaxRow As Integer
    Public MinCol As Integer
    Public MaxCol As Integer
End Structure

''' <summary>
''' Raster cells in the order they were added.
''' </summary>
Public Class RowColMs
    Inherits List(Of RowColM)

    Public Overloads Sub Add(row As Integer, col As Integer)
        Add(New RowColM(row, col))
    End Sub
End Class

''' <summary>
''' Walks the cells of a raster that a segment passes through, in order from A to B (cell by cell,
''' as a ray through a grid); cells outside the raster are skipped. The action gets the cell index
''' (row * Cols + col) and, in the second form, the running count of cells visited.
''' </summary>
Public Class RasterizeSegment
    Private ReadOnly _raster As RasterM

    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    Public Sub ComputeCells(seg As SegmentM, action As Action(Of Integer))
        ComputeCells(seg, Sub(cell, i) action(cell))
    End Sub

    ''' <summary>
    ''' The action gets the row and column of each cell crossed and of the cells within
    ''' bufferCells rows and columns of it (inside the raster).
    ''' </summary>
    Public Sub ComputeCells(seg As SegmentM, action As Action(Of Integer, Integer), bufferCells As Integer)
        Dim cols = _raster.Cols, rows = _raster.Rows
        ComputeCells(seg, Sub(cell As Integer, i As Integer)
                              Dim r0 = cell \ cols, c0 = cell Mod cols
                              For r = Math.Max(0, r0 - bufferCells) To Math.Min(rows - 1, r0 + bufferCells)
                                  For c = Math.Max(0, c0 - bufferCells) To Math.Min(cols - 1, c0 + bufferCells)
                                      action(r, c)
                                  Next
                              Next
                          End Sub)
    End Sub

    Public Sub ComputeCells(seg As SegmentM, action As Action(Of Integer, Integer))
        Dim r = _raster, cs = r.CellSize
        Dim x0 = (seg.A.X - r.MinX) / cs, y0 = (r.MaxY - seg.A.Y) / cs
        Dim x1 = (seg.B.X - r.MinX) / cs, y1 = (r.MaxY - seg.B.Y) / cs
        Dim col = CInt(Math.Floor(x0)), row = CInt(Math.Floor(y0))
        Dim endCol = CInt(Math.Floor(x1)), endRow = CInt(Math.Floor(y1))
        Dim dx = x1 - x0, dy = y1 - y0
        Dim stepC = Math.Sign(dx), stepR = Math.Sign(dy)
        Dim tDeltaC = If(dx = 0, Double.PositiveInfinity, Math.Abs(1 / dx))
        Dim tDeltaR = If(dy = 0, Double.PositiveInfinity, Math.Abs(1 / dy))
        Dim tMaxC = If(dx = 0, Double.PositiveInfinity, If(dx > 0, (col + 1 - x0), (x0 - col)) * tDeltaC)
        Dim tMaxR = If(dy = 0, Double.PositiveInfinity, If(dy > 0, (row + 1 - y0), (y0 - row)) * tDeltaR)
        Dim visited = 0
        Dim maxSteps = Math.Abs(endCol - col) + Math.Abs(endRow - row)
        For i = 0 To maxSteps
            If row >= 0 AndAlso row < r.Rows AndAlso col >= 0 AndAlso col < r.Cols Then
                action(row * r.Cols + col, visited)
                visited += 1
            End If
            If col = endCol AndAlso row = endRow Then Exit For
            If tMaxC < tMaxR Then
                col += stepC
                tMaxC += tDeltaC
            Else
                row += stepR
                tMaxR += tDeltaR
            End If
        Next
    End Sub
End Class

''' <summary>
''' The cells of a raster that a polygon touches: those its edges pass through and those whose
''' centre lies inside it, each given once.
''' </summary>
Public Class RasterizePolygon
    Private ReadOnly _raster As RasterM

    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    Public Sub ComputeCells(pgon As Polygon, action As Action(Of Integer))
        Dim seen As New HashSet(Of Integer)
        Dim segs As New RasterizeSegment(_raster)
        For i = 0 To pgon.SegmentCount() - 1
            segs.ComputeCells(pgon.Segment(i), Sub(n) If seen.Add(n) Then action(n))
        Next
        Dim range = _raster.RowColRange(pgon, True)
        For row = range.MinRow To range.MaxRow
            For col = range.MinCol To range.MaxCol
                Dim n = row * _raster.Cols + col
                If Not seen.Contains(n) AndAlso pgon.Contains(_raster.CellCenter(row, col)) Then
                    seen.Add(n)
                    action(n)
                End If
            Next
        Next
    End Sub
End Class

''' <summary>
''' A circle in the XY plane.
''' </summary>
Public Class CircleM
    Public Center As PointM
    Public R As Double

    ''' <summary>
    ''' Sets this circle to the one through the three points (their circumcircle).
    ''' </summary>
    Public Sub Compute(p0 As PointM, p1 As PointM, p2 As PointM)
        Dim x, y As Double
        ComputeCenter(p0, p1, p2, x, y)
        Center = New PointM(x, y)
        R = Center.DistanceTo(p0)
    End Sub

    ''' <summary>
    ''' Centre of the circle through three points; NaN when they are collinear.
    ''' </summary>
    Public Shared Sub ComputeCenter(p0 As PointM, p1 As PointM, p2 As PointM, ByRef xc As Double, ByRef yc As Double)
        Dim bx = p1.X - p0.X, by = p1.Y - p0.Y, cx = p2.X - p0.X, cy = p2.Y - p0.Y
        Dim d = 2 * (bx * cy - by * cx)
        Dim b2 = bx * bx + by * by, c2 = cx * cx + cy * cy
        xc = p0.X + (cy * b2 - by * c2) / d
        yc = p0.Y + (bx * c2 - cx * b2) / d
    End Sub

    ''' <summary>
    ''' Strictly inside the circle.
    ''' </summary>
    Public Function ContainsPoint(pt As PointM) As Boolean
        Return Center.DistanceTo(pt) < R
    End Function
End Class

''' <summary>
''' Solves a sparse linear system A x = b held in row-indexed storage: sa(0..n-1) is the diagonal,
''' ija(0..n) the row starts of the off-diagonals held at ija(k)/sa(k) for k from ija(i) to
''' ija(i+1)-1 (column index and value). Iterates by BiCGSTAB with a diagonal preconditioner.
''' </summary>
Public Class SparseSolver
    Public Enum enumConvergenceResult
        Converged
        NotConverged
        Crashed
        NoUnknowns
    End Enum

    Private _n As Integer
    Private _ija As Integer()
    Private _sa As Double()
    Public Property MaxIterations As Integer = 10000

    Public Sub SetSparseMatrix(n As Integer, ija As Integer(), sa As Double())
        _n = n
        _ija = ija
        _sa = sa
    End Sub

    Private Sub Multiply(x As Double(), result As Double())
        For i = 0 To _n - 1
            Dim s = _sa(i) * x(i)
            For k = _ija(i) To _ija(i + 1) - 1
                s += _sa(k) * x(_ija(k))
            Next
            result(i) = s
        Next
    End Sub

    ''' <summary>
    ''' Solves A x = b. x holds the first guess and receives the solution; iteration stops when
    ''' the largest residual is below tolerance.
    ''' </summary>
    Public Function SolveMatrix(b As Double(), tolerance As Double, x As Double(), Optional unused As Integer = 0) As enumConvergenceResult
        Try
            Dim n = _n
            Dim r(n - 1), rHat(n - 1), p(n - 1), v(n - 1), s(n - 1), t(n - 1), y(n - 1), z(n - 1), ax(n - 1) As Double
            Multiply(x, ax)
            For i = 0 To n - 1
                r(i) = b(i) - ax(i)
                rHat(i) = r(i)
            Next
            If MaxAbs(r) < tolerance Then Return enumConvergenceResult.Converged
            Dim rho = 1.0, alpha = 1.0, omega = 1.0
            For iter = 1 To MaxIterations
                Dim rhoNew = Dot(rHat, r)
                If rhoNew = 0 Then Return enumConvergenceResult.Crashed
                Dim beta = (rhoNew / rho) * (alpha / omega)
                rho = rhoNew
                For i = 0 To n - 1
                    p(i) = r(i) + beta * (p(i) - omega * v(i))
                    y(i) = p(i) / Diag(i)
                Next
                Multiply(y, v)
                alpha = rho / Dot(rHat, v)
                For i = 0 To n - 1
                    s(i) = r(i) - alpha * v(i)
                Next
                If MaxAbs(s) < tolerance Then
                    For i = 0 To n - 1
                        x(i) += alpha * y(i)
                    Next
                    Return enumConvergenceResult.Converged
                End If
                For i = 0 To n - 1
                    z(i) = s(i) / Diag(i)
                Next
                Multiply(z, t)
                Dim tt = Dot(t, t)
                If tt = 0 Then Return enumConvergenceResult.Crashed
                omega = Dot(t, s) / tt
                For i = 0 To n - 1
                    x(i) += alpha * y(i) + omega * z(i)
                    r(i) = s(i) - omega * t(i)
                Next
                If Double.IsNaN(omega) OrElse Double.IsNaN(x(0)) Then Return enumConvergenceResult.Crashed
                If MaxAbs(r) < tolerance Then Return enumConvergenceResult.Converged
                If omega = 0 Then Return enumConvergenceResult.Crashed
            Next
            Return enumConvergenceResult.NotConverged
        Catch ex As Exception
            Return enumConvergenceResult.Crashed
        End Try
    End Function

    Private Function Diag(i As Integer) As Double
        Return If(_sa(i) = 0, 1.0, _sa(i))
    End Function

    Private Shared Function Dot(a As Double(), b As Double()) As Double
        Dim s = 0.0
        For i = 0 To a.Length - 1
            s += a(i) * b(i)
        Next
        Return s
    End Function

    Private Shared Function MaxAbs(a As Double()) As Double
        Dim m = 0.0
        For Each v In a
            m = Math.Max(m, Math.Abs(v))
        Next
        Return m
    End Function
End Class

''' <summary>
''' Error codes the mesh entry point of RasMapperCom returns to the host as integers.
''' </summary>
Public Enum ErrorCodes
    ErrorCodeNone = 0
    UnknownError = 1
    PointOutsidePerimeter = 2
    DuplicatePoints = 3
    DisconnectedGraphs = 4
    FaceConnectionError = 5
    MaxFacesPerCell = 6
    IncompleteCellMesh = 7
    LessThanMinCells = 8
    CellAreaTotalError = 9
End Enum

''' <summary>
''' Switches a host or test sets before the library starts up.
''' </summary>
Public Class ShortCircuit
    ''' <summary>
    ''' When False, SharedData does not set up GDAL on first use.
    ''' </summary>
    Public Shared AllowGDALInitialization As Boolean = True
End Class

''' <summary>
''' The raster cells whose centres lie in a triangle, with the value interpolated linearly from
''' the corners' Z at each centre.
''' </summary>
Public Class RasterizeTriangle
    Private ReadOnly _raster As RasterM

    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    ''' <summary>
    ''' The indexes of the cells whose centres lie in the triangle.
    ''' </summary>
    Public Sub ComputeCells(p0 As PointM, p1 As PointM, p2 As PointM, action As Action(Of Integer))
        ComputeCellsZNew(p0, p1, p2, Sub(n As Integer, z As Single) action(n))
    End Sub

    Public Sub ComputeCellsZNew(p0 As PointM, p1 As PointM, p2 As PointM, action As Action(Of Integer, Single))
        ComputeCellsZM(p0, p1, p2, Sub(n As Integer, z As Single, m As Single) action(n, z))
    End Sub

    ''' <summary>
    ''' Each cell whose centre lies in the triangle, with Z and M interpolated there.
    ''' </summary>
    Public Sub ComputeCellsZM(p0 As PointM, p1 As PointM, p2 As PointM, action As Action(Of Integer, Single, Single))
        Dim det = (p1.Y - p2.Y) * (p0.X - p2.X) + (p2.X - p1.X) * (p0.Y - p2.Y)
        If det = 0 Then Return
        Dim range = _raster.RowColRange(Math.Min(p0.X, Math.Min(p1.X, p2.X)), Math.Max(p0.X, Math.Max(p1.X, p2.X)),
                                        Math.Min(p0.Y, Math.Min(p1.Y, p2.Y)), Math.Max(p0.Y, Math.Max(p1.Y, p2.Y)), True)
        For row = range.MinRow To range.MaxRow
            For col = range.MinCol To range.MaxCol
                Dim c = _raster.CellCenter(row, col)
                Dim w0 = ((p1.Y - p2.Y) * (c.X - p2.X) + (p2.X - p1.X) * (c.Y - p2.Y)) / det
                Dim w1 = ((p2.Y - p0.Y) * (c.X - p2.X) + (p0.X - p2.X) * (c.Y - p2.Y)) / det
                Dim w2 = 1 - w0 - w1
                If w0 < 0 OrElse w1 < 0 OrElse w2 < 0 Then Continue For
                action(row * _raster.Cols + col, CSng(w0 * p0.Z + w1 * p1.Z + w2 * p2.Z), CSng(w0 * p0.M + w1 * p1.M + w2 * p2.M))
            Next
        Next
    End Sub
End Class
