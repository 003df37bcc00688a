''' <summary>
''' Serves as the base for polygon layers whose shapes are derived from attribute columns or from
''' other layers, and rebuilds those shapes lazily. A hidden Boolean column records whether each
''' feature's stored polygon is current. Feature calls the subclass's RecomputePolygon only when
''' that flag is false, then stores the new shape. When the feature table loads, the layer
''' subscribes to column changes on its own table and to the change events of the dependency layers
''' the subclass names. Editing a dependency column clears the flag and raises a modify event, so
''' the next Feature call rebuilds that polygon.
''' </summary>
Public MustInherit Class DependentPolygonFeatureLayer
    Inherits PolygonFeatureLayer
    Private Const sPolygonValid = "Polygon Valid"
    Private _CanEdit As Boolean = False

    Private _columnDependencies As List(Of String)
    Private _layerDependencies As List(Of FeatureLayer)

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Sub New(lyrName As String, filename As String)
        MyBase.New(lyrName, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' This invisible cache flag is read by GetCachedPolygonValid; a false value makes Feature
        ' rebuild the polygon.
        AddAttributeColumn(sPolygonValid, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

    End Sub

    Protected MustOverride Function RecomputePolygon(fid As Integer) As Polygon

    ''' <summary>
    ''' The flag is set and the recomputed shape is stored before the base call, so the caller
    ''' receives the fresh polygon.
    ''' </summary>
    Public Overrides Function Feature(fId As Integer) As Feature
        If Not GetCachedPolygonValid(fId) Then
            Dim p = RecomputePolygon(fId)
            SetCachedPolygonValid(fId, True)
            SetFeature(fId, p)
        End If
        Return MyBase.Feature(fId)
    End Function

    Protected MustOverride Function GetColumnDependecies() As List(Of String)
    Protected MustOverride Function GetLayerDependencies() As List(Of FeatureLayer)

    Protected Overrides Sub OnFeatureTableLoaded()
        MyBase.OnFeatureTableLoaded()
        _columnDependencies = GetColumnDependecies()
        _layerDependencies = GetLayerDependencies()

        ' Subclasses may return Nothing; empty lists let AttributeChanging and the handler loop
        ' below iterate without null checks.
        If _columnDependencies Is Nothing Then _columnDependencies = New List(Of String)
        If _layerDependencies Is Nothing Then _layerDependencies = New List(Of FeatureLayer)


        AddHandler FeatureTable.ColumnChanging, AddressOf AttributeChanging

        For Each flyr In _layerDependencies
            AddHandler flyr.FeatureChanged, Sub(ob, ev) InvalidateFeatures(flyr, ev)
            AddHandler flyr.FeatureChanging, Sub(ob, ev) OnLayerDependencyChanging(flyr, ev)
        Next
    End Sub

    ''' <summary>
    ''' Runs before a dependency layer changes. On a delete, it records the group index of each
    ''' deleted feature when that layer is an opening layer. The set is cleared first, so it covers
    ''' only the current change.
    ''' </summary>
    Protected Sub OnLayerDependencyChanging(flyr As FeatureLayer, args As FeatureChangedEventArgs)
        _groupIdxsBeingChangedFromDelete.Clear()
        If args.ChangeType = FeatureChangedType.FeatureDeleted Then
            For Each idx In args.FeatureIndicesChanged
                If TypeOf flyr Is Structures.IOpeningLayer Then
                    _groupIdxsBeingChangedFromDelete.Add(CType(flyr, Structures.IOpeningLayer).TryGetGroupIndex(idx))
                End If
            Next
        End If
    End Sub

    Private _groupIdxsBeingChangedFromDelete As New HashSet(Of Integer)

    Private Sub InvalidateFeatures(flyr As FeatureLayer, e As FeatureChangedEventArgs)

    End Sub

    Private Sub AttributeChanging(ob As Object, ev As DataColumnChangeEventArgs)
        Dim idxs As New List(Of Integer)
        If _columnDependencies.Contains(ev.Column.ColumnName) Then
            ' Only a real change of value invalidates the polygon; writing the same value leaves
            ' the cache untouched.
            If Not ev.Row(ev.Column).Equals(ev.ProposedValue) Then
                For Each col In _columnDependencies
                    If ev.Column.ColumnName = col Then
                        ev.Row(sPolygonValid) = False
                        Dim dt = CType(ob, DataTable)
                        Dim idx = 0
                        ' A linear scan finds the row's position by feature ID, and the modify
                        ' event below reports that position; it stays 0 if no match is found.
                        For i = 0 To dt.Rows.Count - 1
                            If Object.Equals(dt.Rows(i).Item(sFeatureID), ev.Row.Item(sFeatureID)) Then
                                idx = i
                                Exit For
                            End If
                        Next
                        idxs.Add(idx)

                        Exit For
                    End If
                Next
                ForceFeatureChange(New FeatureChangedEventArgs(idxs, FeatureChangedType.FeatureModified), True)
            End If
        End If

    End Sub

    Public Function GetCachedPolygonValid(fid As Integer) As Boolean
        Return FeatureTable.GetBoolean(fid, sPolygonValid)
    End Function

    Public Sub SetCachedPolygonValid(fID As Integer, isValid As Boolean)
        FeatureRow(fID)(sPolygonValid) = isValid
    End Sub

End Class
