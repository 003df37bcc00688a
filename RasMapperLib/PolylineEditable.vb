''' <summary>
''' The editable view of a polyline (GetMutableView): a copy of its points and part starts that
''' the edit calls change in place; Save gives a new Polyline.
''' </summary>
Public Class PolylineEditable
    Inherits Polyline
    Implements IEditableFeature

    Public Sub New(polyline As Polyline)
        ' Points and part starts are held as lists so the edit methods below can insert and remove
        ' in place.
        _pointM = polyline.CopyPointList
        _partStartIndex = polyline.PartStartArrayToList
    End Sub

    Public Overrides Function ToString() As String
        Return "PolylineEditable" & Me.PointLabel(Me.HasZ, Me.HasM)
    End Function

    Private Function IEditableFeature_Save() As Feature Implements IEditableFeature.Save
        Return Save()
    End Function

    Public Function Save() As Polyline
        ' Builds a Polyline from the current point list and part starts. The editable view can
        ' keep being changed afterwards.
        Return New Polyline(CopyPoints, _partStartIndex)
    End Function

    Public Function Point(index As Integer) As PointM Implements IEditableFeature.Point
        Return _pointM(index)
    End Function

    Public Function GetPoints(indices As Integer()) As PointM() Implements IEditableFeature.GetPoints
        Return indices.Select(Function(i) _pointM(i)).ToArray()
    End Function

    Public Sub TransformFeature(transformer As Transform) Implements IEditableFeature.TransformFeature
        For i = 0 To _pointM.Count - 1
            transformer.TransformPointM(_pointM(i))
        Next
        ' PointDataChanged runs once after all points are transformed, not once per point.
        PointDataChanged()
    End Sub

    Public Sub TransformPoint(transformer As Transform, index As Integer) Implements IEditableFeature.TransformPoint
        transformer.TransformPointM(_pointM(index))
        PointDataChanged()
    End Sub

    Public Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer)) Implements IEditableFeature.TransFormPoints
        For Each idx In indexes
            transformer.TransformPointM(_pointM(idx))
        Next
        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Parts starting after the insert position move up by one.
    ''' </summary>
    Public Sub InsertPoint(point As PointM, index As Integer) Implements IEditableFeature.InsertPoint
        _pointM.Insert(index, point)
        ' Example: with part starts {0, 5}, inserting at 5 keeps 5 (not greater), so the new point
        ' becomes the first point of the second part; inserting at 3 moves 5 to 6.
        ShiftPartStarts(index, 1)
        PointDataChanged()
    End Sub

    Public Sub InsertPoints(startIdx As Integer, points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(startIdx, points)
        ' Part starts shift by the number of inserted points, using the same strictly-greater rule
        ' as a single insert.
        ShiftPartStarts(startIdx, points.Count)
        PointDataChanged()
    End Sub

    Public Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM)) Implements IEditableFeature.InsertPoints
        InsertPoints_InternalMutable(sortedIndexes, points)
        PointDataChanged()
    End Sub

    Private Sub ShiftPartStarts(afterIndex As Integer, count As Integer)
        ' A polyline without part starts needs no adjustment.
        If _partStartIndex Is Nothing Then Return
        For i = 0 To _partStartIndex.Count - 1
            If _partStartIndex(i) > afterIndex Then _partStartIndex(i) += count
        Next
    End Sub

    ''' <summary>
    ''' Removes the points; part starts after each removed point move down, and a part left
    ''' empty is dropped.
    ''' </summary>
    Public Sub DeletePoints(indexes As IList(Of Integer)) Implements IEditableFeature.DeletePoints
        ' Duplicates are removed and indices are taken from highest to lowest, so each removal
        ' leaves the positions of the points still to be removed unchanged.
        For Each i In indexes.Distinct().OrderByDescending(Function(x) x)
            _pointM.RemoveAt(i)
            If _partStartIndex IsNot Nothing Then
                For p = 0 To _partStartIndex.Count - 1
                    If _partStartIndex(p) > i Then _partStartIndex(p) -= 1
                Next
            End If
        Next
        If _partStartIndex IsNot Nothing Then
            ' Example: starts {0, 2, 3} with point 2 deleted become {0, 2, 2} and collapse to {0,
            ' 2}. A start equal to the new point count, left by removing a last part's points, is
            ' dropped.
            Dim starts = _partStartIndex.Where(Function(s) s < _pointM.Count).Distinct().ToList()
            _partStartIndex = starts
        End If
        PointDataChanged()
    End Sub

    Public Sub DeletePoints(start As Integer, count As Integer) Implements IEditableFeature.DeletePoints
        ' Expands the range into explicit indices and reuses the list overload, so part starts are
        ' adjusted the same way.
        DeletePoints(Enumerable.Range(start, count).ToArray)
    End Sub
End Class
