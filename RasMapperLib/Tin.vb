' Stores a triangulated surface as triangle records that index into the inherited point
' collection, each holding three point indices and three neighbour indices.
' ComputeEdgesAndAdjacentTriangles builds a unique edge list and fills the neighbour slots. The
' edge accessors and TriangleAdjacentIndexes run it on demand whenever the edge array is still
' Nothing, while the perimeter and fan-walk helpers read the slots as they stand. Surface
' statistics, total area and a triangle spatial index are cached in fields on first use, and SetZ
' clears the Z statistics and extent caches. Elevation lookups, profiles and rasterization go
' through TriangleShape and the spatial index. Laplace solves assemble a sparse stiffness matrix
' over the mesh and fill NaN values through a SparseSolver.
Imports System.Collections.Generic
Imports RasMapperLib.Utilities


''' <summary>
''' Point coordinates live in the inherited _pointM collection, and every triangle refers to points
''' by index into it, so the point order must stay fixed while Triangles is in use.
''' </summary>
Public Class Tin
    Inherits MultiPoint

#Region "Plot Options"
    ' Point Debug Options:
    Public Const sTINPoints As String = "TIN Points"
    Public Const sTINEdges As String = "TIN Edges"
    Public Const sTINTriangleNumbers As String = "TIN Triangle Numbers"
    Public Const sTINPointNumbers As String = "TIN Point Numbers"
    Public Const sTINPlotM As String = "TIN Plot M Surface"

    ''' <summary>
    ''' Each option is created with an empty second argument and False as its third; all five are
    ''' shared by every Tin.
    ''' </summary>
    Private Shared ReadOnly _poTinPoints As New PlotOption(sTINPoints, "", False)
    Private Shared ReadOnly _poTinEdges As New PlotOption(sTINEdges, "", False)
    Private Shared ReadOnly _poTinTriNumbers As New PlotOption(sTINTriangleNumbers, "", False)
    Private Shared ReadOnly _poPointNumbers As New PlotOption(sTINPointNumbers, "", False)
    Private Shared ReadOnly _poPlotM As New PlotOption(sTINPlotM, "", False)
    ''' <summary>
    ''' _debugPlotOptions holds all five options; _plotOptions holds only those not flagged as debug
    ''' options, and the shared constructor fills both once.
    ''' </summary>
    Private Shared ReadOnly _debugPlotOptions As New List(Of PlotOption)()
    Private Shared ReadOnly _plotOptions As New List(Of PlotOption)()

    ' Static Constructor for Debug Options
    Shared Sub New()
        ' The shared constructor runs once before the class is first used, so both lists are
        ' complete before any caller reads them; this add order is the order callers see.
        _debugPlotOptions.Add(_poTinPoints)
        _debugPlotOptions.Add(_poTinEdges)
        _debugPlotOptions.Add(_poTinTriNumbers)
        _debugPlotOptions.Add(_poPointNumbers)
        _debugPlotOptions.Add(_poPlotM)

        ' Only options whose IsDebugOption is False are copied, and the same PlotOption instances
        ' sit in both lists.
        _plotOptions.AddRange(_debugPlotOptions.Where(Function(po) Not po.IsDebugOption))
    End Sub

    ''' <summary>
    ''' Instance override that defers to the shared version, so every Tin reports the same lists.
    ''' </summary>
    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function
    ''' <summary>
    ''' Returns the shared list objects themselves, not copies, so a change a caller makes to a
    ''' returned list is seen by every later caller.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        If debugMode Then
            Return _debugPlotOptions
        Else
            Return _plotOptions
        End If
    End Function
#End Region


    ''' <summary>
    ''' Points go to the base constructor; the triangle records are copied into a new array of the
    ''' same length, so resizing or replacing the caller's array later does not reach this Tin.
    ''' </summary>
    Sub New(PointMs As PointMs, triangle() As TinHelpers.TriangleStruct)
        MyBase.New(PointMs)

        ReDim Me.Triangles(triangle.Count - 1)
        Array.Copy(triangle, Me.Triangles, triangle.Count)
    End Sub

    ''' <summary>
    ''' Unique edge list built by ComputeEdgesAndAdjacentTriangles. Nothing means it has not been
    ''' built yet, which EdgeCount, EdgePoint0, EdgePoint1, Edge(e), EdgesToImmediateWindow and
    ''' TriangleAdjacentIndexes take as their cue to build it.
    ''' </summary>
    Private _edge() As TinHelpers.EdgeStruct = Nothing ' Non adjacent triangle edge connexions: initially nothing
    ''' <summary>
    ''' Public and writable; each entry holds three point indices (p0, p1, p2) and three neighbour
    ''' indices (at0, at1, at2), where -1 marks an edge with no neighbour.
    ''' </summary>
    Public Triangles() As TinHelpers.TriangleStruct = Nothing

    ''' <summary>
    ''' Rebuilds the unique edge list and every triangle's neighbour slots in one pass. For each
    ''' point, tempPoint2s lists the points it already shares an edge with, and tempPoint2t holds,
    ''' at the same positions, the triangle that first brought in that edge. The two lists are
    ''' always appended together, so a position found in one is valid in the other. An edge seen for
    ''' the first time is recorded and indexed from both ends; meeting it again links the current
    ''' triangle and the recorded one to each other.
    ''' </summary>
    Public Sub ComputeEdgesAndAdjacentTriangles()

        ' With no points or no triangles nothing changes, so _edge stays Nothing after a first
        ' call and the on-demand callers try again on every access.
        If _pointM.Count > 0 And Me.Triangles.Count > 0 Then
            Dim edgeCount As Integer = 0
            ' Sized from the triangle count because each triangle can add at most three new edges;
            ' the array is trimmed to the real count at the end.
            ReDim _edge(Me.Triangles.Count * 3)

            Dim tempPoint2s(Me._pointM.Count - 1) As List(Of Integer)
            Dim tempPoint2t(Me._pointM.Count - 1) As List(Of Integer)

            For p As Integer = 0 To Me._pointM.Count - 1
                tempPoint2s(p) = New List(Of Integer)
                tempPoint2t(p) = New List(Of Integer)
            Next

            ' Neighbour slots are reset first so a second run starts clean, and any edge never
            ' matched is left at -1.
            For t As Integer = 0 To Me.Triangles.Count - 1
                Me.Triangles(t).at0 = -1 : Me.Triangles(t).at1 = -1 : Me.Triangles(t).at2 = -1
            Next

            For t As Integer = 0 To Me.Triangles.Count - 1
                For e012 As Integer = 0 To 2
                    Dim p0 As Integer = Me.Triangles(t).EdgePoint0(e012)
                    Dim p1 As Integer = Me.Triangles(t).EdgePoint1(e012)

                    ' Searching only p0's list is enough because a new edge is added to both
                    ' endpoints' lists, so it is found whichever direction a later triangle lists
                    ' it in. Example: a triangle that adds edge 4-7 puts 7 in point 4's list and 4
                    ' in point 7's; a neighbour listing the edge as 7-4 then finds 4 in point 7's
                    ' list.
                    Dim e01 As Integer = tempPoint2s(p0).IndexOf(p1) ' Look for Edge p0-p1

                    If e01 = -1 Then  ' New Edge ?
                        Me._edge(edgeCount).p0 = p0 : Me._edge(edgeCount).p1 = p1 : edgeCount += 1
                        tempPoint2s(p0).Add(p1) : tempPoint2s(p1).Add(p0)
                        tempPoint2t(p0).Add(t)
                        tempPoint2t(p1).Add(t)
                    Else ' Edge exists: Update adjacent triangle reference
                        ' The same position in the parallel list gives the triangle that created
                        ' the edge. If a third triangle uses the same edge, it is linked to that
                        ' first triangle too, replacing the neighbour the first triangle held for
                        ' it.
                        Dim at01 As Integer = tempPoint2t(p0)(e01)
                        Me.Triangles(t).AdjacentTriangle(p0, p1) = at01
                        Me.Triangles(at01).AdjacentTriangle(p0, p1) = t
                    End If
                Next
            Next

            ' At least one edge exists here because the first triangle's first edge is always new,
            ' so the bounds 0 To edgeCount - 1 are valid.
            ReDim Preserve Me._edge(0 To edgeCount - 1)
        End If
    End Sub ' Computes the edge list and Sets adjacency references

    ''' <summary>
    ''' True only for a boundary edge (no neighbour across p0-p1 on this triangle) whose two
    ''' endpoints do not both have Z = 0 and do not both have Z = 1. Any other pair counts, for
    ''' example Z values 0 and 1, or 0.5 and 0.5. The neighbour slots are read as they stand, so
    ''' ComputeEdgesAndAdjacentTriangles must have run first.
    ''' </summary>
    Public Function IsEdgePerimeterAndUncoincident(triangleIdx As Integer, p0 As Integer, p1 As Integer) As Boolean
        Dim at As Integer = Me.Triangle(triangleIdx).AdjacentTriangle(p0, p1)
        If at <> -1 Then
            Return False
        ElseIf (Me.PointM(p0).Z = 0 AndAlso Me.PointM(p1).Z = 0) OrElse (Me.PointM(p0).Z = 1 AndAlso Me.PointM(p1).Z = 1) Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Same result as Copy.
    ''' </summary>
    Public Function Clone() As Tin
        Return Copy()
    End Function

    ''' <summary>
    ''' Points are copied into a new PointMs, and the constructor copies the triangles along with
    ''' their current neighbour slots. Cached edges, statistics, area and the spatial index are not
    ''' carried over; they are rebuilt on demand.
    ''' </summary>
    Public Function Copy() As Tin
        Dim pts As New PointMs
        CopyTo(pts)
        Return New Tin(pts, Me.Triangles)
    End Function


    ''' <summary>
    ''' Writes all points and then all triangles; Stream(BinaryReader) reads them back in that
    ''' order, so the two must change together.
    ''' </summary>
    Public Sub Stream(bw As IO.BinaryWriter)
        RasMapperLib.PointM.Stream(bw, Me._pointM)
        TinHelpers.TriangleStruct.Stream(bw, Me.Triangles)
    End Sub

    ''' <summary>
    ''' Builds a fresh Tin from the stream; the neighbour slots are whatever TriangleStruct.Stream
    ''' restores, and the edge list is built again on first use.
    ''' </summary>
    Public Shared Function Stream(br As IO.BinaryReader) As Tin
        Dim pts() As PointM = RasMapperLib.PointM.Stream(br)
        Dim tris() As TinHelpers.TriangleStruct = TinHelpers.TriangleStruct.Stream(br)
        Return New Tin(New PointMs(pts), tris)
    End Function

    ''' <summary>
    ''' Cache for SurfaceStatisticsZ; SetZ clears it so the next read rebuilds it.
    ''' </summary>
    Dim _surfaceStatisticsZ As SurfaceStatistics = Nothing
    ''' <summary>
    ''' Built once. A 1024-bin histogram spanning the TIN's Z range receives each triangle's three
    ''' vertex Z values, weighted by the triangle's plan area, so large triangles count more than
    ''' small ones. It stays Nothing when HasZ is False.
    ''' </summary>
    Public ReadOnly Property SurfaceStatisticsZ As SurfaceStatistics
        Get
            If _surfaceStatisticsZ Is Nothing And Me.HasZ Then
                Dim hist As New Histogram(MyBase.MinZ, MyBase.MaxZ, 1024)
                For t As Integer = 0 To Me.Triangles.Count - 1
                    Dim area As Double = TriangleArea(t)
                    Dim PointM0 As PointM = Me._pointM(Me.Triangles(t).p0)
                    Dim PointM1 As PointM = Me._pointM(Me.Triangles(t).p1)
                    Dim PointM2 As PointM = Me._pointM(Me.Triangles(t).p2)
                    hist.AddTriangle(area, PointM0.Z, PointM1.Z, PointM2.Z)
                Next
                _surfaceStatisticsZ = hist.ComputeSurfaceStatistics
            End If
            Return _surfaceStatisticsZ
        End Get
    End Property

    ''' <summary>
    ''' Cache for SurfaceStatisticsM; no method here clears it, so changes to M values after the
    ''' first read are not reflected.
    ''' </summary>
    Dim _surfaceStatisticsM As SurfaceStatistics = Nothing
    ''' <summary>
    ''' Built the same way as SurfaceStatisticsZ but over M values and the M range; Nothing when
    ''' HasM is False.
    ''' </summary>
    Public ReadOnly Property SurfaceStatisticsM As SurfaceStatistics
        Get
            If _surfaceStatisticsM Is Nothing And Me.HasM Then
                Dim hist As New Histogram(MyBase.MinM, MyBase.MaxM, 1024)
                For t As Integer = 0 To Me.Triangles.Count - 1
                    Dim area As Double = TriangleArea(t)
                    Dim PointM0 As PointM = Me._pointM(Me.Triangles(t).p0)
                    Dim PointM1 As PointM = Me._pointM(Me.Triangles(t).p1)
                    Dim PointM2 As PointM = Me._pointM(Me.Triangles(t).p2)
                    hist.AddTriangle(area, PointM0.M, PointM1.M, PointM2.M)
                Next
                _surfaceStatisticsM = hist.ComputeSurfaceStatistics
            End If
            Return _surfaceStatisticsM
        End Get
    End Property


    ''' <summary>
    ''' NaN marks the total plan area as not yet computed. Area fills it on first read and nothing
    ''' here resets it; SetZ changes only Z, and the area depends only on X and Y.
    ''' </summary>
    Private _area As Double = Double.NaN

    ''' <summary>
    ''' Grid of triangle indices built by EnsureTriangleSpatialIndex; each triangle is filed under
    ''' its bounding box, so one index can sit in several bins.
    ''' </summary>
    Private _triangleSpatialIndex As SpatialIndex(Of Integer)

    ''' <summary>
    ''' All three overloads test only X and Y against the triangle's vertices through
    ''' TriangleShape.Contains; Z and M play no part.
    ''' </summary>
    Private Function PointInTriangle(PointM As PointM, t As Integer) As Boolean
        Return PointInTriangle(PointM.X, PointM.Y, Me.Triangles(t).p0, Me.Triangles(t).p1, Me.Triangles(t).p2)
    End Function

    Private Function PointInTriangle(PointM As PointM, p0 As Integer, p1 As Integer, p2 As Integer) As Boolean
        Return PointInTriangle(PointM.X, PointM.Y, p0, p1, p2)
    End Function

    Private Function PointInTriangle(ptx As Double, pty As Double, p0 As Integer, p1 As Integer, p2 As Integer) As Boolean
        Dim tri As New TriangleShape(Me._pointM(p0), Me._pointM(p1), Me._pointM(p2))
        Return tri.Contains(ptx, pty)
    End Function

    ''' <summary>
    ''' lambda0, lambda1 and lambda2 are the weights for the triangle's p0, p1 and p2 in that order,
    ''' computed by TriangleShape.InterpolationWeights from the planar position (px, py).
    ''' </summary>
    Public Sub TriangleBarycentricCoordinates(px As Double, py As Double, t As Integer, ByRef lambda0 As Double, ByRef lambda1 As Double, ByRef lambda2 As Double)
        Dim tri As New TriangleShape(Me._pointM(Me.Triangles(t).p0), Me._pointM(Me.Triangles(t).p1), Me._pointM(Me.Triangles(t).p2))
        tri.InterpolationWeights(px, py, lambda0, lambda1, lambda2)
    End Sub

    Public Function TriangleCount() As Integer
        Return Me.Triangles.Count
    End Function

    ''' <summary>
    ''' Returns the three vertex points in stored order p0, p1, p2; most per-triangle helpers below
    ''' start from this.
    ''' </summary>
    Public Sub TrianglePointMs(t As Integer, ByRef p0 As PointM, ByRef p1 As PointM, ByRef p2 As PointM)
        p0 = Me._pointM(Me.Triangles(t).p0)
        p1 = Me._pointM(Me.Triangles(t).p1)
        p2 = Me._pointM(Me.Triangles(t).p2)
    End Sub

    ''' <summary>
    ''' Gives the vertex indices rather than the points.
    ''' </summary>
    Public Sub TrianglePoints(t As Integer, ByRef p0 As Integer, ByRef p1 As Integer, ByRef p2 As Integer)
        p0 = Me.Triangles(t).p0
        p1 = Me.Triangles(t).p1
        p2 = Me.Triangles(t).p2
    End Sub

    ''' <summary>
    ''' Builds a TriangleShape from the vertex points; elevation and profile sampling use it for
    ''' containment and ComputeZ lookups.
    ''' </summary>
    Public Function TriangleShape(t As Integer) As TriangleShape
        Dim tri As New TriangleShape
        tri.pt0 = Me._pointM(Me.Triangles(t).p0)
        tri.pt1 = Me._pointM(Me.Triangles(t).p1)
        tri.pt2 = Me._pointM(Me.Triangles(t).p2)
        Return tri
    End Function

    ''' <summary>
    ''' Delegates to the triangle record: given two of its vertex indices, it returns the remaining
    ''' one.
    ''' </summary>
    Public Function TriangleThirdPoint(t As Integer, firstPoint As Integer, secondPoint As Integer) As Integer
        Return Me.Triangles(t).ThirdPoint(firstPoint, secondPoint)
    End Function

    ''' <summary>
    ''' Bounding-box test with inclusive limits, so a point on the box edge counts. X is tested
    ''' first and Y only when X passes. MaxMin3 takes the maximum output before the minimum.
    ''' </summary>
    Public Function TriangleMBRContains(t As Integer, pt As PointM) As Boolean
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Dim minx As Double, maxx As Double, miny As Double, maxy As Double
        MaxMin3(p0.X, p1.X, p2.X, maxx, minx)
        If pt.X < minx OrElse pt.X > maxx Then
            Return False
        End If
        MaxMin3(p0.Y, p1.Y, p2.Y, maxy, miny)
        If pt.Y < miny OrElse pt.Y > maxy Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Same bounds as TriangleMBRContains, returned through the ByRef arguments.
    ''' </summary>
    Public Sub TriangleMBR(t As Integer, ByRef minX As Double, ByRef maxX As Double, ByRef minY As Double, ByRef maxY As Double)
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        MaxMin3(p0.X, p1.X, p2.X, maxX, minX)
        MaxMin3(p0.Y, p1.Y, p2.Y, maxY, minY)
    End Sub

    ''' <summary>
    ''' Each of these X, Y and Z extremes reads the three vertices and takes the largest or smallest
    ''' coordinate.
    ''' </summary>
    Public Function TriangleMaxX(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Max3(p0.X, p1.X, p2.X)
    End Function
    Public Function TriangleMinX(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Min3(p0.X, p1.X, p2.X)
    End Function
    Public Function TriangleMaxY(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Max3(p0.Y, p1.Y, p2.Y)
    End Function
    Public Function TriangleMinY(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Min3(p0.Y, p1.Y, p2.Y)
    End Function

    Public Function TriangleMaxZ(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Max3(p0.Z, p1.Z, p2.Z)
    End Function
    Public Function TriangleMinZ(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Min3(p0.Z, p1.Z, p2.Z)
    End Function
    ''' <summary>
    ''' Passes the three vertex Z values to Mid3.
    ''' </summary>
    Public Function TriangleMidZ(t As Integer) As Double
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        Return Mid3(p0.Z, p1.Z, p2.Z)
    End Function
    ''' <summary>
    ''' Loads the vertex Z values in p0, p1, p2 order into the three ByRef arguments and lets Sort3
    ''' rearrange them in place.
    ''' </summary>
    Public Sub TriangleMinMidMaxZ(t As Integer, ByRef min As Double, ByRef mid As Double, ByRef max As Double)
        min = Me._pointM(Me.Triangles(t).p0).Z
        mid = Me._pointM(Me.Triangles(t).p1).Z
        max = Me._pointM(Me.Triangles(t).p2).Z
        Sort3(min, mid, max)
    End Sub
    ''' <summary>
    ''' Same as TriangleMinMidMaxZ but on M values.
    ''' </summary>
    Public Sub TriangleMinMidMaxM(t As Integer, ByRef min As Double, ByRef mid As Double, ByRef max As Double)
        min = Me._pointM(Me.Triangles(t).p0).M
        mid = Me._pointM(Me.Triangles(t).p1).M
        max = Me._pointM(Me.Triangles(t).p2).M
        Sort3(min, mid, max)
    End Sub

    ''' <summary>
    ''' The triangle record computes the plane from this Tin's points, which it receives as the
    ''' argument.
    ''' </summary>
    Public Function TrianglePlane(t As Integer) As PlaneM
        Return Me.Triangles(t).PlaneCoeffients(Me)
    End Function

    ''' <summary>
    ''' Edge e012 of the triangle as a segment between the full vertex points, so Z and M stay
    ''' available; ComputeProfiles interpolates Z along these segments.
    ''' </summary>
    Public Function TriangleEdgeSegment(t As Integer, e012 As Integer) As SegmentM
        Dim ed As SegmentM
        Dim p0, p1 As Integer
        p0 = Me.Triangles(t).EdgePoint0(e012)
        p1 = Me.Triangles(t).EdgePoint1(e012)
        ed.Assign(Me._pointM(p0), Me._pointM(p1))
        Return ed
    End Function

    ''' <summary>
    ''' Planar coordinates of the three vertices in p0, p1, p2 order.
    ''' </summary>
    Public Sub TriangleXYs(t As Integer, ByRef x0 As Double, ByRef y0 As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        x0 = Me._pointM(Me.Triangles(t).p0).X : y0 = Me._pointM(Me.Triangles(t).p0).Y
        x1 = Me._pointM(Me.Triangles(t).p1).X : y1 = Me._pointM(Me.Triangles(t).p1).Y
        x2 = Me._pointM(Me.Triangles(t).p2).X : y2 = Me._pointM(Me.Triangles(t).p2).Y
    End Sub

    ''' <summary>
    ''' Extent's constructor takes maximum X, minimum X, maximum Y and minimum Y in that order, as
    ''' EnsureTriangleSpatialIndex does. Example: vertices (1,5), (4,2) and (3,7) give Extent(4, 1,
    ''' 7, 2).
    ''' </summary>
    Public Function TriangleExtent(t As Integer) As Extent
        Dim x0 As Double, y0 As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double
        x0 = Me._pointM(Me.Triangles(t).p0).X : y0 = Me._pointM(Me.Triangles(t).p0).Y
        x1 = Me._pointM(Me.Triangles(t).p1).X : y1 = Me._pointM(Me.Triangles(t).p1).Y
        x2 = Me._pointM(Me.Triangles(t).p2).X : y2 = Me._pointM(Me.Triangles(t).p2).Y

        Dim maxx As Double, minx As Double, maxy As Double, miny As Double

        MaxMin3(x0, x1, x2, maxx, minx) : MaxMin3(y0, y1, y2, maxy, miny)
        Return New Extent(maxx, minx, maxy, miny)
    End Function

    ''' <summary>
    ''' Only this method and the edge accessors build the adjacency on demand. TriangleAdjacent, the
    ''' before/after helpers, the perimeter tests and PointTriangles read the neighbour slots as
    ''' they stand, so call this or ComputeEdgesAndAdjacentTriangles first.
    ''' </summary>
    Public Sub TriangleAdjacentIndexes(t As Integer, ByRef at0 As Integer, ByRef at1 As Integer, ByRef at2 As Integer)
        If Me._edge Is Nothing Then
            Me.ComputeEdgesAndAdjacentTriangles()
        End If
        at0 = Me.Triangles(t).at0 : at1 = Me.Triangles(t).at1 : at2 = Me.Triangles(t).at2
    End Sub

    ''' <summary>
    ''' Edge number 0, 1 or 2 maps to at0, at1 or at2; any other value falls through to at2.
    ''' </summary>
    Public Function TriangleAdjacent(t As Integer, e012 As Integer) As Integer
        If e012 = 0 Then
            Return Me.Triangles(t).at0
        ElseIf e012 = 1 Then
            Return Me.Triangles(t).at1
        Else
            Return Me.Triangles(t).at2
        End If
    End Function

    ''' <summary>
    ''' Reads atK as the neighbour across edge K in the order Edge(t, e012) uses (p0-p1, p1-p2,
    ''' p2-p0) and returns the neighbour across the edge that ends at p. Example: p = p1 picks edge
    ''' p0-p1, so at0. A p that is not a vertex falls to the last branch.
    ''' </summary>
    Public Function TriangleAdjacentToEdgeBeforePoint(t As Integer, p As Integer) As Integer
        If Me.Triangles(t).p0 = p Then
            Return Me.Triangles(t).at2
        ElseIf Me.Triangles(t).p1 = p Then
            Return Me.Triangles(t).at0
        Else
            Return Me.Triangles(t).at1
        End If
    End Function

    ''' <summary>
    ''' Counterpart of TriangleAdjacentToEdgeBeforePoint: the neighbour across the edge that starts
    ''' at p, so p = p1 gives at1 for edge p1-p2.
    ''' </summary>
    Public Function TriangleAdjacentToEdgeAfterPoint(t As Integer, p As Integer) As Integer
        If Me.Triangles(t).p0 = p Then
            Return Me.Triangles(t).at0
        ElseIf Me.Triangles(t).p1 = p Then
            Return Me.Triangles(t).at1
        Else
            Return Me.Triangles(t).at2
        End If
    End Function

    ''' <summary>
    ''' Cyclic predecessor of p among p0, p1, p2. Example: for vertices (5, 8, 9), the point before
    ''' 5 is 9 and the point before 9 is 8.
    ''' </summary>
    Public Function TrianglePointBeforePoint(t As Integer, p As Integer) As Integer
        If Me.Triangles(t).p0 = p Then
            Return Me.Triangles(t).p2
        ElseIf Me.Triangles(t).p1 = p Then
            Return Me.Triangles(t).p0
        Else
            Return Me.Triangles(t).p1
        End If
    End Function

    ''' <summary>
    ''' Cyclic successor: for vertices (5, 8, 9), the point after 9 is 5.
    ''' </summary>
    Public Function TrianglePointAfterPoint(t As Integer, p As Integer) As Integer
        If Me.Triangles(t).p0 = p Then
            Return Me.Triangles(t).p1
        ElseIf Me.Triangles(t).p1 = p Then
            Return Me.Triangles(t).p2
        Else
            Return Me.Triangles(t).p0
        End If
    End Function

    ''' <summary>
    ''' True when any of the three neighbour slots is -1, meaning the triangle touches the mesh
    ''' boundary.
    ''' </summary>
    Public Function TriangleIsPerimeter(t As Integer) As Boolean
        If Me.Triangles(t).at0 = -1 OrElse Me.Triangles(t).at1 = -1 OrElse Me.Triangles(t).at2 = -1 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Applies the same three-slot test as TriangleIsPerimeter and takes no edge number.
    ''' </summary>
    Public Function TriangleEdgeIsPerimeter(t As Integer) As Boolean
        If Me.Triangles(t).at0 = -1 OrElse Me.Triangles(t).at1 = -1 OrElse Me.Triangles(t).at2 = -1 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' One entry per point. Each gets the highest-numbered triangle that uses it, because later
    ''' triangles overwrite earlier ones; points used by no triangle stay -1. Example: point 4, used
    ''' by triangles 2 and 7, maps to 7. PointTriangles uses this as the starting triangle of its
    ''' fan walk.
    ''' </summary>
    Public Function CreatePoint2TriangleMap() As Integer()
        Dim point2Triangle(0 To Me.Count - 1) As Integer
        For p As Integer = 0 To Me.Count - 1
            point2Triangle(p) = -1
        Next

        For t As Integer = 0 To Me.Triangles.Count - 1
            point2Triangle(Me.Triangles(t).p0) = t
            point2Triangle(Me.Triangles(t).p1) = t
            point2Triangle(Me.Triangles(t).p2) = t
        Next
        Return point2Triangle
    End Function

    ''' <summary>
    ''' Collects the fan of triangles around point p by walking the neighbour slots, so adjacency
    ''' must already be computed, and the list passed in is cleared and refilled. A closed fan means
    ''' p is interior. A walk that reaches -1 means p lies on the boundary, and pIsExternal is set
    ''' True, as it is for a point with no triangle.
    ''' </summary>
    Public Sub PointTriangles(p As Integer, point2TriangleMap() As Integer, triangles As List(Of Integer), ByRef pIsExternal As Boolean)
        triangles.Clear()
        Dim t0 As Integer = point2TriangleMap(p)
        If t0 > -1 Then
            triangles.Add(t0)
            Dim t As Integer = t0
            ' Turns one way around p, each time crossing the edge that ends at p, until it returns
            ' to the start triangle (closed fan) or runs off the mesh (-1). Example: for an
            ' interior point shared by three triangles, starting from triangle 3 adds 3 and then
            ' the other two in turning order, stopping when the walk comes back to 3.
            Do
                t = Me.TriangleAdjacentToEdgeBeforePoint(t, p)
                If t <> t0 And t <> -1 Then
                    triangles.Add(t)
                End If
            Loop While t <> t0 And t <> -1

            ' The first walk hit the boundary, so a second walk goes the other way from the start
            ' triangle across the edges that start at p, inserting each triangle at the front. The
            ' final list then runs from one boundary side to the other in a single rotational
            ' order.
            If t = -1 Then
                pIsExternal = True
                t = t0
                Do
                    t = Me.TriangleAdjacentToEdgeAfterPoint(t, p)
                    If t <> -1 Then
                        triangles.Insert(0, t)
                    End If
                Loop While t <> -1
            Else
                pIsExternal = False
            End If
        Else
            pIsExternal = True
        End If
    End Sub

    ''' <summary>
    ''' Plan area from the vertices' X and Y only.
    ''' </summary>
    Public Function TriangleArea(t As Integer) As Double
        Dim p0 As Integer, p1 As Integer, p2 As Integer
        p0 = Me.Triangles(t).p0 : p1 = Me.Triangles(t).p1 : p2 = Me.Triangles(t).p2
        Return TriangleArea(Me._pointM(p0).X, Me._pointM(p0).Y, Me._pointM(p1).X, Me._pointM(p1).Y, Me._pointM(p2).X, Me._pointM(p2).Y)
    End Function
    ''' <summary>
    ''' Half the absolute cross product of edges a-b and a-c, so vertex order does not change the
    ''' sign. Example: (0,0), (4,0) and (0,3) give |4·3 − 0·0| × 0.5 = 6.
    ''' </summary>
    Public Shared Function TriangleArea(ax As Double, ay As Double, bx As Double, by As Double, cx As Double, cy As Double) As Double
        Return System.Math.Abs((bx - ax) * (cy - ay) - (by - ay) * (cx - ax)) * 0.5
    End Function

    ''' <summary>
    ''' For each edge whose value range meets the band, ParametricFractions gives two fractions
    ''' along the edge, and both points are stored in pts. The caller's array therefore needs room
    ''' for six entries, and ptsCount reports how many were written. The arguments here are maxZ
    ''' then minZ, the reverse of TriangleContourZ. Only X and Y of the edge ends are filled in, so
    ''' the stored points carry planar positions only.
    ''' </summary>
    Public Function TriangleContourArea(t As Integer, maxZ As Double, minZ As Double, ByRef ptsCount As Integer, pts() As PointM) As Double
        ptsCount = 0
        Dim fractionMin As Double, fractionMax As Double
        For e012 As Integer = 0 To 2
            Dim p0 As Integer, p1 As Integer
            p0 = Me.Triangles(t).EdgePoint0(e012)
            p1 = Me.Triangles(t).EdgePoint1(e012)
            If ParametricFractions(Me._pointM(p0).Z, Me._pointM(p1).Z, maxZ, minZ, fractionMin, fractionMax) Then
                Dim ed As SegmentM
                ed.A.X = Me._pointM(p0).X : ed.A.Y = Me._pointM(p0).Y
                ed.B.X = Me._pointM(p1).X : ed.B.Y = Me._pointM(p1).Y
                pts(ptsCount) = ed.PointAtFraction(fractionMin) : ptsCount += 1 ' Add point and Increment Point2s Count
                pts(ptsCount) = ed.PointAtFraction(fractionMax) : ptsCount += 1 ' Add point and Increment Point2s Count
            End If
        Next

        ' Compute Polygon Area:
        Dim previous As Integer
        Dim area As Double = 0.0
        ' z0 is subtracted from every Y pair. Because the X steps of a closed ring sum to zero, it
        ' cancels out of the total and only changes the size of the partial sums.
        Dim z0 As Double = Me.MinY * 2

        ' Trapezoid sum over the ring, with the first point wrapping back to the last. Example:
        ' the ring (0,0), (2,0), (2,2), (0,2) gives −2·z0 for the bottom step and (4 − z0)·(−2)
        ' for the top step, and the vertical steps are skipped. The sum is −8 whatever z0 is, so
        ' the area is 4. With no points, or with two, the sum is 0.
        For idx As Integer = 0 To ptsCount - 1
            If idx = 0 Then
                previous = ptsCount - 1
            Else
                previous = idx - 1
            End If
            Dim sx As Double = pts(idx).X - pts(previous).X
            If sx <> 0.0 Then
                area += (pts(idx).Y + pts(previous).Y - z0) * sx
            End If
        Next
        Return System.Math.Abs(area * 0.5)

    End Function

    ''' <summary>
    ''' Band on Z values, minimum first; TriangleContour hands the bounds to ParametricFractions as
    ''' maximum then minimum.
    ''' </summary>
    Public Sub TriangleContourZ(t As Integer, minZ As Double, maxZ As Double, pts As PointMs)
        Me.TriangleContour(t, minZ, maxZ, Function(ptm As PointM) ptm.Z, pts)
    End Sub

    ''' <summary>
    ''' Same band cut, on M values.
    ''' </summary>
    Public Sub TriangleContourM(t As Integer, minM As Double, maxM As Double, pts As PointMs)
        Me.TriangleContour(t, minM, maxM, Function(ptm As PointM) ptm.M, pts)
    End Sub

    ''' <summary>
    ''' pts is cleared, then receives two points for each edge whose value range, read through V,
    ''' meets the band between minV and maxV: up to six in all, in edge order p0-p1, p1-p2, p2-p0.
    ''' Only X and Y of the edge ends are filled in, so the new points carry planar positions only.
    ''' </summary>
    Public Sub TriangleContour(t As Integer, minV As Double, maxV As Double, V As Func(Of PointM, Double), pts As PointMs)
        pts.Clear()

        Dim fractionMin As Double, fractionMax As Double, p0 As Integer, p1 As Integer
        For e012 As Integer = 0 To 2
            p0 = Me.Triangles(t).EdgePoint0(e012)
            p1 = Me.Triangles(t).EdgePoint1(e012)

            If ParametricFractions(
                V.Invoke(Me._pointM(p0)),
                V.Invoke(Me._pointM(p1)),
                maxV, minV, fractionMin, fractionMax) Then

                Dim ed As SegmentM
                ed.A.X = Me._pointM(p0).X : ed.A.Y = Me._pointM(p0).Y
                ed.B.X = Me._pointM(p1).X : ed.B.Y = Me._pointM(p1).Y
                pts.AddNew(ed.PointAtFraction(fractionMin))
                pts.AddNew(ed.PointAtFraction(fractionMax))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Centroid found as the crossing of two medians.
    ''' </summary>
    Public Function TriangleCentroid(t As Integer) As PointM
        Dim pt0 As PointM, pt1 As PointM, pt2 As PointM
        Me.TrianglePointMs(t, pt0, pt1, pt2)
        Dim Centroid As PointM = TriangleCentroid(pt0, pt1, pt2)
        Return Centroid
    End Function

    ''' <summary>
    ''' Intersects the median from pt0 to the midpoint of pt1-pt2 with the median from pt1 to the
    ''' midpoint of pt0-pt2, with 0.01 as the tolerance; only X and Y of the result are set.
    ''' Example: (0,0), (3,0) and (0,3) give the medians y = x and y = 1.5 − 0.5x, which meet at
    ''' (1,1).
    ''' </summary>
    Public Shared Function TriangleCentroid(pt0 As PointM, pt1 As PointM, pt2 As PointM) As PointM
        Dim pt As PointM
        Dim sm0 As New SegmentM(pt0, pt1.MidPoint(pt2))
        Dim sm1 As New SegmentM(pt1, pt0.MidPoint(pt2))
        sm0.Intersects(sm1, pt.X, pt.Y, 0.01)
        Return pt
    End Function

    ''' <summary>
    ''' Returns the circumcircle's centre, not its radius, with only X and Y set. It uses the
    ''' vectors from a to b and from a to c; f is twice their cross product, so collinear vertices
    ''' make f zero and the division gives infinity or NaN. Example: a (0,0), b (2,0), c (0,2) give
    ''' f = 8 and centre (0 + 8/8, 0 + 8/8) = (1,1), the midpoint of the hypotenuse.
    ''' </summary>
    Public Function TriangleCircumcircle(t As Integer) As PointM
        Dim a As PointM, b As PointM, c As PointM, pt As PointM
        Me.TrianglePointMs(t, a, b, c)
        Dim ac_ax As Double = b.X - a.X
        Dim ac_ay As Double = b.Y - a.Y
        Dim ac2 As Double = ac_ax * ac_ax + ac_ay * ac_ay

        Dim ad_ax As Double = c.X - a.X
        Dim ad_ay As Double = c.Y - a.Y
        Dim ad2 As Double = ad_ax * ad_ax + ad_ay * ad_ay

        Dim f As Double = 2.0 * (ac_ax * ad_ay - ac_ay * ad_ax)

        pt.X = a.X + (ad_ay * ac2 - ac_ay * ad2) / f
        pt.Y = a.Y + (ac_ax * ad2 - ad_ax * ac2) / f

        Return pt
    End Function

    ''' <summary>
    ''' Returns the stored record for triangle t.
    ''' </summary>
    Public Function Triangle(t As Integer) As TinHelpers.TriangleStruct
        Return Me.Triangles(t)
    End Function

    ''' <summary>
    ''' Aspect ratio computed from the three vertex points of triangle t.
    ''' </summary>
    Public Function TriangleAspectRatio(t As Integer) As Double
        Dim pt0 As PointM, pt1 As PointM, pt2 As PointM
        Me.TrianglePointMs(t, pt0, pt1, pt2)
        Return TriangleAspectRatio(pt0, pt1, pt2)
    End Function

    ''' <summary>
    ''' Longest edge divided by the distance from the opposite vertex to it. Example: (0,0), (4,0),
    ''' (0,3) gives 5 / 2.4 ≈ 2.08; an equilateral triangle gives about 1.155. Ties fall to the
    ''' earlier edge in the order p0-p1, p1-p2, p2-p0.
    ''' </summary>
    Public Function TriangleAspectRatio(p0 As PointM, p1 As PointM, p2 As PointM) As Double
        Dim d01 As Double = p0.DistanceTo(p1)
        Dim d12 As Double = p1.DistanceTo(p2)
        Dim d20 As Double = p2.DistanceTo(p0)
        Dim mostRemotePt As PointM
        Dim ed As SegmentM
        If d01 >= d12 AndAlso d01 >= d20 Then
            mostRemotePt = p2 : ed.Assign(p0, p1)
        ElseIf d12 >= d01 AndAlso d12 >= d20 Then
            mostRemotePt = p0 : ed.Assign(p1, p2)
        Else
            mostRemotePt = p1 : ed.Assign(p2, p0)
        End If

        Dim d As Double
        Dim pos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
        d = ed.DistanceToPoint(mostRemotePt, pos)
        ' A zero height means the opposite vertex lies on the longest edge (collinear or
        ' coincident points); this is reported as Double.MaxValue rather than dividing by zero.
        If d = 0.0 Then
            Return Double.MaxValue
        Else
            Return ed.Length / d
        End If
    End Function


    ''' <summary>
    ''' Builds the edges on demand. The list is still Nothing afterwards when there are no points or
    ''' no triangles, which is reported as 0.
    ''' </summary>
    Public Function EdgeCount() As Integer
        If Me._edge Is Nothing Then Me.ComputeEdgesAndAdjacentTriangles()
        If Me._edge Is Nothing Then
            Return 0
        Else
            Return Me._edge.Count
        End If
    End Function

    ''' <summary>
    ''' Edges are numbered in the order ComputeEdgesAndAdjacentTriangles first met them, and p0 and
    ''' p1 keep the direction of the first triangle that listed the edge.
    ''' </summary>
    Public Function EdgePoint0(e As Integer) As Integer
        If Me._edge Is Nothing Then Me.ComputeEdgesAndAdjacentTriangles()
        Return Me._edge(e).p0
    End Function
    Public Function EdgePoint1(e As Integer) As Integer
        If Me._edge Is Nothing Then Me.ComputeEdgesAndAdjacentTriangles()
        Return Me._edge(e).p1
    End Function

    ''' <summary>
    ''' Segment between the two endpoint points of unique edge e.
    ''' </summary>
    Public Function Edge(e As Integer) As SegmentM
        If Me._edge Is Nothing Then Me.ComputeEdgesAndAdjacentTriangles()
        Dim edData As SegmentM
        edData.A = Me._pointM(Me._edge(e).p0)
        edData.B = Me._pointM(Me._edge(e).p1)
        Return edData
    End Function

    ''' <summary>
    ''' Edge of a single triangle: 0 is p0-p1, 1 is p1-p2, and any other value is p2-p0. It needs no
    ''' edge list.
    ''' </summary>
    Public Function Edge(t As Integer, e012 As Integer) As SegmentM
        Dim edData As SegmentM
        Dim p0 As PointM, p1 As PointM, p2 As PointM
        Me.TrianglePointMs(t, p0, p1, p2)
        If e012 = 0 Then
            edData.A = p0
            edData.B = p1
        ElseIf e012 = 1 Then
            edData.A = p1
            edData.B = p2
        Else
            edData.A = p2
            edData.B = p0
        End If
        Return edData
    End Function

    ''' <summary>
    ''' Prints each unique edge's endpoint indices through Debug.Print, which produces output only
    ''' in builds with DEBUG defined.
    ''' </summary>
    Public Sub EdgesToImmediateWindow()
        If Me._edge Is Nothing Then Me.ComputeEdgesAndAdjacentTriangles()
        For e As Integer = 0 To Me._edge.Count - 1
            Debug.Print("<E e0=" & Me._edge(e).p0 & " e1=" & Me._edge(e).p1 & ">")
        Next
    End Sub


    ''' <summary>
    ''' Sum of every triangle's plan area, computed on first read and cached in _area.
    ''' </summary>
    Public ReadOnly Property Area As Double
        Get
            If Double.IsNaN(_area) Then
                _area = 0.0
                For t As Integer = 0 To Me.Triangles.Count - 1
                    _area += Me.TriangleArea(t)
                Next
            End If
            Return _area
        End Get
    End Property

    ''' <summary>
    ''' Checks each triangle's XY containment in order and returns at the first hit. It does not use
    ''' the spatial index, so cost grows with the triangle count.
    ''' </summary>
    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        Dim t As Integer
        For t = 0 To Me.Triangles.Count - 1
            If Me.PointInTriangle(PointM, t) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The extent test is left to the base class.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        Return MyBase.Intersects(extent)
    End Function

    ''' <summary>
    ''' PointLabel adds a suffix built from HasZ and HasM.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "TIN" & PointLabel(Me.HasZ, Me.HasM)
    End Function

#Region "Symbolization"
    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            ' Debugging:
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' UsesBrush and UsesSurfaceFill are always opposite: a TIN with Z is drawn with surface fill,
    ''' one without Z with a brush.
    ''' </summary>
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return Not Me.HasZ
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return Me.HasZ
        End Get
    End Property
#End Region


#Region "Rasterize"

    ''' <summary>
    ''' Skips everything when the raster does not overlap this TIN. For each triangle,
    ''' RasterizeTriangle reports the cells it covers with a z value, which is written into values
    ''' at the cell number. Where triangles share a cell, the later triangle's value wins. Returns
    ''' True once any cell has been written.
    ''' </summary>
    Public Function Rasterize(raster As RasterM, values() As Single) As Boolean
        Dim RasterizedSomething As Boolean = False
        If raster.Overlaps(Me) Then
            Dim rt As New RasterizeTriangle(raster)
            For t As Integer = 0 To Me.Triangles.Count - 1
                Dim pt0 As PointM, pt1 As PointM, pt2 As PointM
                Me.TrianglePointMs(t, pt0, pt1, pt2)
                rt.ComputeCellsZNew(pt0, pt1, pt2, Sub(n As Integer, z As Single)
                                                       values(n) = z
                                                       RasterizedSomething = True
                                                   End Sub)
            Next
        End If
        Return RasterizedSomething
    End Function

    ''' <summary>
    ''' Same triangle walk, but each covered cell is marked True in mask and no entry is ever
    ''' cleared; True is returned once any cell was marked.
    ''' </summary>
    Public Function Rasterize(raster As RasterM, mask() As Boolean) As Boolean
        Dim RasterizedSomething As Boolean = False
        If raster.Overlaps(Me) Then
            Dim rt As New RasterizeTriangle(raster)
            For t As Integer = 0 To Me.Triangles.Count - 1
                Dim pt0 As PointM, pt1 As PointM, pt2 As PointM
                Me.TrianglePointMs(t, pt0, pt1, pt2)
                rt.ComputeCells(pt0, pt1, pt2, Sub(n As Integer)
                                                   mask(n) = True
                                                   RasterizedSomething = True
                                               End Sub)
            Next
        End If
        Return RasterizedSomething
    End Function

#End Region

    ''' <summary>
    ''' Clips triangle t against the rectangle extent, walking its edges p0-p1, p1-p2, p2-p0 in turn
    ''' and appending the clipped polygon's vertices to cx and cy through ClipPolygonAdd, with nc
    ''' counting them. Along each edge a parameter runs from 0 at its start to 1 at its end. The
    ''' code finds where the line crosses the rectangle's sides and adds crossing points, the edge
    ''' end or a rectangle corner as needed. Returns True when at least one vertex was produced.
    ''' </summary>
    Private Function ClipTriangle(t As Integer, extent As IExtent, ByRef nc As Integer, ByRef cx() As Double, ByRef cy() As Double) As Boolean
        Dim cliparea As IExtent = extent
        nc = 0
        Dim x0 As Double, x2 As Double, y0 As Double, y2 As Double

        For e As Integer = 0 To 2
            If e = 0 Then ' Edge P0-P1
                x0 = Me._pointM(Me.Triangles(t).p0).X
                y0 = Me._pointM(Me.Triangles(t).p0).Y
                x2 = Me._pointM(Me.Triangles(t).p1).X
                y2 = Me._pointM(Me.Triangles(t).p1).Y
            ElseIf e = 1 Then ' Edge P1-P2
                x0 = Me._pointM(Me.Triangles(t).p1).X
                y0 = Me._pointM(Me.Triangles(t).p1).Y
                x2 = Me._pointM(Me.Triangles(t).p2).X
                y2 = Me._pointM(Me.Triangles(t).p2).Y
            Else                            ' Edge P2-P0
                x0 = Me._pointM(Me.Triangles(t).p2).X
                y0 = Me._pointM(Me.Triangles(t).p2).Y
                x2 = Me._pointM(Me.Triangles(t).p0).X
                y2 = Me._pointM(Me.Triangles(t).p0).Y
            End If

            Dim dx As Double = x2 - x0 ' Vector d <= p0--p2
            Dim dy As Double = y2 - y0

            Dim zminx As Double, zmaxx As Double, zminy As Double, zmaxy As Double
            ' Clip Line By Cell Edges
            If dx > 0 Or (dx = 0 And x0 > cliparea.MaxX) Then
                zmaxx = cliparea.MinX : zminx = cliparea.MaxX
            Else
                zmaxx = cliparea.MaxX : zminx = cliparea.MinX
            End If
            If dy > 0 Or (dy = 0 And y0 > cliparea.MaxY) Then
                zmaxy = cliparea.MinY : zminy = cliparea.MaxY
            Else
                zmaxy = cliparea.MaxY : zminy = cliparea.MinY
            End If

            Dim tminx, tminy As Double
            ' With no X movement, Double.MinValue keeps the X crossing from deciding where the
            ' edge enters.
            If dx <> 0.0 Then
                tminx = (zmaxx - x0) / dx
            Else : tminx = Double.MinValue
            End If
            If dy <> 0.0 Then
                tminy = (zmaxy - y0) / dy
            Else : tminy = Double.MinValue
            End If

            Dim tstartBasis, tfinishBasis As Double
            ' tstartBasis is the earlier of the two entry-side crossings and tfinishBasis the
            ' later one, which is where the line actually gets inside the rectangle.
            If tminx < tminy Then
                tstartBasis = tminx : tfinishBasis = tminy
            Else
                tstartBasis = tminy : tfinishBasis = tminx
            End If

            ' The edge reaches at least one entry side before its end.
            If 1.0 >= tstartBasis Then
                ' When even the earlier entry crossing lies after the start, the corner formed by
                ' the two entry sides is added.
                If 0.0 < tstartBasis Then ' Starting point
                    ClipPolygonAdd(zmaxx, zmaxy, nc, cx, cy)
                End If

                If tfinishBasis <= 1.0 Then
                    Dim tmaxx, tmaxy, tfinishCandidate As Double
                    ' Exit parameters on the leaving sides. For an edge with no movement on an
                    ' axis, the value is Double.MaxValue when the edge lies within that axis's
                    ' range, so that axis never limits it, and Double.MinValue when it lies
                    ' outside, so it never gets inside.
                    If dx <> 0.0 Then
                        tmaxx = (zminx - x0) / dx
                    Else
                        If cliparea.MinX <= x0 And x0 <= cliparea.MaxX Then
                            tmaxx = Double.MaxValue
                        Else
                            tmaxx = Double.MinValue
                        End If
                    End If
                    If dy <> 0.0 Then
                        tmaxy = (zminy - y0) / dy
                    Else
                        If cliparea.MinY <= y0 And y0 <= cliparea.MaxY Then
                            tmaxy = Double.MaxValue
                        Else
                            tmaxy = Double.MinValue
                        End If
                    End If

                    ' The smaller exit parameter is where the line leaves the rectangle.
                    If tmaxx < tmaxy Then
                        tfinishCandidate = tmaxx
                    Else : tfinishCandidate = tmaxy
                    End If

                    ' Acts only when the entry or the exit lies after the edge start.
                    If 0.0 < tfinishBasis Or 0 < tfinishCandidate Then
                        ' Entry before exit: the edge actually passes through the rectangle.
                        If tfinishBasis <= tfinishCandidate Then
                            If 0.0 < tfinishBasis Then
                                ' The later entry crossing decides which side the entry point lies
                                ' on: an X-side entry keeps X at zmaxx and interpolates Y.
                                If tminx > tminy Then
                                    ClipPolygonAdd(zmaxx, y0 + tminx * dy, nc, cx, cy)
                                Else
                                    ClipPolygonAdd(x0 + tminy * dx, zmaxy, nc, cx, cy)
                                End If
                            End If
                            ' If the edge leaves before its end, the exit point goes on the exit
                            ' side; otherwise the edge ends inside and its end vertex is added.
                            If tfinishCandidate < 1.0 Then
                                If tmaxx < tmaxy Then
                                    ClipPolygonAdd(zminx, y0 + tmaxx * dy, nc, cx, cy)
                                Else
                                    ClipPolygonAdd(x0 + tmaxy * dx, zminy, nc, cx, cy)
                                End If

                            Else
                                ClipPolygonAdd(x2, y2, nc, cx, cy)
                            End If
                        ElseIf tminx > tminy Then
                            ClipPolygonAdd(zmaxx, zminy, nc, cx, cy)
                        Else
                            ClipPolygonAdd(zminx, zmaxy, nc, cx, cy)
                        End If

                    End If

                End If
            End If
        Next
        Return nc > 0
    End Function

    ''' <summary>
    ''' Writes at position nc and advances it. The arrays are not grown, so the caller must size cx
    ''' and cy for every vertex the clip can produce.
    ''' </summary>
    Private Sub ClipPolygonAdd(x As Double, y As Double, ByRef nc As Integer, ByRef cx() As Double, ByRef cy() As Double)
        cx(nc) = x : cy(nc) = y : nc += 1 ' Add point and Increment Point2s Count
    End Sub

    ''' <summary>
    ''' Only points whose z entry is exactly -9999 are looked up, and their original positions are
    ''' kept in subPtsIdxs so results land back in z at the right place. z must have at least
    ''' points.PointMCount entries; values of other points are never changed.
    ''' </summary>
    Public Sub ComputePointElevationsIfNoData(points As IPoints, z() As Single)
        Dim subPts As New PointMs
        Dim subPtsIdxs As New List(Of Integer)
        For p As Integer = 0 To points.PointMCount - 1
            If z(p) = -9999 Then
                subPts.Add(points.PointM(p))
                subPtsIdxs.Add(p)
            End If
        Next

        ComputePointElevationsInternal(subPts, subPtsIdxs, z)
    End Sub

    ''' <summary>
    ''' Looks up every point, with the identity mapping 0..PointMCount-1 from query index to z
    ''' index.
    ''' </summary>
    Public Sub ComputePointElevations(points As IPoints, z() As Single)
        ComputePointElevationsInternal(points, Enumerable.ToList(Enumerable.Range(0, points.PointMCount)), z)
    End Sub

    ''' <summary>
    ''' Query points are grouped by a DistinctSpatialIndex over their own extent. For each non-empty
    ''' group the triangle index returns candidate triangles. Each point takes its Z from the first
    ''' candidate whose bounding box contains it and whose TriangleShape.ComputeZ succeeds, and
    ''' points no triangle covers keep their z value. Example: with z = {5, -9999, 7, -9999}, query
    ''' indices 0 and 1 stand for z(1) and z(3).
    ''' </summary>
    Private Sub ComputePointElevationsInternal(subPts As IPoints, subPtsIdxs As List(Of Integer), z() As Single)
        If subPts IsNot Nothing AndAlso Me.TriangleCount <> 0 Then
            Me.EnsureTriangleSpatialIndex()
            If subPts.PointMCount <> 0 Then
                Dim di As New DistinctSpatialIndex(subPts.ComputeExtent, subPts.PointMCount - 1)
                di.AddRange(subPts)
                For b As Integer = 0 To di.Bins.Count - 1
                    Dim bin As List(Of Integer) = di.Bins(b)
                    If bin.Count <> 0 Then
                        ' bin holds indices into subPts; subPtsIdxs later turns them into
                        ' positions in z.
                        Dim pts As New PointMs(bin.Select(Function(idx) subPts.PointM(idx)))

                        Dim intersectingTriangles As List(Of Integer) = Me._triangleSpatialIndex.GetElementsAtPoints(pts, True)

                        ' One flag per point of this bin, so a point that already has a value is
                        ' not overwritten by a later triangle, for instance one sharing the edge
                        ' the point lies on.
                        Dim procesed(0 To bin.Count - 1) As Boolean

                        For Each intersectingTriangle As Integer In intersectingTriangles
                            For iPt As Integer = 0 To bin.Count - 1
                                If procesed(iPt) = False Then
                                    Dim pt As Integer = bin(iPt)
                                    ' A cheap bounding-box test comes before the exact ComputeZ
                                    ' lookup.
                                    If TriangleExtent(intersectingTriangle).Contains(subPts.PointM(pt)) Then
                                        Dim sh As TriangleShape = Me.TriangleShape(intersectingTriangle)
                                        Dim result As Double
                                        If sh.ComputeZ(subPts.PointM(pt), result) Then
                                            z(subPtsIdxs(pt)) = CSng(result)
                                            procesed(iPt) = True
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If 'If bin.Count<> 0
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one station-elevation profile per polyline by sampling the TIN where each polyline
    ''' segment crosses triangles. The work runs over ranges of polyline indices through
    ''' Utility.Parallel.SmartFor. Each iteration builds its own profile and writes only the slot
    ''' for its polyline. Invalid polylines, and those whose bounds miss the TIN, leave their slot
    ''' untouched; a non-empty result is merged into any profile already in the slot.
    ''' </summary>
    Public Sub ComputeProfiles(ByVal polylines As IList(Of Polyline), ByVal profiles() As Profile, Optional ByVal tolerance As Double = 0.0#)
        If polylines IsNot Nothing AndAlso Me.TriangleCount <> 0 Then
            Me.EnsureTriangleSpatialIndex()
            ' RasterizeSegment is built on the spatial index's own grid, so the cell number n it
            ' reports indexes Bins directly.
            Dim rs As New RasterizeSegment(Me._triangleSpatialIndex.Raster)
            Utility.Parallel.SmartFor(polylines.Count, Sub(start As Integer, fin As Integer)
                                                           For polylineIdx As Integer = start To fin
                                                               Dim pline As Polyline = polylines(polylineIdx)
                                                               If Polyline.IsValidPolyline(pline) AndAlso pline.MBROverlaps(Me) Then
                                                                   Dim profile As New Profile
                                                                   ' Distance along the polyline to the start of the
                                                                   ' current segment. It is advanced by every segment's
                                                                   ' length, including segments skipped for missing the
                                                                   ' TIN, so stations stay measured along the whole
                                                                   ' polyline.
                                                                   Dim stationOffset As Double = 0.0
                                                                   For s As Integer = 0 To pline.SegmentCount - 1
                                                                       Dim sgm As SegmentM = pline.Segment(s)
                                                                       If sgm.MBROverlaps(Me) Then
                                                                           ' Visits each grid cell the segment passes through.
                                                                           ' A triangle filed under several of those cells is
                                                                           ' sampled once per cell, so duplicate stations can
                                                                           ' arise; the sort and filter below handle them.
                                                                           rs.ComputeCells(sgm, Sub(n As Integer)
                                                                                                    Dim bin As List(Of Integer) = Me._triangleSpatialIndex.Bins(n)
                                                                                                    ' Cells with no triangles have no list.
                                                                                                    If bin IsNot Nothing Then
                                                                                                        For Each t As Integer In bin
                                                                                                            Dim ts As TriangleShape = Me.TriangleShape(t)
                                                                                                            Dim pz0 As Double
                                                                                                            ' Segment ends are sampled only when they fall
                                                                                                            ' inside the triangle.
                                                                                                            If ts.ComputeZ(sgm.A, pz0) Then
                                                                                                                profile.Add(stationOffset, pz0)
                                                                                                            End If

                                                                                                            Dim pz1 As Double
                                                                                                            If ts.ComputeZ(sgm.B, pz1) Then
                                                                                                                profile.Add(stationOffset + sgm.Length, pz1)
                                                                                                            End If
                                                                                                            For e012 As Integer = 0 To 2
                                                                                                                Dim ets As SegmentM = Me.TriangleEdgeSegment(t, e012)
                                                                                                                Dim px, py, fs, fm As Double
                                                                                                                ' Each crossing of the segment with a triangle edge,
                                                                                                                ' found with tolerance 1e-6; fm is the fraction
                                                                                                                ' along the triangle edge. The station is the offset
                                                                                                                ' plus the distance from the segment start. Example:
                                                                                                                ' with segments of length 10 and 5, a crossing 3
                                                                                                                ' units into the second gives station 13.
                                                                                                                If sgm.Intersects(ets, px, py, fs, fm, 0.000001) Then
                                                                                                                    Dim pkm As Double = stationOffset + sgm.A.DistanceTo(px, py)
                                                                                                                    ' Elevation is interpolated along the triangle edge,
                                                                                                                    ' using the Z carried by TriangleEdgeSegment.
                                                                                                                    Dim pz As Double = ets.PointAtFraction(fm).Z
                                                                                                                    profile.Add(pkm, pz)
                                                                                                                End If
                                                                                                            Next
                                                                                                        Next
                                                                                                    End If
                                                                                                End Sub)
                                                                       End If

                                                                       stationOffset += sgm.Length

                                                                   Next

                                                                   ' Samples arrive in cell order, so they are sorted
                                                                   ' by station before Filter thins them, with the
                                                                   ' tolerance passed as a Single.
                                                                   If profile.Count > 0 Then
                                                                       profile.SortByStation()
                                                                       Dim fp As Profile
                                                                       fp = profile.Filter(CSng(tolerance))
                                                                       If fp.Count > 0 Then
                                                                           ' An existing profile in the slot gets the new
                                                                           ' points appended and is sorted again.
                                                                           If profiles(polylineIdx) Is Nothing Then
                                                                               profiles(polylineIdx) = fp
                                                                           Else
                                                                               profiles(polylineIdx).AddRange(fp)
                                                                               profiles(polylineIdx).SortByStation()
                                                                           End If
                                                                       End If
                                                                   End If
                                                               End If
                                                           Next
                                                       End Sub, 256)
        End If
    End Sub
    ''' <summary>
    ''' Performs the same cell walk, sampling, sorting, filtering and merging as ComputeProfiles,
    ''' polyline by polyline, and writes into profiles the same way.
    ''' </summary>
    Public Sub ComputeProfileSubsections(ByVal polylines As IList(Of Polyline), ByVal profiles() As Profile, ByVal subsections As List(Of Tuple(Of Double, Double)), Optional ByVal tolerance As Double = 0.0#)
        If polylines IsNot Nothing AndAlso Me.TriangleCount <> 0 Then
            Me.EnsureTriangleSpatialIndex()
            Dim rs As New RasterizeSegment(Me._triangleSpatialIndex.Raster)
            Utility.Parallel.SmartFor(polylines.Count, Sub(start As Integer, fin As Integer)
                                                           For polylineIdx As Integer = start To fin
                                                               Dim pline As Polyline = polylines(polylineIdx)
                                                               If Polyline.IsValidPolyline(pline) AndAlso pline.MBROverlaps(Me) Then
                                                                   Dim profile As New Profile
                                                                   Dim stationOffset As Double = 0.0
                                                                   For s As Integer = 0 To pline.SegmentCount - 1
                                                                       Dim sgm As SegmentM = pline.Segment(s)
                                                                       If sgm.MBROverlaps(Me) Then
                                                                           rs.ComputeCells(sgm, Sub(n As Integer)
                                                                                                    Dim bin As List(Of Integer) = Me._triangleSpatialIndex.Bins(n)
                                                                                                    If bin IsNot Nothing Then
                                                                                                        For Each t As Integer In bin
                                                                                                            Dim ts As TriangleShape = Me.TriangleShape(t)
                                                                                                            Dim pz0 As Double
                                                                                                            If ts.ComputeZ(sgm.A, pz0) Then
                                                                                                                profile.Add(stationOffset, pz0)
                                                                                                            End If

                                                                                                            Dim pz1 As Double
                                                                                                            If ts.ComputeZ(sgm.B, pz1) Then
                                                                                                                profile.Add(stationOffset + sgm.Length, pz1)
                                                                                                            End If
                                                                                                            For e012 As Integer = 0 To 2
                                                                                                                Dim ets As SegmentM = Me.TriangleEdgeSegment(t, e012)
                                                                                                                Dim px, py, fs, fm As Double
                                                                                                                If sgm.Intersects(ets, px, py, fs, fm, 0.000001) Then
                                                                                                                    Dim pkm As Double = stationOffset + sgm.A.DistanceTo(px, py)
                                                                                                                    Dim pz As Double = ets.PointAtFraction(fm).Z
                                                                                                                    profile.Add(pkm, pz)
                                                                                                                End If
                                                                                                            Next
                                                                                                        Next
                                                                                                    End If
                                                                                                End Sub)
                                                                       End If

                                                                       stationOffset += sgm.Length

                                                                   Next

                                                                   If profile.Count > 0 Then
                                                                       profile.SortByStation()
                                                                       Dim fp As Profile
                                                                       fp = profile.Filter(CSng(tolerance))
                                                                       If fp.Count > 0 Then
                                                                           If profiles(polylineIdx) Is Nothing Then
                                                                               profiles(polylineIdx) = fp
                                                                           Else
                                                                               profiles(polylineIdx).AddRange(fp)
                                                                               profiles(polylineIdx).SortByStation()
                                                                           End If
                                                                       End If
                                                                   End If
                                                               End If
                                                           Next
                                                       End Sub, 256)
        End If
    End Sub

    ''' <summary>
    ''' Built once over the extent of all points, with each triangle added under its bounding box.
    ''' SetZ leaves X and Y alone, so the index stays valid after it.
    ''' </summary>
    Public Sub EnsureTriangleSpatialIndex()
        If _triangleSpatialIndex Is Nothing Then
            Dim e As New Extent(Me.MaxX, Me.MinX, Me.MaxY, Me.MinY)
            _triangleSpatialIndex = New SpatialIndex(Of Integer)(e, 4096)
            For t As Integer = 0 To Me.Triangles.Count - 1
                Me._triangleSpatialIndex.Add(Me.TriangleExtent(t), t)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached index itself, building it first if needed, so callers share one instance
    ''' with this Tin.
    ''' </summary>
    Public Function GetTriangleSpatialIndex() As SpatialIndex(Of Integer)
        EnsureTriangleSpatialIndex()
        Return _triangleSpatialIndex
    End Function


    ''' <summary>
    ''' New Tin with Z and M exchanged on a copy of the points; this Tin is unchanged.
    ''' </summary>
    Public Function SwapZM() As Tin
        Dim pts As New PointMs
        CopyTo(pts)
        pts.SwapZM()
        Return New Tin(pts, Me.Triangles)
    End Function

    ''' <summary>
    ''' Copies the points, fills the NaN entries of the Z array through SolveLaplaceValues and
    ''' returns a new Tin with those Z values. Returns Nothing when the solve reports Crashed. This
    ''' Tin's points are not changed.
    ''' </summary>
    Public Function SolveLaplaceZ() As Tin
        Dim pts As New PointMs
        CopyTo(pts)
        Dim z() As Double = pts.GetZ
        If Me.SolveLaplaceValues(z) Then
            pts.SetZ(z)
            Return New Tin(pts, Me.Triangles)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same as SolveLaplaceZ, on M values.
    ''' </summary>
    Public Function SolveLaplaceM() As Tin
        Dim pts As New PointMs
        CopyTo(pts)
        Dim m() As Double = pts.GetM
        If Me.SolveLaplaceValues(m) Then
            pts.SetM(m)
            Return New Tin(pts, Me.Triangles)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Z is solved first and M only when Z succeeds; LaplaceConvergence then reflects the last
    ''' solve that ran.
    ''' </summary>
    Public Function SolveLaplaceZM() As Tin
        Dim pts As New PointMs
        CopyTo(pts)
        Dim z() As Double = pts.GetZ
        Dim m() As Double = pts.GetM
        If Me.SolveLaplaceValues(z) AndAlso Me.SolveLaplaceValues(m) Then
            pts.SetZM(z, m)
            Return New Tin(pts, Me.Triangles)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' v is filled in place, so the caller's array sees its NaN entries replaced. It must hold one
    ''' value per point, and it becomes the new Tin's Z.
    ''' </summary>
    Public Function SolveLaplace(v() As Double) As Tin
        If Me.SolveLaplaceValues(v) Then
            Dim pts As New PointMs
            CopyTo(pts)
            pts.SetZ(v)
            Return New Tin(pts, Me.Triangles)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Outcome of the most recent SolveLaplaceValues; NoUnknowns when no point needed solving.
    ''' </summary>
    Private _laplaceConvergence As SparseSolver.enumConvergenceResult
    Public ReadOnly Property LaplaceConvergence As SparseSolver.enumConvergenceResult
        Get
            Return _laplaceConvergence
        End Get
    End Property

    ''' <summary>
    ''' Fills the NaN entries of v by harmonic interpolation of the known values. Each unknown row
    ''' balances to v_p = Σ w_j v_j / Σ w_j over the point's mesh neighbours, with weights taken
    ''' from the linear-element stiffness of the surrounding triangles. Known values are kept and
    ''' results are clamped to the known range. False is returned only when the solver reports
    ''' Crashed, and v must hold one value per point.
    ''' </summary>
    Public Function SolveLaplaceValues(v() As Double) As Boolean
        Dim startTicks As Int32 = Environment.TickCount
        Dim tempPoint2s(0 To Me._pointM.Count - 1) As List(Of Integer)
        Dim tempWeights(0 To Me._pointM.Count - 1) As List(Of Double)
        For p As Integer = 0 To Me._pointM.Count - 1
            tempPoint2s(p) = New List(Of Integer)
            tempWeights(p) = New List(Of Double)
        Next
        For t As Integer = 0 To Me.Triangles.Count - 1
            ' Only the triangle's planar vertex positions are used.
            Dim ax As Double = Me._pointM(Me.Triangles(t).Point(0)).X, ay As Double = Me._pointM(Me.Triangles(t).Point(0)).Y
            Dim bx As Double = Me._pointM(Me.Triangles(t).Point(1)).X, by As Double = Me._pointM(Me.Triangles(t).Point(1)).Y
            Dim cx As Double = Me._pointM(Me.Triangles(t).Point(2)).X, cy As Double = Me._pointM(Me.Triangles(t).Point(2)).Y
            ' pdx and pdy hold, for each vertex, the coordinate differences of the opposite edge,
            ' which are the gradient terms of the linear basis function. Example: a (0,0), b
            ' (1,0), c (0,1) give pdx = (−1, 1, 0) and pdy = (1, 0, −1).
            Dim pdx(0 To 2) As Double, pdy(0 To 2) As Double
            pdx(0) = by - cy : pdx(1) = cy - ay : pdx(2) = ay - by
            pdy(0) = bx - cx : pdy(1) = cx - ax : pdy(2) = ax - bx
            ' Stiffness Matrix M xx
            Dim area As Double = Me.TriangleArea(t) * 0.5
            ' area is half the triangle's plan area. This common factor scales every weight
            ' equally and leaves the solved values unchanged, because unknown rows balance to
            ' zero, and zero-area triangles add nothing. Example: the triangle above has
            ' TriangleArea 0.5, so area is 0.25. Pairs a-b and a-c get (−1·1 + 1·0)/0.25 = −4 and
            ' (−1·0 + 1·(−1))/0.25 = −4, and b-c gets 0.
            If area <> 0.0 Then
                For Pa As Integer = 0 To 2
                    Dim p0 As Integer = Me.Triangles(t).Point(Pa)
                    For Pb As Integer = 0 To 2
                        If Pa <> Pb Then
                            Dim p1 As Integer = Me.Triangles(t).Point(Pb)
                            ' Entries are kept per ordered pair (p0, p1), and weights from every
                            ' triangle sharing the pair add up in the same slot, so both
                            ' directions of an edge get the same total.
                            Dim e As Integer = tempPoint2s(p0).IndexOf(p1)
                            If e = -1 Then
                                e = tempPoint2s(p0).Count
                                tempPoint2s(p0).Add(p1)
                                tempWeights(p0).Add(0.0)
                            End If
                            tempWeights(p0)(e) += ((pdx(Pa) * pdx(Pb)) + (pdy(Pa) * pdy(Pb))) / area
                        End If
                    Next
                Next
            End If
        Next
        ' totEls counts all off-diagonal entries across all rows.
        Dim totEls As Integer = 0
        For p As Integer = 0 To Me._pointM.Count - 1
            totEls += tempPoint2s(p).Count
        Next
        Dim xj As Integer = Me._pointM.Count
        Dim X(0 To xj - 1) As Double
        ' Combined sparse layout. Positions 0 to xj − 1 of M hold the diagonal, and Rp(0..xj) hold
        ' the row start positions. From position xj + 1 on, each off-diagonal value sits in M with
        ' its column index in Rp at the same position, and position xj of M is not used. Example:
        ' three points with two neighbours each give Rp(0..3) = 4, 6, 8, 10 and arrays of length
        ' 10.
        Dim Rp(0 To xj + totEls) As Integer
        Dim M(0 To xj + totEls) As Double
        Dim B(0 To xj - 1) As Double
        Rp(0) = xj + 1
        Dim ii As Integer = xj + 1
        For ip As Integer = 0 To Me._pointM.Count - 1
            Dim m00 As Double = 0.0
            For icol As Integer = 0 To tempPoint2s(ip).Count - 1
                M(ii) = tempWeights(ip)(icol)
                m00 += M(ii)
                Rp(ii) = tempPoint2s(ip)(icol)
                ii += 1
            Next
            ' The diagonal is minus the row's off-diagonal sum, so every row sums to zero and a
            ' constant field satisfies it. Example: the right-angle vertex above, with weights −4
            ' and −4, gets 8.
            M(ip) = -m00
            Rp(ip + 1) = ii
        Next
        ' NaN values fail both comparisons, so the range comes from known values only.
        Dim vMin As Double = Double.MaxValue, vMax As Double = Double.MinValue
        For p As Integer = 0 To Me._pointM.Count - 1
            If v(p) < vMin Then vMin = v(p)
            If v(p) > vMax Then vMax = v(p)
        Next
        ' vMid is the starting entry in B for each unknown point.
        Dim vMid As Double = (vMin + vMax) * 0.5
        Dim validPointsCount As Integer = 0
        For p As Integer = 0 To Me._pointM.Count - 1
            ' A point in no non-degenerate triangle gets an identity row with zeros and is not
            ' counted as valid, so any such point keeps the solver running even when v has no NaN.
            If tempPoint2s(p).Count = 0 Then
                X(p) = 0 : B(p) = 0 : M(p) = 1.0
            ElseIf Double.IsNaN(v(p)) Then
                X(p) = 0 : B(p) = vMid
            Else
                ' Known point: the row becomes identity with its off-diagonals zeroed, pinning the
                ' point to v(p) in both X and B.
                X(p) = v(p) : B(p) = v(p) : M(p) = 1.0
                For ii = Rp(p) To Rp(p + 1) - 1
                    M(ii) = 0.0
                Next
                validPointsCount += 1
            End If
        Next

        ' Every point is known, so the solver is skipped and v is returned as it came in.
        If validPointsCount = xj Then
            Me._laplaceConvergence = SparseSolver.enumConvergenceResult.NoUnknowns
            Return True
        End If

        Dim sm As New SparseSolver
        sm.SetSparseMatrix(xj, Rp, M)
        ' The tolerance is one millionth of the known range, or 1e-6 when the range is flat.
        ' Example: values from 100 to 200 give 1e-4.
        Dim epsilon As Double = (vMax - vMin) * 1.0E-06
        If epsilon = 0.0 Then epsilon = 1e-06
        ' The solved values are read back from B.
        Me._laplaceConvergence = sm.SolveMatrix(X, epsilon, B, 0)

        ' Only NaN entries are written, each clamped into [vMin, vMax]. Example: with a known
        ' range of 100 to 200, a solved 203 is stored as 200.
        For p As Integer = 0 To Me._pointM.Count - 1
            If Double.IsNaN(v(p)) Then
                If B(p) < vMin Then
                    v(p) = vMin
                ElseIf B(p) > vMax Then
                    v(p) = vMax
                Else
                    v(p) = B(p)
                End If
            End If
        Next

        ' Any result other than Crashed returns True with the values already written;
        ' LaplaceConvergence holds the detailed result.
        If Me._laplaceConvergence = SparseSolver.enumConvergenceResult.Crashed Then
            Return False
        Else : Return True
        End If
    End Function


    ''' <summary>
    ''' PointM is handled as a value here: the element is read out, changed and stored back. Clears
    ''' the Z statistics and the inherited extent cache. M statistics, area and the triangle index
    ''' are left as they are, since X, Y and M do not change.
    ''' </summary>
    Public Sub SetZ(idx As Integer, value As Single)
        Dim p As PointM = Me._pointM(idx)
        p.Z = value
        Me._pointM(idx) = p
        _surfaceStatisticsZ = Nothing
        _extent = Nothing
    End Sub
    ''' <summary>
    ''' values must have exactly one entry per point; otherwise ArgumentException is thrown before
    ''' any point changes. The same caches as in the single-point SetZ are cleared afterwards.
    ''' </summary>
    Public Sub SetZ(values As IList(Of Single))
        If values Is Nothing OrElse values.Count <> Me._pointM.Count Then
            Throw New ArgumentException("Set Z Values incorrect length")
        End If
        For idx As Integer = 0 To values.Count - 1
            Dim p As PointM = Me._pointM(idx)
            p.Z = values(idx)
            Me._pointM(idx) = p
        Next
        _surfaceStatisticsZ = Nothing
        _extent = Nothing
    End Sub

    ''' <summary>
    ''' Wraps this Tin as the only feature of a new TinFeatureLayer and saves it under shpFilename.
    ''' </summary>
    Public Sub DebugExportShapefile(shpFilename As String)
        Dim flayer As New TinFeatureLayer("newlayer")
        flayer.AddFeature(Me)
        flayer.SourceFilename = shpFilename
        flayer.Save()
    End Sub

End Class
