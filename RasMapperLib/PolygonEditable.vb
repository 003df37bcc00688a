''' <summary>
''' Wraps a polygon as an editable feature whose point list is kept as a closed ring, with the last
''' point matching the first. Transform, insert and delete edits work directly on the inherited
''' point list and part-start indices, and most of them end by calling PointDataChanged so the base
''' class can refresh anything it derives from the points. Edits that reach index 0 or the last
''' index treat the two as one vertex, so both are moved, replaced or removed together. Save builds
''' a plain Polygon from copies of the current points and part starts.
''' </summary>
Public Class PolygonEditable
    Inherits Polygon
    Implements IEditableFeature

    Private _editCount As Integer = 0
    Public ReadOnly Property EditCount As Integer
        Get
            Return _editCount
        End Get
    End Property
    Public Sub New(polygon As Polygon)
        _pointM = polygon.CopyPointList
        _partStartIndex = polygon.PartStartArrayToList
    End Sub
    ''' <summary>
    ''' Copies the given points and closes the ring. With a single point, that point is repeated.
    ''' Otherwise the first point is appended unless it already equals the last point.
    ''' </summary>
    Public Sub New(pms As PointMs)
        _pointM = New PointMs
        pms.CopyTo(_pointM)
        If Count = 1 Then
            _pointM.Add(_pointM(0))
        ElseIf _pointM.First.Equal(_pointM.Last) = False Then
            _pointM.Add(_pointM.First)
        End If
        PointDataChanged()
    End Sub
    Public Overrides Function ToString() As String
        Return "PolygonEditable" & Me.PointLabel(Me.HasZ, Me.HasM)
    End Function
    Private Function IEditableFeature_Save() As Feature Implements IEditableFeature.Save
        Return Save()
    End Function
    Public Function Save() As Polygon
        ' CopyPoints gives the new Polygon its own point list, so later edits here do not reach
        ' the saved result.
        Return New Polygon(CopyPoints, _partStartIndex)
    End Function

    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Return _pointM(index)
    End Function
    Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
        ' Results come back in the order of the indices, and a repeated index yields the same
        ' point again.
        Dim pts(indices.Count - 1) As PointM
        For i = 0 To indices.Count - 1
            pts(i) = _pointM(indices(i))
        Next
        Return pts
    End Function
    Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
        'Shift all coordinates over
        For i = 0 To _pointM.Count - 1
            transformer.TransformPointM(_pointM(i))
        Next
        PointDataChanged()
    End Sub
    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        ' The closing point stands for the first vertex, so its index is mapped to 0. The step
        ' below then moves both ends.
        If index = _pointM.Count - 1 Then
            index = 0
        End If
        transformer.TransformPointM(_pointM(index))
        'Check if this is the first coordinate, if so its the same as the last one


        If index = 0 Then
            transformer.TransformPointM(_pointM(_pointM.Count - 1))
        End If
        PointDataChanged()
    End Sub
    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        For Each idx In indexes
            If idx = _pointM.Count - 1 Then
                ' If 0 is also requested, the closing index is skipped, so the shared vertex is
                ' transformed only once.
                If indexes.Contains(0) Then Continue For
                idx = 0
            End If
            transformer.TransformPointM(_pointM(idx))
            If idx = 0 Then
                transformer.TransformPointM(_pointM(_pointM.Count - 1))
            End If
        Next
        PointDataChanged()
    End Sub
    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        ' Inserting at the end goes to the front instead. The closing point is then replaced with
        ' the new first point, so the ring stays closed.
        If index = _pointM.Count Then
            index = 0
        End If
        _pointM.Insert(index, point)
        If index = 0 Then
            _pointM(_pointM.Count - 1) = _pointM(0)
        End If
        If _partStartIndex IsNot Nothing Then
            For i = 0 To _partStartIndex.Count - 1
                ' Parts that start after the insertion point move one place later. A part starting
                ' exactly at the inserted index keeps its start.
                If _partStartIndex(i) > index Then
                    _partStartIndex(i) += 1
                End If
            Next
        End If
        PointDataChanged()
    End Sub
    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(startIdx, points)
        If _partStartIndex IsNot Nothing Then
            For i = 0 To _partStartIndex.Count - 1
                ' Every part start after startIdx shifts by the number of inserted points.
                If _partStartIndex(i) > startIdx Then
                    _partStartIndex(i) += points.Count
                End If
            Next
        End If
        PointDataChanged()
    End Sub
    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(sortedIndexes, points)
        If _partStartIndex IsNot Nothing Then
            For i = 0 To _partStartIndex.Count - 1
            Next
        End If
    End Sub
    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        Dim deleteMap As New BitArray(Count)
        For Each i In indexes
            deleteMap(i) = True
        Next
        'If no polygon part of mulipart polygon less then 4 points delete the polygon (even though the polygon will still exist but have no points)[delete any of the first or last points would result in only 3 points]
        Dim canDeleteAFirstPointOrLastPoint As Boolean = False
        ' Removing either end removes both ends. For example, in a five-point ring (four vertices
        ' plus the closing point), deleting index 0 also deletes index 4 and leaves three points.
        If deleteMap(0) OrElse deleteMap(_pointM.Count - 1) Then
            deleteMap(0) = True
            deleteMap(_pointM.Count - 1) = True
            canDeleteAFirstPointOrLastPoint = True
        End If

        ' Points are removed from the highest index down, so earlier indices stay valid while the
        ' list shrinks.
        For i = _pointM.Count - 1 To 0 Step -1
            If deleteMap(i) Then
                _pointM.RemoveAt(i)
            End If
        Next

        'The first and last points must be the same in a polygon
        If canDeleteAFirstPointOrLastPoint AndAlso _pointM.Count > 1 Then
            Dim pt = _pointM(0)
            _pointM.Add(pt)
        End If
        PointDataChanged()
    End Sub
    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        ' Expands the range into consecutive indices and uses the index-list overload.
        DeletePoints(Enumerable.Range(start, count).ToArray)
    End Sub
End Class
