' Tracks which features of a layer are selected, as a dictionary from feature ID to a
' SelectedFeature that holds the feature's own point selection and open state. Every add, remove
' or clear ends with SelectionChangedInternal, which first calls the overridable
' OnSelectionChanged hook and then raises SelectionChanged with a Selected or Deselected kind.
' Lookups such as Key and SelectedFID index by feature ID, not by position. Clone copies each
' feature deeply, so the copy can be edited on its own.
Imports System.ComponentModel
''' <summary>
''' A class for holding the collection of selected features (grid cells) for a given RASGeometry layer
''' </summary>
Public Class SelectedFeatureCollection
    Implements IEnumerable(Of SelectedFeature)

    Public Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)
    Private ReadOnly _selectedFeatures As New Dictionary(Of Integer, SelectedFeature)
    Public Function Add(ByVal ftIdx As Integer) As SelectedFeature
        Dim result As New SelectedFeature(ftIdx)
        ' Indexer assignment replaces any entry with the same ID, so re-adding a feature discards
        ' its open state and point selection.
        _selectedFeatures(ftIdx) = result
        SelectionChangedInternal(SelectionType.Selected)
        Return result
    End Function
    Public Sub Add(ByVal selectedFeature As SelectedFeature)
        _selectedFeatures(selectedFeature.FID) = selectedFeature
        SelectionChangedInternal(SelectionType.Selected)
    End Sub
    Public Sub AddRange(ByVal ftIdxs As IEnumerable(Of Integer))
        ' A whole batch raises a single Selected event, not one per ID.
        For Each f In ftIdxs
            _selectedFeatures(f) = New SelectedFeature(f)
        Next
        SelectionChangedInternal(SelectionType.Selected)
    End Sub

    Public Sub AddRange(ByVal start As Integer, ByVal count As Integer)
        For fid_i = start To start + count - 1
            _selectedFeatures(fid_i) = New SelectedFeature(fid_i)
        Next
        SelectionChangedInternal(SelectionType.Selected)
    End Sub

    Public Sub Remove(ByVal ftIdx As Integer)
        ' Raises Deselected even when the ID was not present, since Dictionary.Remove does not
        ' throw for a missing key.
        _selectedFeatures.Remove(ftIdx)
        SelectionChangedInternal(SelectionType.Deselected)
    End Sub

    Public Sub ClearSelection()
        _selectedFeatures.Clear()
        SelectionChangedInternal(SelectionType.Deselected)
    End Sub

    Public Function RemoveIfGreaterThan(fid As Integer) As Boolean
        ' The IDs are copied to a list first, because calling Remove while enumerating the
        ' dictionary itself would throw.
        Dim fidsToRemove = (From f In CopyFIDs Where f > fid).ToList
        If fidsToRemove.Count = 0 Then
            Return False
        Else
            For Each fidRemove In fidsToRemove
                ' Raises one Deselected event per removed ID. Example: with IDs {2, 5, 9} and fid
                ' 4, IDs 5 and 9 are removed, two events fire and the result is True.
                Remove(fidRemove)
            Next
        End If
        Return True
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return _selectedFeatures.Count
        End Get
    End Property

    Public Function Contains(ByVal ftIdx As Integer) As Boolean
        Return _selectedFeatures.ContainsKey(ftIdx)
    End Function

    Public Function SelectedFID(ByVal index As Integer) As Integer
        ' The argument is a feature ID used as a dictionary key, so the result equals the
        ' argument; an absent ID throws KeyNotFoundException.
        Return _selectedFeatures(index).FID
    End Function

    Public Function Key(ByVal ftIdx As Integer) As SelectedFeature
        Return _selectedFeatures(ftIdx)
    End Function

    ''' <summary>
    ''' Returns true if one of the features is currently opened so it can be edited
    ''' </summary>
    Public Function HasOpenedFeature() As Boolean
        For Each f In _selectedFeatures
            ' "First" follows dictionary enumeration order, not ID order, which matters only if
            ' more than one feature is open.
            If f.Value.IsOpen Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first selected feature that is open and being edited.
    ''' </summary>
    Public Function GetFirstOpenFeature() As SelectedFeature
        For Each f In _selectedFeatures
            If f.Value.IsOpen Then Return f.Value
        Next
        Return Nothing
    End Function

    Public Function CopyFIDs() As List(Of Integer)
        ' Returns a snapshot, so the caller may change the collection while going through the
        ' list.
        Return _selectedFeatures.Keys.ToList
    End Function

    Public Function GetFirstOpenFID() As Integer
        For Each kvp In _selectedFeatures
            If kvp.Value.IsOpen Then Return kvp.Key
        Next
        ' -1 means no feature is open.
        Return -1
    End Function

    Public Function Clone() As SelectedFeatureCollection
        Dim result As New SelectedFeatureCollection
        For Each sf In _selectedFeatures
            ' Add raises events on the new collection, which has no subscribers yet.
            result.Add(sf.Value.Clone)
        Next
        Return result
    End Function

    Private Function CollectionIFCGetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Sub SelectionChangedInternal(st As SelectionType)
        SelectionChangedInternal(New SelectionChangedEventArgs(st))
    End Sub
    Private Sub SelectionChangedInternal(args As SelectionChangedEventArgs)
        ' The subclass hook runs before outside event handlers.
        OnSelectionChanged(args)
        RaiseEvent SelectionChanged(Me, args)
    End Sub

    Protected Overridable Sub OnSelectionChanged(args As SelectionChangedEventArgs)
    End Sub

    Public Iterator Function FIDs() As IEnumerable(Of Integer)
        ' Lazy over the live dictionary, so changing the collection during enumeration throws
        ' InvalidOperationException.
        For Each d In _selectedFeatures
            Yield d.Key
        Next
    End Function

    Public Iterator Function GetEnumerator() As IEnumerator(Of SelectedFeature) Implements IEnumerable(Of SelectedFeature).GetEnumerator
        For Each d In _selectedFeatures.Values
            Yield d
        Next
    End Function
End Class


Public Class SelectionChangedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Tells handlers whether the change added or removed features.
    ''' </summary>
    Public SelectionType As SelectionType
    Public Sub New(ByVal selType As SelectionType)
        SelectionType = selType
    End Sub
End Class
