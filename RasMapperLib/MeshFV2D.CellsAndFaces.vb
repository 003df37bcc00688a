' Reads and reshapes the cells, faces and facepoints of a 2D mesh. A cell holds a list of face
' indices; a face holds two facepoints (fpA, fpB), the cells on either side (cellA, cellB) and
' optional internal points; a facepoint holds the faces that meet at it. Most methods build a
' cell's outline by walking its faces in stored order, flipping each face whose cellA is not the
' cell. A cell with a single face is treated as virtual. Other members report counts and status,
' look up neighbours, trace a polyline onto mesh faces, and copy line vertices onto faces as
' internal points.
Imports Utility.Extensions

Partial Public Class MeshFV2D
    Inherits RasMapperLib.Feature


#Region "Variable Declarations"

    'Includes a value that longer algorithms update internally
#End Region

    ''' <summary>
    ''' fpsMoved maps a facepoint index to a pair of part index and vertex index within lines, and
    ''' the second dictionary gives fallback pairs. A face gets new internal points only when
    ''' neither side is the perimeter and both of its facepoints are in fpsMoved.
    ''' </summary>
    Private Sub EnforceInternalPoints(ByVal lines As Polyline, ByVal fpsMoved As Dictionary(Of Integer, Tuple(Of Integer, Integer)), Optional ByVal fpsMovedSecondPass As Dictionary(Of Integer, Tuple(Of Integer, Integer)) = Nothing)
        For fIdx As Integer = 0 To Faces.Count - 1
            Dim face As Mesh.Face = Faces(fIdx)
            If Not face.IsNull() AndAlso Not FaceIsPerimeter(fIdx) AndAlso fpsMoved.ContainsKey(face.fpA) AndAlso fpsMoved.ContainsKey(face.fpB) Then
                Dim moveA As Tuple(Of Integer, Integer) = fpsMoved(face.fpA)
                Dim moveB As Tuple(Of Integer, Integer) = fpsMoved(face.fpB)
                ' The two ends lie on different parts. A second-pass entry can substitute for one
                ' end, but only if it lands on the other end's part. Otherwise the face is left as
                ' it is.
                If moveA.Item1 <> moveB.Item1 Then
                    If fpsMovedSecondPass Is Nothing Then
                        Continue For
                    End If
                    If fpsMovedSecondPass.ContainsKey(face.fpA) Then
                        Dim secondA As Tuple(Of Integer, Integer) = fpsMovedSecondPass(face.fpA)
                        If secondA.Item1 <> moveB.Item1 Then
                            Continue For
                        End If
                        moveA = secondA
                    Else
                        If Not fpsMovedSecondPass.ContainsKey(face.fpB) Then
                            Continue For
                        End If
                        Dim secondB As Tuple(Of Integer, Integer) = fpsMovedSecondPass(face.fpB)
                        If secondB.Item1 <> moveA.Item1 Then
                            Continue For
                        End If
                        moveB = secondB
                    End If
                End If
                ' Equal vertex indices mean both ends sit on the same vertex, so the face is left
                ' unchanged.
                If moveA.Item2 <> moveB.Item2 Then
                    If moveA.Item2 < moveB.Item2 Then
                        Dim pts As New List(Of PointM)
                        ' The segments run from the lower vertex index to the higher one, and each
                        ' contributes its B end. For example, moveA = (2, 3) and moveB = (2, 6)
                        ' read segments 3, 4 and 5 of part 2. Segments shorter than 1e-6 are
                        ' skipped so that no duplicate points are added.
                        For j As Integer = moveA.Item2 To moveB.Item2 - 1
                            Dim seg As SegmentM = lines.PartSegment(moveA.Item1, j)
                            If Not (seg.A.DistanceTo(seg.B) < 0.000001) Then
                                pts.Add(seg.B)
                            End If
                        Next
                        face.InternalPoints = New PointMs
                        face.InternalPoints.AddRange(pts)
                    Else
                        Dim pts As New List(Of PointM)
                        ' This reads the same segments as the branch above but adds them reversed,
                        ' so the list still runs from the fpA end toward the fpB end. It uses
                        ' moveA's part, which matches moveB's part after the reconciliation step.
                        For j As Integer = moveB.Item2 To moveA.Item2 - 1
                            Dim seg As SegmentM = lines.PartSegment(moveA.Item1, j)
                            If Not (seg.A.DistanceTo(seg.B) < 0.000001) Then
                                pts.Add(seg.B)
                            End If
                        Next
                        face.InternalPoints = New PointMs
                        face.InternalPoints.AddRangeReverse(pts)
                    End If
                    ' The last collected point usually coincides with an end facepoint. Any point
                    ' within 1e-6 of fpA at the front, or of fpB at the back, is dropped so the
                    ' face's end points are not repeated.
                    If face.InternalPoints.Count > 0 Then
                        Dim firstPt As PointM = face.InternalPoints.First
                        Dim fpA As Mesh.FacePoint = FacePoints(face.fpA)
                        If firstPt.DistanceTo(fpA.Point) < 0.000001 Then
                            face.InternalPoints.RemoveAt(0)
                        End If
                        If face.InternalPoints.Count > 0 Then
                            Dim lastPt As PointM = face.InternalPoints.Last
                            If lastPt.DistanceTo(FacePoints(face.fpB).Point) < 0.000001 Then
                                face.InternalPoints.RemoveAt(face.InternalPoints.Count - 1)
                            End If
                        End If
                    End If
                    ' If either adjacent cell fails ValidateCell with the new shape, the face's
                    ' internal points are cleared to Nothing.
                    If Not ValidateCell(face.cellA) OrElse Not ValidateCell(face.cellB) Then
                        face.InternalPoints = Nothing
                    End If
                End If
            End If
        Next
    End Sub

#Region "Cell Related Properties"

    'May be partial or fully corrected because of perimeter errors.  The number of
    'points in this polygon does not include points outside the cell perimeter.
    Public ReadOnly Property Perimeter() As Polygon
        Get
            Return _perimeter
        End Get
    End Property

    Public ReadOnly Property CellCount() As Integer
        Get
            ' When there are no cells this returns 0 instead of throwing.
            If Not (_cells Is Nothing) Then
                Return _cells.Count
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' The result is the index of the first virtual cell, so it counts only the cells that come
    ''' before it. For example, if cells 0 to 99 have several faces and cell 100 has one, the result
    ''' is 100.
    ''' </summary>
    Public ReadOnly Property NonVirtualCellCount() As Integer
        Get
            ' -1 marks a value that has not been computed yet. Once computed, the result is cached
            ' in _virtCellCt and the cells are not scanned again.
            If _virtCellCt <> -1 Then
                Return _virtCellCt
            End If
            ' An empty or missing cell list returns 0 without filling the cache.
            If _cells.IsNullOrEmpty Then
                Return 0
            End If
            For i As Integer = 0 To _cells.Count - 1
                If CellIsVirtual(i) = True Then
                    _virtCellCt = i
                    Exit For
                End If
            Next
            ' No virtual cell was found, so every cell counts.
            If _virtCellCt = -1 Then
                _virtCellCt = _cells.Count
            End If
            Return _virtCellCt
        End Get
    End Property

    Public ReadOnly Property FacePointCount() As Integer
        Get
            If Not (FacePoints Is Nothing) Then
                Return FacePoints.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property FaceCount() As Integer
        Get
            If Not (Faces Is Nothing) Then
                Return Faces.Count
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property StatusMessage() As String
        Get
            Return _statusMessage
        End Get
    End Property

    'Indexes of cells with more points than are currently allowed for mesh completion.
    Public ReadOnly Property BadIndexes() As List(Of Integer)
        Get
            Return _badIndexes
        End Get
    End Property

    Public ReadOnly Property MeshCompletionState() As RasMapperLib.Mesh.MeshStatus
        Get
            Return _meshCompletionState
        End Get
    End Property

    Public ReadOnly Property IsReadable() As Boolean
        Get
            ' A complete mesh is readable. Generation failures such as too few cells, points
            ' outside the perimeter or duplicate points are not. A perimeter connection error is
            ' readable unless FatalPerimeterError is set. The listed size, connectivity and area
            ' errors still count as readable. Any status not listed here is unreadable.
            If MeshCompletionState = Mesh.MeshStatus.Complete Then
                Return True
            End If
            If MeshCompletionState = Mesh.MeshStatus.NoGenerationAttempted Then
                Return False
            End If
            If MeshCompletionState = Mesh.MeshStatus.FewerThanMinNumCells Then
                Return False
            End If
            If MeshCompletionState = Mesh.MeshStatus.PointsOutsidePerimeter Then
                Return False
            End If
            If MeshCompletionState = Mesh.MeshStatus.DuplicatePoints Then
                Return False
            End If
            If MeshCompletionState = Mesh.MeshStatus.FacePerimeterConnectionError Then
                Return Not FatalPerimeterError
            End If
            If MeshCompletionState = Mesh.MeshStatus.MaxFacesPerCellExceeded Then
                Return True
            End If
            If MeshCompletionState = Mesh.MeshStatus.MaxFacesPerFacepointExceeded Then
                Return True
            End If
            If MeshCompletionState = Mesh.MeshStatus.CellAreaTotalError Then
                Return True
            End If
            If MeshCompletionState = Mesh.MeshStatus.DisconnectedGraphs Then
                Return True
            End If
            If MeshCompletionState = Mesh.MeshStatus.MinFaceLenError Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property CellMaximumIndex() As Integer
        Get
            Return _cellMaximumAreaIndex
        End Get
    End Property

    Public ReadOnly Property CellMaximumSize() As Double
        Get
            Return _cellMaximumArea
        End Get
    End Property

    Public ReadOnly Property CellMinimumSize() As Double
        Get
            Return _cellMinimumArea
        End Get
    End Property

    Public ReadOnly Property CellAverageSize() As Double
        Get
            Return _cellAverageArea
        End Get
    End Property

    Public ReadOnly Property AreaTolerance() As Double
        Get
            ' The tolerance scales with the smallest cell. For example, a minimum area of 100
            ' gives 0.01.
            Return CellMinimumSize / 10000
        End Get
    End Property

    Public ReadOnly Property LengthTolerance() As Double
        Get
            ' The square root turns an area into a length. For example, a minimum area of 100
            ' gives 10 * MinFaceLenUS.
            Return System.Math.Sqrt(CellMinimumSize) * MinFaceLenUS
        End Get
    End Property

    'Gets the cell with the specified index.  Cells are returned by value, not by reference.
    Public Function Cell(ByVal index As Integer) As Mesh.Cell
        Return _cells(index)
    End Function

    'Sets the cell minimum elevation, but not the face minimum elevation
    Public Sub SetCellMinElevation(ByVal index As Integer, ByVal minElev As Single)
        ' The cell is copied out, changed and stored back, so the new elevation lands in _cells.
        ' Face elevations are left untouched.
        Dim temp As RasMapperLib.Mesh.Cell
        temp = _cells(index)
        temp.MinimumElevation = minElev
        _cells(index) = temp
    End Sub

    Public Function CellIsVirtual(ByVal cIdx As Integer) As Boolean
        ' A negative index is reported as not virtual instead of being used to index _cells.
        If cIdx < 0 Then
            Return False
        End If
        If _cells(cIdx).Faces.Count = 1 Then
            Return True
        End If
        Return False
    End Function

    Public Function CellIsPerimeter(ByVal cIdx As Integer) As Boolean
        With _cells(cIdx)
            ' Virtual cells count as perimeter cells. Otherwise the cell is on the perimeter if
            ' any of its faces is.
            If .Faces.Count = 1 Then
                Return True
            End If
            For Each f As Integer In .Faces
                If FaceIsPerimeter(f) Then
                    Return True
                End If
            Next
        End With
        Return False
    End Function

    Public Function CellFacesCount(ByVal c As Integer) As Integer
        Return _cells(c).Faces.Count
    End Function

    Public Function CellFaces(ByVal c As Integer) As Integer()
        Return _cells(c).Faces.ToArray
    End Function

    Public Function CellExtent(ByVal c As Integer) As Extent
        ' Returns Nothing when CellPolygonPoints has no points for the cell.
        Return (CellPolygonPoints(c)?.ComputeExtent)
    End Function

    Public Function CellMinimumElevation(ByVal c As Integer) As Single
        ' Until CellMinimumElevationSet(True) has been called, every cell reports NaN, whatever
        ' value is stored in the cell.
        If Not _cellMinimumElevationSet Then
            Return Single.NaN
        Else
            Return _cells(c).MinimumElevation
        End If
    End Function

    Public Sub CellMinimumElevationSet(ByVal value As Boolean)
        _cellMinimumElevationSet = value
    End Sub

    Public Function IsCellMinimumElevationSet() As Boolean
        Return _cellMinimumElevationSet
    End Function

    Public Function CellPolygon(ByVal c As Integer) As Polygon
        Return New Polygon(Me.CellPolygonPoints(c))
    End Function

    Public Function CellPolyline(ByVal c As Integer) As Polyline
        Return New Polyline(Me.CellPolygonPoints(c))
    End Function

    Public Function CellPolygonArea(ByVal c As Integer) As Double
        Dim ra As PointMs = Me.CellPolygonPoints(c)
        If ra Is Nothing Then
            Return 0
        End If
        ' ComputeArea returns a signed area, and its sign depends on the reversed winding that
        ' CellPolygonPoints produces. The negation flips that sign. A cell with no outline reports
        ' 0.
        Return -ra.ComputeArea
    End Function

    Private Function CellPolygonPoints(ByVal c As Integer) As PointMs
        ' An index past the end of the array, or a cell with no faces, yields Nothing rather than
        ' throwing.
        If c >= _cells.Length Then
            Return Nothing
        End If
        Dim ce As Mesh.Cell = _cells(c)
        Dim points As New PointMs

        If ce.Faces Is Nothing OrElse ce.Faces.Count = 0 Then
            Return Nothing
        End If

        ' A single-face (virtual) cell has no enclosed area. Its ring goes out along the face and
        ' back: fpA, the internal points, fpB, then the internal points reversed.
        If ce.Faces.Count = 1 Then
            Dim f As Mesh.Face = Faces(ce.Faces(0))
            points.Add(New PointM(FacePoints(f.fpA).Point))
            If Not f.InternalPoints Is Nothing Then
                points.AddRange(f.InternalPoints)
            End If
            points.Add(New PointM(FacePoints(f.fpB).Point))
            If Not f.InternalPoints Is Nothing Then
                points.AddRangeReverse(f.InternalPoints)
            End If
            Return points
        End If

        ' Only the first face adds its starting point. Each later face adds its internal points
        ' and far end, because its start is the previous face's end. For example, f0 has cellA = c
        ' and facepoints 1→2, f1 has cellB = c and facepoints 3→2, and f2 has cellA = c and
        ' facepoints 3→1. These give [1, 2, 3, 1], which the reversal at the end turns into [1, 3,
        ' 2, 1], a ring closed on its start point.
        For i As Integer = 0 To ce.Faces.Count - 1
            Dim f As Mesh.Face = Faces(ce.Faces(i))
            If c = f.cellA Then
                If i = 0 Then
                    points.Add(New PointM(FacePoints(f.fpA).Point))
                End If
                If Not f.InternalPoints Is Nothing Then
                    points.AddRange(f.InternalPoints)
                End If
                points.Add(New PointM(FacePoints(f.fpB).Point))
            Else
                If i = 0 Then
                    ' A missing (-1) facepoint on the first face skips that face completely,
                    ' including its internal points. The next face then supplies no starting
                    ' point.
                    If f.fpB = -1 Then
                        Continue For
                    End If
                    points.Add(New PointM(FacePoints(f.fpB).Point))
                End If
                If Not f.InternalPoints Is Nothing Then
                    points.AddRangeReverse(f.InternalPoints)
                End If
                If f.fpA <> -1 Then
                    points.Add(New PointM(FacePoints(f.fpA).Point))
                End If
            End If
        Next
        ' The reversal flips the orientation of the finished ring. CellPolygonArea's sign depends
        ' on this order.
        points.Reverse()

        Return points
    End Function

    Public Function CellSegmentList(ByVal c As Integer) As List(Of SegmentM)
        Dim points As New List(Of SegmentM)
        Dim ce As Mesh.Cell = _cells(c)
        ' Unlike the polygon methods, each face is walked from fpA to fpB whichever side the cell
        ' is on. The segments are therefore not oriented around the cell. A face with n internal
        ' points yields n + 1 segments.
        For i As Integer = 0 To ce.Faces.Count - 1
            Dim f As Integer = ce.Faces(i)
            Dim face As Mesh.Face = Faces(f)
            Dim seg As SegmentM
            seg.A = FacePoints(face.fpA).PointM
            If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
                seg.B = FacePoints(face.fpB).PointM
                points.Add(seg)
            Else
                seg.B = face.InternalPoints(0)
                points.Add(seg)
                For j As Integer = 0 To face.InternalPoints.Count - 2
                    seg.A = face.InternalPoints(j)
                    seg.B = face.InternalPoints(j + 1)
                    points.Add(seg)
                Next
                seg.A = face.InternalPoints.Last
                seg.B = FacePoints(face.fpB).PointM
                points.Add(seg)
            End If
        Next
        Return points
    End Function


    Public Function CellSegment2DoubleList(ByVal c As Integer) As List(Of Mesh.Segment2Double)
        Dim points As New List(Of Mesh.Segment2Double)
        Dim ce As Mesh.Cell = _cells(c)
        ' This builds the same segments as CellSegmentList, in the same order, but as Point2Double
        ' pairs.
        For i As Integer = 0 To ce.Faces.Count - 1
            Dim f As Integer = ce.Faces(i)
            Dim face As Mesh.Face = Faces(f)
            Dim seg As Mesh.Segment2Double
            seg.A = FacePoints(face.fpA).Point
            If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
                seg.B = FacePoints(face.fpB).Point
                points.Add(seg)
            Else
                seg.B = New Point2Double(face.InternalPoints(0))
                points.Add(seg)
                For j As Integer = 0 To face.InternalPoints.Count - 2
                    seg.A = New Point2Double(face.InternalPoints(j))
                    seg.B = New Point2Double(face.InternalPoints(j + 1))
                    points.Add(seg)
                Next
                seg.A = New Point2Double(face.InternalPoints.Last)
                seg.B = FacePoints(face.fpB).Point
                points.Add(seg)
            End If
        Next
        Return points
    End Function

    ''' <summary>
    ''' This matches CellPolygonPoints for a virtual cell. For a cell with several faces, internal
    ''' points are left out only where the cell is on a face's cellB side. There is no range check
    ''' and no handling of -1 facepoints.
    ''' </summary>
    Public Function CellPoints(ByVal c As Integer) As PointMs
        Dim points As New PointMs
        Dim ce As Mesh.Cell = _cells(c)
        If ce.Faces.Count = 1 Then
            Dim f As Mesh.Face = Faces(ce.Faces(0))
            points.Add(New PointM(FacePoints(f.fpA).Point))
            If Not f.InternalPoints Is Nothing Then
                points.AddRange(f.InternalPoints)
            End If
            points.Add(New PointM(FacePoints(f.fpB).Point))
            If Not f.InternalPoints Is Nothing Then
                points.AddRangeReverse(f.InternalPoints)
            End If
            Return points
        End If

        For i As Integer = 0 To ce.Faces.Count - 1
            Dim f As Mesh.Face = Faces(ce.Faces(i))
            If c = f.cellA Then
                If i = 0 Then
                    points.Add(New PointM(FacePoints(f.fpA).Point))
                End If
                If Not f.InternalPoints Is Nothing Then
                    points.AddRange(f.InternalPoints)
                End If
                points.Add(New PointM(FacePoints(f.fpB).Point))
            Else
                If i = 0 Then
                    points.Add(New PointM(FacePoints(f.fpB).Point))
                End If
                points.Add(New PointM(FacePoints(f.fpA).Point))
            End If
        Next
        points.Reverse()
        Return points
    End Function

    Public Function CellPolygonTotalPoints() As Integer
        Dim sum As Integer = 0
        ' Sums over every cell, virtual ones included. Each virtual cell adds its out-and-back
        ' ring.
        For i As Integer = 0 To _cells.Count - 1
            sum += CellPolygon(i).Count
        Next
        Return sum
    End Function

    Public Function NonVirtualCellPolygonTotalPoints() As Integer
        Dim sum As Integer = 0
        ' Relies on NonVirtualCellCount, so only the cells before the first virtual cell are
        ' counted.
        For i As Integer = 0 To NonVirtualCellCount - 1
            sum += CellPolygon(i).Count
        Next
        Return sum
    End Function

    ''' <summary>
    ''' A neighbour is any cell on either side of any face that touches any corner of c. The result
    ''' therefore includes c itself, and includes -1 when such a face has no cell on its B side.
    ''' </summary>
    Public Function ConnectedCells(ByVal c As Integer) As List(Of Integer)

        If CellIsVirtual(c) Then
            Throw New NotSupportedException("Cell cannot be virtual")
        End If

        Dim hs As New HashSet(Of Integer)
        For Each fp As Integer In CellFacePoints(c)
            Dim oFp As Mesh.FacePoint = FacePoints(fp)
            hs.UnionWith(oFp.Faces.Select(Function(f) Faces(f).cellA))
            hs.UnionWith(oFp.Faces.Select(Function(f) Faces(f).cellB))
        Next

        Return hs.ToList

    End Function

    Public Function CellCCWOfFace(ByVal fpIdx As Integer, ByVal fIdx As Integer) As Integer
        Dim fp As Mesh.FacePoint = FacePoints(fpIdx)
        Dim f As Mesh.Face = Faces(fIdx)
        ' The cell returned depends on which end of the face fpIdx is: cellA for fpA, cellB for
        ' fpB. If fpIdx is neither end, the face and facepoint lists disagree and an exception is
        ' thrown.
        If f.fpA = fpIdx Then
            Return f.cellA
        ElseIf f.fpB = fpIdx Then
            Return f.cellB
        End If
        Throw New Exception("Face/Facepoint disagreement")
    End Function

    Public Function FaceCCWOfCell(ByVal fpIdx As Integer, ByVal cIdx As Integer) As Integer
        Dim fp As Mesh.FacePoint = FacePoints(fpIdx)
        Dim c As Mesh.Cell = _cells(cIdx)
        ' This finds the face at fpIdx that has cIdx on the side opposite to what CellCCWOfFace
        ' would return for that end: cellB when fpIdx is fpA, cellA when it is fpB. It returns -1
        ' if no face at that point matches.
        For Each face As Integer In fp.Faces
            Dim f As Mesh.Face = Faces(face)
            If f.fpA = fpIdx Then
                If f.cellB = cIdx Then
                    Return face
                End If
            ElseIf f.fpB = fpIdx Then
                If f.cellA = cIdx Then
                    Return face
                End If
            End If
        Next
        Return -1
    End Function

    Public Sub FacePointXY(ByVal fp As Integer, ByRef x As Double, ByRef y As Double, ByRef isPerimeter As Boolean)
        FacePointXY(fp, x, y)
        isPerimeter = FacePointIsPerimeter(fp)
    End Sub

    Public Sub FacePointXY(ByVal fp As Integer, ByRef x As Double, ByRef y As Double)
        x = FacePoints(fp).Point.X
        y = FacePoints(fp).Point.Y
    End Sub

    Public Function FacePointLocations() As PointMs
        Dim points As New PointMs
        For i As Integer = 0 To FacePoints.Count - 1
            points.Add(FacePoints(i).PointM)
        Next
        Return points
    End Function

    ''' <summary>
    ''' Every face end of the cell is compared, so each corner is checked about twice. Because the
    ''' comparison is strict, ties keep the first facepoint found. A cell with no faces returns -1,
    ''' and fpDistance is left at Double.MaxValue.
    ''' </summary>
    Public Function NearestFacePointInCell(ByVal c As Integer, ByVal point As PointM, Optional ByRef fpDistance As Double = Double.NaN) As Integer
        Dim cl As RasMapperLib.Mesh.Cell = _cells(c)
        Dim fpNearest As Integer = -1
        fpDistance = Double.MaxValue
        Dim dist As Double
        For Each f As Integer In cl.Faces
            If fpNearest = -1 Then
                fpNearest = Faces(f).fpA
                fpDistance = point.DistanceTo(FacePoints(Faces(f).fpA).Point)
            Else
                dist = point.DistanceTo(FacePoints(Faces(f).fpA).Point)
                If fpDistance > dist Then
                    fpNearest = Faces(f).fpA
                    fpDistance = dist
                End If
            End If
            dist = point.DistanceTo(FacePoints(Faces(f).fpB).Point)
            If fpDistance > dist Then
                fpNearest = Faces(f).fpB
                fpDistance = dist
            End If
        Next
        Return fpNearest
    End Function

    Public Function CellFacePoints(ByVal cIdx As Integer) As List(Of Integer)
        Dim fps As New List(Of Integer)
        Dim c As Mesh.Cell = _cells(cIdx)
        ' The list has one entry per face, in the cell's face order, taken from the face end that
        ' GetFPPrev picks for this cell.
        For f As Integer = 0 To c.Faces.Count - 1
            Dim face As Mesh.Face = Faces(c.Faces(f))
            fps.Add(face.GetFPPrev(cIdx))
        Next
        Return fps
    End Function

    Public Sub SetFaceMinElevation(ByVal f As Integer, ByVal value As Single)
        Faces(f).MinimumElevation = value
        Return
    End Sub

    Public Function FaceIsPerimeter(ByVal f As Integer) As Boolean
        Dim b As Integer = Faces(f).cellB
        ' A missing cell on side B (-1) means a perimeter face. Integer.MinValue is tested before
        ' _cells is indexed and counts as interior. Otherwise the face is on the perimeter when
        ' its B cell is a single-face virtual cell.
        If b = -1 Then
            Return True
        ElseIf b = Integer.MinValue Then
            Return False
        Else
            Return _cells(b).Faces.Count = 1
        End If
    End Function

    Public Function FaceSegment(ByVal f As Integer) As SegmentM
        ' -1 yields an empty default segment instead of an index error.
        If f = -1 Then
            Return Nothing
        End If
        Dim seg As SegmentM
        ' The segment is the straight chord between the two end facepoints, and internal points
        ' are ignored.
        seg.A = New PointM(FacePoints(Faces(f).fpA).Point)
        seg.B = New PointM(FacePoints(Faces(f).fpB).Point)
        Return seg
    End Function

    Public Function FaceSimpleLength(ByVal f As Integer) As Double
        Dim face As Mesh.Face = Faces(f)
        Dim fpA As Mesh.FacePoint = FacePoints(face.fpA)
        Return fpA.Point.DistanceTo(FacePoints(face.fpB).Point)
    End Function

    Public Function FacePolylineLength(ByVal f As Integer) As Double
        ' Measures along the points that PointsOnFace returns for the face, whereas
        ' FaceSimpleLength takes the chord between the two end facepoints.
        Dim pts As PointMs = Me.PointsOnFace(f)
        Return pts.ComputeLength()
    End Function

    Public Function FaceSegmentReversed(ByVal f As Integer) As SegmentM
        Dim seg As SegmentM
        ' The same chord as FaceSegment, running from fpB to fpA.
        seg.A = New PointM(FacePoints(Faces(f).fpB).Point)
        seg.B = New PointM(FacePoints(Faces(f).fpA).Point)
        Return seg
    End Function

    Public Function FacePolyline(ByVal f As Integer) As Polyline
        Dim pts As PointMs = PointsOnFace(f)
        Return New Polyline(pts)
    End Function

    'returns face index and whether the face is traversed from its fpA, in order from pline start to end
    Public Function FacesAlongPolyline(ByVal pline As Polyline) As List(Of Tuple(Of Integer, Boolean))
        Dim fs As New List(Of Tuple(Of Integer, Boolean))
        If pline.PointMCount = 0 Then
            Return fs
        End If
        Dim pointStart As PointM = pline.FirstPointM()
        Dim pointEnd As PointM = pline.LastPointM()
        Dim fpIdxStart As Integer
        Dim fpIdxEnd As Integer
        Dim distStart As Double = Double.MaxValue
        Dim distEnd As Double = Double.MaxValue
        ' This scans every facepoint to find the ones nearest the polyline's first and last
        ' points. The walk runs from the first toward the second.
        For i As Integer = 0 To FacePointCount - 1
            With FacePoints(i)
                Dim fpPt As PointM = .PointM
                Dim dist As Double = fpPt.DistanceTo(pointStart)
                If dist < distStart Then
                    fpIdxStart = i
                    distStart = dist
                End If
                dist = fpPt.DistanceTo(pointEnd)
                If dist < distEnd Then
                    fpIdxEnd = i
                    distEnd = dist
                End If
            End With
        Next
        Dim fpIdxCur As Integer = fpIdxStart
        Dim curHitSegIdx As Integer = 0
        Dim curHitSegFrac As Double = 0
        ' At each step, the candidates are the far ends of the faces at the current facepoint. A
        ' candidate is kept only if its projection onto pline lies strictly further along than the
        ' last one (by segment index, then fraction). Among those, the one closest to the line
        ' wins. Because position must advance at every step, no facepoint is visited twice and the
        ' loop ends.
        While True
            Dim closestDist As Double = Double.MaxValue
            Dim fpIdxNext As Integer
            Dim faceNext As Integer
            Dim nextHitSegIdx As Integer
            Dim nextHitSegFrac As Double
            Dim fAtCur As Mesh.Face = Nothing
            Dim fpAtCur As Mesh.FacePoint = FacePoints(fpIdxCur)
            With fpAtCur
                For iFace As Integer = 0 To .Faces.Count - 1
                    Dim f As Integer = .Faces(iFace)
                    Dim fo As Mesh.Face = Faces(f)
                    Dim fp As Integer = fo.OtherFacepoint(fpIdxCur)
                    Dim fpObj As Mesh.FacePoint = FacePoints(fp)
                    Dim fpPt As PointM = fpObj.PointM
                    Dim nearest As PointOnPolyline = pline.NearestPointOnPolyline(fpPt, 0.0)
                    If nearest.SegmentIndex > curHitSegIdx OrElse (nearest.SegmentIndex = curHitSegIdx And nearest.Fraction > curHitSegFrac) Then
                        Dim dist As Double = nearest.PointM.DistanceTo(fpPt)
                        If dist < closestDist Then
                            closestDist = dist
                            nextHitSegIdx = nearest.SegmentIndex
                            nextHitSegFrac = nearest.Fraction
                            fpIdxNext = fp
                            faceNext = f
                            fAtCur = fo
                        End If
                    End If
                Next
            End With
            ' Nothing further along the line is reachable from here, so the walk stops before
            ' reaching the end facepoint.
            If closestDist = Double.MaxValue Then
                Exit While
            End If
            ' The flag records whether the face is traversed from its fpA. For example, stepping
            ' from facepoint 7 along a face with fpA = 7 adds True.
            If fAtCur.fpA = fpIdxCur Then
                fs.Add(New Tuple(Of Integer, Boolean)(faceNext, True))
            Else
                fs.Add(New Tuple(Of Integer, Boolean)(faceNext, False))
            End If
            fpIdxCur = fpIdxNext
            curHitSegIdx = nextHitSegIdx
            curHitSegFrac = nextHitSegFrac
            If fpIdxCur = fpIdxEnd Then
                Exit While
            End If
        End While
        Return fs
    End Function

    ''' <summary>
    ''' Returns faces such that the clipped portion of the polyline is consumed by the faces along the
    ''' set of portions of the polyline.
    ''' </summary>
    Public Function FacesAlongPolyline_Clipped(ByVal pline As Polyline) As List(Of Tuple(Of Integer, Boolean))
        Dim fs As New List(Of Tuple(Of Integer, Boolean))
        ' If there is no perimeter, or the line misses it, the result is an empty list. If
        ' clipping returns no pieces, the result is Nothing, so callers must handle both.
        If Perimeter Is Nothing OrElse Not Perimeter.ContainsOrIntersects(pline) Then
            Return fs
        End If
        Dim clipped As List(Of Polyline) = Perimeter.ClipPolyline(pline)
        If clipped.IsNullOrEmpty Then
            Return Nothing
        End If

        Dim faceIsCounted As New HashSet(Of Integer)

        ' Each clipped piece is traced separately. A face met by several pieces is kept once, with
        ' the direction from the first piece that reached it.
        For Each pl As Polyline In clipped
            Dim face As List(Of Tuple(Of Integer, Boolean)) = FacesAlongPolyline(pl)
            For Each f As Tuple(Of Integer, Boolean) In face
                If Not faceIsCounted.Contains(f.Item1) Then
                    fs.Add(f)
                    faceIsCounted.Add(f.Item1)
                End If
            Next
        Next
        Return fs
    End Function

    Public Function ConvertFaceTuplesToProfileFaceRange(ByVal faceTuples As IList(Of Tuple(Of Integer, Boolean))) As List(Of ProfileFaceRange)
        Dim l As New List(Of ProfileFaceRange)

        For i As Integer = 0 To faceTuples.Count - 1
            Dim t As Tuple(Of Integer, Boolean) = faceTuples(i)
            Dim fi As Integer = t.Item1
            Dim f As RasMapperLib.Mesh.Face = Me.Faces(fi)
            Dim ccw As Integer
            Dim cw As Integer
            ' A face walked from fpA gets fpA as its ccw end and fpB as its cw end, and the
            ' reverse for the other direction. The two Double arguments are left as NaN.
            If t.Item2 Then
                ccw = f.fpA
                cw = f.fpB
            Else
                ccw = f.fpB
                cw = f.fpA
            End If
            Dim pfr As New ProfileFaceRange(fi, ccw, cw, Double.NaN, Double.NaN)
            l.Add(pfr)
        Next

        Return l
    End Function

#End Region

End Class
