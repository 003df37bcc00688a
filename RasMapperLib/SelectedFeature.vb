''' <summary>
''' A representation of a selected grid in a profile.  The selected feature list is a read-only collection of the selected points
''' </summary>
Public Class SelectedFeature
    Private Const FT_UNOPENED As String = "Feature isn't opened"
    ''' <summary>
    ''' The ID of the feature whose points this object tracks.
    ''' </summary>
    Public ReadOnly FID As Integer
    Private ReadOnly _selectedPoints As HashSet(Of Integer)
    ''' <summary>
    ''' The public view and the private set point at the same set, so edits made through
    ''' _selectedPoints show in SelectedPoints.
    ''' </summary>
    Public ReadOnly SelectedPoints As Utility.DataStructures.ReadOnlyHashSet(Of Integer)
    ''' <summary>
    ''' Edits through SelectPoints, SelectRange, RemovePoint and TogglePoint throw unless the
    ''' feature is open; reads work in either state.
    ''' </summary>
    Private _isOpen As Boolean = False
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
    End Property
    Public Sub New(ByVal fID As Integer)
        Me.FID = fID
        SelectedPoints = New Utility.DataStructures.ReadOnlyHashSet(Of Integer)
        ' Only the private reference is used for changes, which keeps outside callers on the
        ' read-only view.
        _selectedPoints = SelectedPoints
    End Sub
    Public Sub New(ByVal fID As Integer, fake As Boolean)
        Me.FID = fID
    End Sub

    Public Function Clone() As SelectedFeature
        Dim result As New SelectedFeature(FID)
        ' The clone gets its own set, so later changes to either copy do not affect the other.
        result._isOpen = Me._isOpen
        result._selectedPoints.AddRange(Me._selectedPoints)
        Return result
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return _selectedPoints.Count
        End Get
    End Property
    Public Sub ClearSelection()
        _selectedPoints.Clear()
    End Sub

    Public Sub CloseFeature()
        ' Closing a feature also drops its whole point selection.
        ClearSelection()
        _isOpen = False
    End Sub

    Public Sub OpenFeature()
        _isOpen = True
    End Sub

    Public Sub SelectPoint(ptIdx As Integer, Optional forceAdd As Boolean = False)
        ' forceAdd lets one point be added while the feature is closed, unlike every other edit
        ' method.
        If Not _isOpen AndAlso Not forceAdd Then
            Throw New Exception(FT_UNOPENED)
        End If
        ' Adding a point that is already selected has no effect, because it is a set.
        _selectedPoints.Add(ptIdx)
    End Sub

    Public Sub SelectPoints(ByVal pts As IList(Of Integer))
        If Not _isOpen Then
            Throw New Exception(FT_UNOPENED)
        End If
        For Each pt In pts
            _selectedPoints.Add(pt)
        Next
    End Sub

    Public Sub SelectAllPoints(ByVal pointCount As Integer)
        ' Selects indices 0 through pointCount - 1.
        SelectRange(0, pointCount)
    End Sub

    Public Sub SelectRange(ByVal start As Integer, count As Integer)
        If Not _isOpen Then
            Throw New Exception(FT_UNOPENED)
        End If
        ' The loop covers start to start + count - 1; for example, start 3 and count 4 add 3, 4, 5
        ' and 6, and a count of 0 adds nothing.
        For i = start To start + count - 1
            _selectedPoints.Add(i)
        Next
    End Sub

    Public Sub RemovePoint(ptIdx As Integer)
        If Not _isOpen Then
            Throw New Exception(FT_UNOPENED)
        End If
        _selectedPoints.Remove(ptIdx)
    End Sub

    Public Sub TogglePoint(ByVal ptIdx As Integer)
        If Not _isOpen Then
            Throw New Exception(FT_UNOPENED)
        End If
        If _selectedPoints.Contains(ptIdx) Then
            _selectedPoints.Remove(ptIdx)
        Else
            _selectedPoints.Add(ptIdx)
        End If
    End Sub

    Public Function Contains(ptIdx As Integer) As Boolean
        Return _selectedPoints.Contains(ptIdx)
    End Function

    Public Function GetSortedPoints() As Integer()
        ' Returns a new ascending array, so changing it does not change the selection.
        Return (From pt In _selectedPoints
                Order By pt).ToArray
    End Function

    Private Enum SelectionType
        [Individual]
        All
        [Range]
        None
    End Enum
End Class
