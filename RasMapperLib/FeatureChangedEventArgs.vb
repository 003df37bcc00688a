''' <summary>
''' Describes a change to a set of features: the kind of change, the affected indices, and
''' optionally the deleted features, a transform, or a nested description of changes to
''' sub-features. Each constructor fills a different subset of the read-only fields.
''' GetOldNewIndexMap turns an add or a delete into pairs of old and new row positions, using -1 on
''' the side where a row does not exist.
''' </summary>
Public Class FeatureChangedEventArgs : Inherits EventArgs

    ''' <summary>
    ''' These fields are set only by constructors. SubFeatureChanged stays Nothing unless one of the
    ''' two sub-index constructors is used.
    ''' </summary>
    Public ReadOnly ChangeType As FeatureChangedType
    Public ReadOnly FeatureIndicesChanged As IEnumerable(Of Integer)
    Public ReadOnly FeaturesDeleted As IEnumerable(Of Feature)
    Public ReadOnly SubFeatureChanged As FeatureChangedEventArgs
    Public ReadOnly ChangedTransform As Transform

    ''' <summary>
    ''' Chains to the single-index constructor, then builds the nested sub-feature change with the
    ''' same transform.
    ''' </summary>
    Public Sub New(idx As Integer, changeType As FeatureChangedType, subIdxs As IEnumerable(Of Integer), subChangeType As FeatureChangedType, Optional transform As Transform = Nothing)
        Me.New(idx, changeType, transform)
        SubFeatureChanged = New FeatureChangedEventArgs(subIdxs, subChangeType, transform)
    End Sub

    ''' <summary>
    ''' The cast to Transform selects the single-index Transform overload, because a bare Nothing
    ''' would also fit the Feature overload and the call would be ambiguous.
    ''' </summary>
    Public Sub New(idx As Integer, changeType As FeatureChangedType, subIdxs As IEnumerable(Of Integer), subChangeType As FeatureChangedType, subFeaturesDeleted As IEnumerable(Of Feature))
        Me.New(idx, changeType, CType(Nothing, Transform))
        SubFeatureChanged = New FeatureChangedEventArgs(subIdxs, subChangeType, subFeaturesDeleted)
    End Sub

    Public Sub New(featuresChanged As IEnumerable(Of Integer), changeType As FeatureChangedType)
        FeatureIndicesChanged = featuresChanged
        Me.ChangeType = changeType
    End Sub

    Public Sub New(featuresChanged As IEnumerable(Of Integer), changeType As FeatureChangedType, transform As Transform)
        FeatureIndicesChanged = featuresChanged
        Me.ChangeType = changeType
        ChangedTransform = transform
    End Sub

    Public Sub New(featuresChanged As IEnumerable(Of Integer), changeType As FeatureChangedType, featuresDeleted As IEnumerable(Of Feature))
        FeatureIndicesChanged = featuresChanged
        Me.ChangeType = changeType
        Me.FeaturesDeleted = featuresDeleted
    End Sub

    Public Sub New(idx As Integer, changeType As FeatureChangedType, Optional transform As Transform = Nothing)
        FeatureIndicesChanged = New Integer() {idx}
        Me.ChangeType = changeType
        ChangedTransform = transform
    End Sub

    Public Sub New(idx As Integer, changeType As FeatureChangedType, ftDeleted As Feature)
        FeatureIndicesChanged = New Integer() {idx}
        Me.ChangeType = changeType
        FeaturesDeleted = New Feature() {ftDeleted}
    End Sub

    ''' <summary>
    ''' ToList copies the set into a new list. HashSet order is unspecified, but GetOldNewIndexMap
    ''' does not depend on it because it sorts.
    ''' </summary>
    Public Sub New(idxs As HashSet(Of Integer), changeType As FeatureChangedType)
        FeatureIndicesChanged = idxs.ToList()
        Me.ChangeType = changeType
    End Sub

    ''' <summary>
    ''' Pairs are (old, new), and rows whose position does not move get no pair. Change types other
    ''' than add or delete return an empty list. The empty check runs first because both branches
    ''' read element 0 of the sorted list.
    ''' </summary>
    Public Function GetOldNewIndexMap(currentRowCount As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim map As New List(Of Tuple(Of Integer, Integer))
        If FeatureIndicesChanged.Count = 0 Then
            Return map
        End If
        Select Case ChangeType
            Case FeatureChangedType.FeatureAdded
                Dim addedIdxs = FeatureIndicesChanged.OrderBy(Function(i) i).ToList()
                For Each newIdx In addedIdxs
                    map.Add(New Tuple(Of Integer, Integer)(-1, newIdx))
                Next
                Dim addedCount = addedIdxs.Count
                Dim oldRowCount = currentRowCount - addedCount
                Dim shift = 0
                Dim nextAdded = addedIdxs(0)
                For oldIdx = 0 To oldRowCount - 1
                    ' Here shift counts the added rows that land at or before oldIdx's new slot.
                    ' For example, with added {1,3} and five rows now, there were three rows
                    ' before: old 0 stays in place, old 1 gives (1,2), and old 2 gives (2,4). Once
                    ' every added index is consumed, MaxValue ends the loop.
                    While oldIdx >= nextAdded - shift
                        shift += 1
                        If shift = addedIdxs.Count Then
                            nextAdded = Integer.MaxValue
                        Else
                            nextAdded = addedIdxs(shift)
                        End If
                    End While
                    If shift <> 0 Then
                        map.Add(New Tuple(Of Integer, Integer)(oldIdx, oldIdx + shift))
                    End If
                Next
            Case FeatureChangedType.FeatureDeleted
                Dim deletedIdxs = FeatureIndicesChanged.OrderBy(Function(i) i).ToList()
                For Each oldIdx In deletedIdxs
                    map.Add(New Tuple(Of Integer, Integer)(oldIdx, -1))
                Next
                Dim deletedCount = deletedIdxs.Count
                Dim oldRowCount = currentRowCount + deletedCount
                Dim shift = 0
                Dim nextDeleted = deletedIdxs(0)
                For newIdx = 0 To currentRowCount - 1
                    ' This mirrors the add case but walks the new rows. For example, with deleted
                    ' {1,3} and three rows now, the pairs are (1,-1), (3,-1), (2,1) and (4,2), and
                    ' row 0 gets no pair.
                    While newIdx >= nextDeleted - shift
                        shift += 1
                        If shift = deletedIdxs.Count Then
                            nextDeleted = Integer.MaxValue
                        Else
                            nextDeleted = deletedIdxs(shift)
                        End If
                    End While
                    If shift <> 0 Then
                        map.Add(New Tuple(Of Integer, Integer)(newIdx + shift, newIdx))
                    End If
                Next
        End Select
        Return map
    End Function

End Class
