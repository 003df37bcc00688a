' Keeps a layer's features and their attributes in one DataTable, one row per feature, where a
' row's index is its feature ID and the Feature column holds the geometry. The table is loaded
' lazily under a lock, from a shapefile or, for geometry layers, an HDF file. The source file is
' then watched on disk, so a later access can reload the table once the file has changed and no
' suppression or edit is active. Insert, set and delete methods raise FeatureChanging before and
' FeatureChanged after changing the table. The changed handling resets the cached extent and
' spatial index, which selection and spatial queries rebuild on demand. Virtual layers borrow
' their source layer's table and forward change events to it, while naming helpers, clipboard
' copies and XML save and load sit on top of these table accessors.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Geospatial.DataStructures
Imports Geospatial.GDALAssist
Imports H5Assist.VB
Imports Microsoft.VisualBasic.FileIO
Imports RasMapperLib.Utilities
Imports System.Xml
Imports RasMapperLib.Utilities.XML
Imports Utility.Extensions
Public Class FeatureLayer
    Inherits Layer
    Implements IFeatureLayer


    ''' <summary>
    ''' Column name for the feature ID; insert and set write the row's position into this cell, and
    ''' it is one of the two names blacklisted from attribute pastes.
    ''' </summary>
    Public Const sFeatureID As String = "FID"
    ''' <summary>
    ''' Default column that stores the Feature object; the default columns always create it, while
    ''' subclasses can point FeatureColumnName at a different column for reads and writes.
    ''' </summary>
    Friend Const sFeature As String = "Feature"
    ''' <summary>
    ''' Attribute column holding a feature's display name; GetFeatureName, SetFeatureName and the
    ''' unique-name helpers only act on it when the table contains it.
    ''' </summary>
    Public Const sName As String = "Name"

    ''' <summary>
    ''' Written as the Type attribute of every feature element in XML metadata; XYZ and XYZM are
    ''' declared alongside, but only XY is written by this class.
    ''' </summary>
    Protected Const TypeXY As String = "XY"
    Protected Const TypeXYZ As String = "XYZ"
    Protected Const TypeXYZM As String = "XYZM"

    Protected Const XMLTypeAttr As String = "Type"
    Protected Const XMLNameAttr As String = "Name"
    Protected Const DTNameColumn As String = "Name"
    Protected Const sIsDefaultName As String = "IsDefaultName"

    ' private/protected fields
    Public Event FeatureChanged As EventHandler(Of FeatureChangedEventArgs)
    ''' <summary>
    ''' Raised before a table change, with arguments of the same shape as the matching
    ''' FeatureChanged; unlike FeatureChanged it is not held back by SuppressFeatureChanged.
    ''' </summary>
    Public Event FeatureChanging As EventHandler(Of FeatureChangedEventArgs)
    ''' <summary>
    ''' Raised once per fresh load, after OnFeatureTableLoaded has passed over every row.
    ''' </summary>
    Public Event FeatureTableLoaded As EventHandler

    ''' <summary>
    ''' Nothing until the first load or after ClearFeatureTable; row index equals feature ID for
    ''' every feature.
    ''' </summary>
    Private _dt As DataTable = Nothing ' attribute table
    ''' <summary>
    ''' Also refreshed on modifications and when the table is cleared, not only when features are
    ''' added or removed.
    ''' </summary>
    Private _featureTime As DateTime ' timestamp that is set when a feature is added or removed
    ''' <summary>
    ''' Captured at load and reset to the default DateTime by ClearFeatureTable.
    ''' </summary>
    Private _sourceFileTimestampOnLoad As DateTime
    ''' <summary>
    ''' Change counter, incremented atomically for each FeatureChanged that is not suppressed and
    ''' for each clear; callers compare FeatureChangedCount values to detect changes since they last
    ''' looked.
    ''' </summary>
    Private _featureChangedCount As Long = 0
    Private _labelFeaturesColumns As String(,) = Nothing
    Private _featureLabelColumnIndexes As Integer(,) = Nothing

    ''' <summary>
    ''' Nesting counter: SuppressTableReload(True) adds one and (False) removes one, and any
    ''' positive value makes ShouldFeatureTableReload return False, so calls must be paired.
    ''' </summary>
    Private _suppressTableReloadCount As Integer = 0
    ''' <summary>
    ''' Nesting counter in the same style; while positive, FeatureChangedInternal returns early, so
    ''' neither OnFeatureChanged nor the FeatureChanged event runs and extent, spatial index and
    ''' counters are left as they were.
    ''' </summary>
    Private _suppressFeatureChanged As Integer = 0

    Protected _hightlightFeature As Feature = Nothing
    Protected _hightlightFeatureRow As Integer = -1

    ''' <summary>
    ''' Watches only the source file's own name in its directory; made anew on each fresh load when
    ''' ListenForSourceFileChanges is on.
    ''' </summary>
    Private _watcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' True right after a load, save or clear; the first watcher event flips it to False, which is
    ''' the only state in which ShouldFeatureTableReload can return True.
    ''' </summary>
    Private _fileUpToDate As Boolean
    ''' <summary>
    ''' Per-column callbacks run from the table's ColumnChanged handler with the changed row; one
    ''' column can hold several, run in registration order.
    ''' </summary>
    Private _columnChangedActions As New Dictionary(Of String, List(Of Action(Of DataRow)))
    ''' <summary>
    ''' Pairs in-memory attribute columns with HDF dataset columns for the managed read and write
    ''' helpers; replaced by an empty manager whenever the table is cleared.
    ''' </summary>
    Private _dtManager As New DatatableLoadManager
    Private _dynamicSHPColumns As New List(Of Tuple(Of String, Type))
    ''' <summary>
    ''' Each column group's visibility as recorded when the default columns were created, keyed by
    ''' display name; XML save writes only groups whose current visibility differs from this.
    ''' </summary>
    Private _columnGroupDefaultVisibilities As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Built lazily by EnsureSpatialIndex and set to Nothing on each unsuppressed feature change
    ''' and on clear, so the next query rebuilds it from the current rows.
    ''' </summary>
    Protected _spatialIndex As SpatialIndex(Of Integer)

    Public ReadOnly Property LayerName As String Implements IFeatureLayer.LayerName
        Get
            Return Name()
        End Get
    End Property

    ''' <summary>
    ''' Insert, set and Feature reads all go through this name, so an override moves where features
    ''' are stored.
    ''' </summary>
    Public Overridable ReadOnly Property FeatureColumnName() As String
        Get
            Return sFeature
        End Get
    End Property

    ''' <summary>
    ''' Nothing means every row counts; a subclass predicate hides rows from filtered counts,
    ''' extent, selection and spatial queries.
    ''' </summary>
    Public Overridable ReadOnly Property FeatureRowFilter As Predicate(Of DataRow)
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DatatableManager As DatatableLoadManager
        Get
            Return _dtManager
        End Get
    End Property

    ' layer
    Private _DefaultLayerName As String = "Feature Layer"
    Public Overrides ReadOnly Property DefaultLayerName() As String
        Get
            Return _DefaultLayerName
        End Get
    End Property

    ''' <summary>
    ''' When True, AddAttributeColumn turns a free-range Name column into a grayed-out one;
    ''' AddAutoNameColumn sets it.
    ''' </summary>
    Public Overridable Property FeaturesRequireUniqueNames As Boolean = False

    Friend Overridable Property AllowZAndM As Boolean = True

    ''' <summary>
    ''' EndsWith is case-sensitive here, so a file ending in .SHP returns False.
    ''' </summary>
    Public Overridable ReadOnly Property CanAddOrRemoveAttributeColumns As Boolean
        Get
            Return SourceFilename.EndsWith(".shp") 'Yeah.  Open enough to say no to everything else explicitly
        End Get
    End Property

    ' constructors
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, forwardEditRequestsToParent As Boolean)
        MyBase.New(name, forwardEditRequestsToParent)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    ''' <summary>
    ''' Adopts the given table as it is: no default columns are added, and with no source filename
    ''' FeatureTable returns it without reading any file.
    ''' </summary>
    Public Sub New(name As String, useFeatureTable As DataTable)
        MyBase.New(name)
        _dt = useFeatureTable

    End Sub

    ''' <summary>
    ''' Passes the last valid index, FeatureCount - 1; with 10 features left, selections above 9 are
    ''' dropped.
    ''' </summary>
    Public Sub ValidateSelectedFeatures()
        Me.SelectedFeatures.RemoveIfGreaterThan(Me.FeatureCount - 1)
    End Sub

    Private _SelectedFeatures As New SelectedFeatureCollection
    Public Property SelectedFeatures As SelectedFeatureCollection

        Get
            Return _SelectedFeatures
        End Get
        Set(value As SelectedFeatureCollection)
            _SelectedFeatures = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on first read and again after a change has reset it; added features widen an
    ''' already computed extent instead.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            If _extent Is Nothing Then
                ComputeExtent()
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Returning False makes ShouldFeatureTableReload refuse reloads on source-file changes.
    ''' </summary>
    Public Overridable ReadOnly Property AutoUpdateOnSourceFileChange As Boolean
        Get
            Return True
        End Get
    End Property

    Private _CanExportAsShapefile As Boolean = True
    Public Overridable ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return _CanExportAsShapefile
        End Get
    End Property

    Private _CanFeaturesBeCopied As Boolean = True
    Public Overridable ReadOnly Property CanFeaturesBeCopied As Boolean
        Get
            Return _CanFeaturesBeCopied
        End Get
    End Property

    Private _CanExportAsPoints As Boolean = True
    Public Overridable ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return _CanExportAsPoints
        End Get
    End Property

    Private _CanLabelFeatures As Boolean = True
    Public Overridable ReadOnly Property CanLabelFeatures As Boolean
        Get
            Return _CanLabelFeatures
        End Get
    End Property

    ''' <summary>
    ''' Geometry layers are editable only when their geometry is not a result file; every other
    ''' layer is editable.
    ''' </summary>
    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            ' geometry features are not editable
            If TypeOf (Me) Is IGeometryLayer Then
                Return Not CType(Me, IGeometryLayer).Geometry.IsResultFile
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            ' geometry features cannot be moved to another level
            If TypeOf (Me) Is IGeometryLayer Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            ' geometry features cannot be renamed
            If TypeOf (Me) Is IGeometryLayer Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            ' geometry features cannot be removed
            If TypeOf (Me) Is IGeometryLayer Then
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A new set per call, so callers may add to it without affecting other callers.
    ''' </summary>
    Public Overridable ReadOnly Property PasteAttributeBlackList As HashSet(Of String)
        Get
            Dim blackList As New HashSet(Of String)
            blackList.Add(FeatureLayer.sFeature)
            blackList.Add(FeatureLayer.sFeatureID)
            Return blackList
        End Get
    End Property

    Protected Property MouseHighlightEnabled As Boolean = True

    ''' <summary>
    ''' Prefix for generated names, e.g. "Feature 1" from GetUniqueFeatureName or "Feature #3" from
    ''' GetSequentialFeatureName.
    ''' </summary>
    Public Overridable Property SimpleFeatureTypeName As String = sFeature

    ' shared private fields
    Private ReadOnly _loadFeatureTableLock As New Object

    Public Const sFeatureParametersGroup As String = "Feature Parameters"
    Protected _featureColumnGroup As New DataColumnGroup(sFeatureParametersGroup, False)
    Public Const sDynamicColumnsGroup As String = "User Added Columns"
    Protected _dynamicColumnsGroup As New DataColumnGroup(sDynamicColumnsGroup, True)

    ' implemented Layer extension methods
    Public Overridable Function FeatureTable() As DataTable Implements IFeatureLayer.FeatureTable

        ' Virtual layers never read their own file; each call goes through the source layer's
        ' table.
        If TypeOf Me Is IVirtualFeatureLayer Then
            Return GetFeatureTableVirtual()
        End If

        ' loading the feature table is a lengthy process so we lock this piece of code
        If _dt Is Nothing Then
            ' Double-checked lock: the outer test skips locking once the table exists, and this
            ' inner test returns a table another thread finished loading while this one waited.
            SyncLock _loadFeatureTableLock
                If _dt IsNot Nothing Then
                    Return _dt
                End If

                ' Both suppressors sit in Using blocks, so they end when the load completes, even
                ' if an exception escapes the catch below.
                Using ftSuppresion As New FeatureChangedSuppressor(Me)
                    Using trSuppression As New FeatureTableReloadSuppressor(Me)
                        ' store the timestamp of the source file when we load it
                        ' this is used to determine if the source file has been modified by others
                        ' which may want to reload this feature table
                        _sourceFileTimestampOnLoad = SourceFileDate

                        ' Default FID and Feature columns exist before reading, so loaders add
                        ' rows into that schema.
                        Me.InitializeEmptyFeatureTable()

                        ' Read failures do not propagate: the message goes to ErrorMessage and the
                        ' table keeps whatever rows were read before the failure, possibly none.
                        Try
                            LoadFeatureTable()
                        Catch ex As Exception
                            ErrorMessage = "Could not read features from '" & SourceFilename & "' - " & ex.Message
                        End Try

                        ' The earlier watcher is detached and disposed before a new one is made,
                        ' so a reload does not leave it running.
                        If _watcher IsNot Nothing Then
                            RemoveHandler _watcher.Changed, AddressOf OnSourceFileChanged
                            _watcher.Dispose()
                        End If
                        ' Created and Deleted go to the same handler as Changed, so replacing or
                        ' removing the file also marks the table stale.
                        If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists AndAlso SharedData.ListenForSourceFileChanges Then
                            _watcher = New System.IO.FileSystemWatcher
                            _watcher.Path = System.IO.Path.GetDirectoryName(SourceFilename)
                            _watcher.Filter = System.IO.Path.GetFileName(SourceFilename)
                            _watcher.EnableRaisingEvents = True
                            AddHandler _watcher.Changed, AddressOf OnSourceFileChanged
                            AddHandler _watcher.Created, AddressOf OnSourceFileChanged
                            AddHandler _watcher.Deleted, AddressOf OnSourceFileChanged
                        End If

                        ' The extent is computed here, so later reads of Extent do not start their
                        ' own full pass.
                        ComputeExtent()

                        ' we just loaded the layer, so it's up to date
                        Me._fileUpToDate = True
                    End Using
                End Using

                ' Runs inside the lock but after both Using blocks have ended, on a fully loaded
                ' table.
                FeatureTableLoadedInternal()
            End SyncLock
        Else
            ' A reader on another thread waits here until a load in progress has finished.
            SyncLock _loadFeatureTableLock
                ' The lock is re-entrant, so when a reload clears the table and calls FeatureTable
                ' again on this thread it takes the loading branch without deadlocking.
                ReloadFeatureTableIfNecessary()
            End SyncLock
        End If

        Return _dt
    End Function
    Protected Overrides Sub OnSourceFilenameChanged(oldName As String)
        MyBase.OnSourceFilenameChanged(oldName)
    End Sub

    ''' <summary>
    ''' True begins and False ends a suppression scope; an extra False drives the counter negative,
    ''' which no longer blocks reloads.
    ''' </summary>
    Public Sub SuppressTableReload(value As Boolean)
        If value Then
            _suppressTableReloadCount += 1
        Else
            _suppressTableReloadCount -= 1
        End If
    End Sub

    ''' <summary>
    ''' Same pairing rule as SuppressTableReload, applied to FeatureChanged.
    ''' </summary>
    Public Sub SuppressFeatureChanged(value As Boolean)
        If value Then
            _suppressFeatureChanged += 1
        Else
            _suppressFeatureChanged -= 1
        End If
    End Sub

    Private Function GetFeatureTableVirtual() As DataTable
        Dim vLayer = CType(Me, IVirtualFeatureLayer)
        Dim sourceLayer = vLayer.SourceLayer
        ' The source layer's FeatureTable call loads or reloads the source; when it returns the
        ' object already adopted, nothing more happens.
        If sourceLayer.FeatureTable Is _dt Then
            Return _dt
        End If

        ' Otherwise the source table is adopted and this layer's default columns and loader run
        ' against it.
        LoadFeatureTableFrom(sourceLayer)

        Return _dt
    End Function

    Private Sub OnSourceFileChanged(src As Object, e As System.IO.FileSystemEventArgs)
        ' Only the first event after a load, save or clear has any effect; later events while
        ' already stale are ignored, and nothing reloads until FeatureTable is next called.
        If _fileUpToDate Then
            ' this is expected to arrive after we load the file and we're not writing the file    
            _fileUpToDate = False
            Return
        End If

    End Sub

    Private Sub FeatureTableLoadedInternal()
        OnFeatureTableLoaded()
        RaiseEvent FeatureTableLoaded(Me, New EventArgs)
        ' Attribute callbacks are hooked after the loaded event, so values written during loading
        ' do not trigger them; the handler goes onto the table instance current at this point.
        AddHandler FeatureTable.ColumnChanged, AddressOf FeatureAttributeChanged
    End Sub

    ''' <summary>
    ''' Occurs every time after the load of feature table is complete. Used in inherited class when required to reset the derived feature attributes.
    ''' </summary>
    Protected Overridable Sub OnFeatureTableLoaded()
        ' Gives subclasses one pass over every row after loading; the base ResetFeatureAttributes
        ' does nothing.
        For fid = 0 To FeatureCount() - 1
            ResetFeatureAttributes(fid)
        Next
    End Sub

    ''' <summary>
    ''' Callbacks accumulate: registering the same action twice runs it twice per change.
    ''' </summary>
    Public Sub RegisterAttributeChangedAction(columnName As String, action As Action(Of DataRow))
        If Not _columnChangedActions.ContainsKey(columnName) Then
            _columnChangedActions(columnName) = New List(Of Action(Of DataRow))
        End If
        _columnChangedActions(columnName).Add(action)
    End Sub
    Private Sub FeatureAttributeChanged(ob As Object, ev As DataColumnChangeEventArgs)
        Dim actions As List(Of Action(Of DataRow)) = Nothing
        ' Columns without registered actions are ignored.
        If _columnChangedActions.TryGetValue(ev.Column.ColumnName, actions) Then
            For Each ac In actions
                ac.Invoke(ev.Row)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Clears the feature table then creates an empty table with only default columns.
    ''' </summary>
    Public Sub ResetFeatureTable()
        ClearFeatureTable()
        InitializeEmptyFeatureTable()
    End Sub

    ''' <summary>
    ''' Replaces any current table outright, without raising change events or clearing selection;
    ''' ResetFeatureTable clears first.
    ''' </summary>
    Public Sub InitializeEmptyFeatureTable()
        _dt = New DataTable
        Using tableReloadSuppressor As New FeatureTableReloadSuppressor(Me)
            LoadDefaultAttributeColumnsBase()
        End Using
    End Sub

    ''' <summary>
    ''' On a fresh table FID lands at ordinal 0 and Feature at ordinal 1; both are added through the
    ''' shared overload on _dt, not through FeatureTable.
    ''' </summary>
    Protected Overridable Sub LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(_dt, FeatureLayer.sFeatureID, GetType(Integer), Nothing, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(_dt, FeatureLayer.sFeature, GetType(Feature), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    ''' <summary>
    ''' Visibilities are recorded after the columns exist because they are read from the groups
    ''' attached to those columns.
    ''' </summary>
    Private Sub LoadDefaultAttributeColumnsBase()
        LoadDefaultAttributeColumns()
        RegisterDefaultColumnGroupVisibilities()
    End Sub

    Public Overrides Function LayerHasData(Optional hr As H5Reader = Nothing) As Boolean
        ' Before loading, the answer comes from the file alone, so the check does not force a full
        ' table load.
        If IsFeatureTableLoaded() = False Then
            Dim result As Boolean = False

            If String.IsNullOrEmpty(SourceFilename) = False Then
                Dim lowercaseExtension = System.IO.Path.GetExtension(SourceFilename).ToLowerInvariant()

                ' A missing file sets ErrorMessage and reports no data.
                If System.IO.File.Exists(SourceFilename) = False Then
                    Me.ErrorMessage = Layer.SourceFileDoesntExistMessage
                    Return False
                End If
                ' For a shapefile existence is enough; after the check above this is always True
                ' when reached.
                If lowercaseExtension = ".shp" Then
                    result = System.IO.File.Exists(SourceFilename)
                ElseIf TypeOf Me Is IGeometryLayer AndAlso (lowercaseExtension = ".hdf" OrElse lowercaseExtension = ".h5") Then
                    ' A reader is opened only when the caller passed none, and only that reader is
                    ' disposed here; a caller's reader stays open.
                    Dim needsDispose = False
                    If hr Is Nothing Then
                        needsDispose = True
                        hr = New H5Reader(SourceFilename)
                    End If

                    ' Virtual geometry layers are checked through a wrapper and the count
                    ' attribute they name; other geometry layers ask directly.
                    If TypeOf Me Is IVirtualFeatureLayer Then
                        result = GeometryLayerExtensions.HasFeatures(New GeometryLayerExtensions.VirtualGeometryWrapper(Me), CType(Me, IVirtualFeatureLayer).CountAttributeName, hr)
                    Else
                        result = CType(Me, IGeometryLayer).HasFeatures(hr)
                    End If
                    If needsDispose Then
                        hr.Dispose()
                    End If
                End If
            End If
            ' Other extensions, and HDF files on layers that are not geometry layers, report
            ' False.
            Return result
        Else
            ' Once loaded, rows hidden by FeatureRowFilter do not count.
            Return Me.FilteredFeatureCount() > 0
        End If
    End Function

    Protected Overridable Sub LoadFeatureTable()
        ' With no source filename nothing is read and the table keeps only its default columns.
        If String.IsNullOrEmpty(Me.SourceFilename) = False Then
            If System.IO.File.Exists(SourceFilename) = False Then
                ErrorMessage = Layer.SourceFileDoesntExistMessage
                Return
            End If

            Dim fileExtension As String = System.IO.Path.GetExtension(Me.SourceFilename).ToLowerInvariant()
            ' The extension is lower-cased first, so .SHP and .Shp load as shapefiles too.
            If fileExtension = ".shp" Then
                ShapefileStorage.LoadFeatureTable(Me.SourceFilename, Me)
            Else
                ' HDF input is read only by geometry layers; other extensions load nothing and set
                ' no error.
                If TypeOf Me Is IGeometryLayer Then
                    If fileExtension = ".hdf" OrElse fileExtension = ".h5" Then
                        Using hr As New H5Reader(Me.SourceFilename)
                            DirectCast(Me, IGeometryLayer).HDFLoadFeatureTable(hr)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub

    Public Overridable Function SaveFeatureTable() As Boolean
        Dim result As Boolean = SaveFeatureTableInternal()
        ' Marked up to date and the error cleared even when the write returned False.
        _fileUpToDate = True
        Me.ErrorMessage = ""
        Return result
    End Function

    Protected Overridable Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then
            Return False
        End If

        If String.IsNullOrEmpty(Me.SourceFilename) Then
            Return False
        End If

        Dim fileExtension As String = System.IO.Path.GetExtension(Me.SourceFilename).ToLower
        Using ftsuppressor As New FeatureTableReloadSuppressor(Me)
            If fileExtension = ".shp" Then
                Return ShapefileStorage.WriteShapefile(Me, Me.SourceFilename, "")
            Else
                If TypeOf Me Is IGeometryLayer Then
                    If fileExtension = ".hdf" OrElse fileExtension = ".h5" Then
                        Using hw As New H5Writer(Me.SourceFilename)
                            DirectCast(Me, IGeometryLayer).HDFSaveFeatureTable(hw)
                        End Using
                        ' HDF writes report True once the writer is disposed; failures only
                        ' surface as exceptions.
                        Return True
                    End If
                End If
            End If
        End Using

        ' Reached for unsupported extensions, and for HDF files on layers that are not geometry
        ' layers.
        Return False
    End Function

    Public Sub ClearFeatureTable()
        ' Dropping the table is what makes the next FeatureTable call read the source again.
        _dt = Nothing
        _dtManager = New DatatableLoadManager
        ' Time and counter change so anything comparing FeaturesTime or FeatureChangedCount treats
        ' the layer as changed.
        _featureTime = DateTime.Now
        Interlocked.Increment(_featureChangedCount)
        _sourceFileTimestampOnLoad = Nothing
        _fileUpToDate = True
        _extent = Nothing
        Me.ErrorMessage = ""

        ' Selected IDs referred to rows that no longer exist, so the selection is emptied.
        Me.ClearSelection()
        OnFeatureTableCleared()
    End Sub

    Public Function IsFeatureTableLoaded() As Boolean
        If _dt Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Event-handler form of LoadFeatureTableFrom; senders that are not feature layers are ignored.
    ''' </summary>
    Private Sub LoadExternalFeatureTable(sender As System.Object, ev As System.EventArgs)
        Dim flayer As FeatureLayer = TryCast(sender, FeatureLayer)
        If flayer IsNot Nothing Then
            LoadFeatureTableFrom(flayer)
        End If
    End Sub

    ''' <summary>
    ''' Shares the other layer's table object rather than copying it, so columns and rows added here
    ''' appear there too.
    ''' </summary>
    Private Sub LoadFeatureTableFrom(flyr As FeatureLayer)
        _dt = flyr.FeatureTable
        Using tableReloadSuppressor As New FeatureTableReloadSuppressor(Me)
            LoadDefaultAttributeColumnsBase()
            LoadFeatureTable()
        End Using
    End Sub

    ''' <summary>
    ''' A reload is clear-then-load; the clear raises no change events, but it empties the selection
    ''' and bumps the change counter.
    ''' </summary>
    Protected Overridable Sub ReloadFeatureTableIfNecessary()
        If ShouldFeatureTableReload() Then
            ClearFeatureTable()
            FeatureTable()
        End If
    End Sub

    Protected Overridable Function ShouldFeatureTableReload() As Boolean
        ' Any check can veto; only a stale file on a non-virtual layer that auto-updates, has a
        ' source file, is not suppressed and is not being edited gets reloaded.
        If _fileUpToDate Then
            Return False
        End If

        If Not AutoUpdateOnSourceFileChange Then
            Return False
        End If

        If _suppressTableReloadCount > 0 Then
            Return False
        End If

        If TypeOf Me Is IVirtualFeatureLayer Then
            ' There is an issue with re-reading the MeshCells File when the source layer is
            ' expected to re-read them from its source.  Plus I am not convinced this is the layer
            ' we should be looking at.
            Return False
        End If

        If String.IsNullOrEmpty(Me.SourceFilename) Then
            Return False
        End If

        If IsEditingData Then
            'The feature layer is being edited - Disabling this feature. Edits are not saved into a file until the feature is saved.
            Return False
        End If


        Return True
    End Function


    ''' <summary>
    ''' Extent and spatial index both depend on the rows, so both are dropped with the table.
    ''' </summary>
    Protected Overridable Sub OnFeatureTableCleared()
        ' You can't put this in IGeometryStorageLayer as some layers need it.  Like OutflowPoints
        ' and MeshFV2D when it's size is zero.
        _extent = Nothing
        _spatialIndex = Nothing
        Return
    End Sub

    Public Function Save() As Boolean
        Return SaveFeatureTable()
    End Function

    ''' <summary>
    ''' Registers the column in memory and with the manager, which pairs the in-memory name with
    ''' diskColumnName for later HDF reads and writes.
    ''' </summary>
    Public Sub AddManagedAttributeColumn(columnName As String, diskColumnName As String, columnType As Type, Optional group As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange, Optional outputMessageIfNotFound As Boolean = False)
        AddAttributeColumn(columnName, columnType, group, viewState)
        _dtManager.Add(columnName, diskColumnName, columnType, outputMessageIfNotFound, group, viewState)
    End Sub

    ''' <summary>
    ''' Write-only columns get no in-memory column; at write time the manager takes each value from
    ''' writeValue, which maps an Integer to a value.
    ''' </summary>
    Protected Sub AddManagedWriteOnlyAttributeColumn(Of T As {Structure})(diskColumnName As String, writeValue As Func(Of Integer, T))
        _dtManager.AddWriteOnly(diskColumnName, writeValue)
    End Sub

    ''' <summary>
    ''' Reads managed column values from datasetName into the current table, loading the table first
    ''' if needed.
    ''' </summary>
    Protected Sub ReadManagedColumns(hr As H5Reader, datasetName As String)
        DatatableManager.Read(hr, datasetName, FeatureTable)
    End Sub

    ''' <summary>
    ''' Reads only the column definitions, then creates each in-memory column without a group; names
    ''' already present are kept as they are.
    ''' </summary>
    Protected Sub ReadManagedColumnMetadata(hr As H5Reader, datasetName As String)
        DatatableManager.ReadColumns(hr, datasetName)
        For Each col In DatatableManager.ColumnList
            AddAttributeColumn(col.InMemoryName, col.Type, Nothing, col.ViewState)
        Next
    End Sub

    Protected Sub WriteManagedColumns(hw As H5Writer, datasetName As String)
        DatatableManager.Write(hw, datasetName, FeatureTable)
    End Sub

    Protected Sub WriteManagedColumnMetadata(hw As H5Writer, datasetName As String)
        DatatableManager.WriteColumns(hw, datasetName)
    End Sub

    Public Function AddAttributeColumn(columnName As String, columnType As Type, Optional group As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange) As Integer

        ' Example: with unique names required, adding "Name" as FreeRange makes it GrayedOut;
        ' other columns and other view states are untouched.
        If FeaturesRequireUniqueNames AndAlso columnName = FeatureLayer.sName AndAlso viewState = DataColumnViewState.FreeRange Then
            viewState = DataColumnViewState.GrayedOut
        End If

        ' Goes through FeatureTable, so the table is loaded first if it is not yet.
        Return AddAttributeColumn(FeatureTable(), columnName, columnType, group, viewState)
    End Function

    ''' <summary>
    ''' Adding a name that exists returns that column's ordinal and leaves its type, group and view
    ''' state unchanged, even if the requested type differs.
    ''' </summary>
    Public Shared Function AddAttributeColumn(dt As DataTable, columnName As String, columnType As Type, Optional group As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange) As Integer
        ' Locks on the table object, so concurrent adds to the same table run one at a time.
        SyncLock dt
            Dim col As Integer = dt.Columns.IndexOf(columnName)
            If col <> -1 Then
                Return col
            End If

            Dim newCol As New CustomDataColumn(columnName, columnType, viewState, group)
            dt.Columns.Add(newCol)

            Return newCol.Ordinal
        End SyncLock
    End Function

    '''<summary>Adds the 'Name' attribute and makes sure each feature has a name</summary>
    Public Sub AddAutoNameColumn()
        ' Each call attaches another handler; after one call, each added feature gets the next
        ' free name such as "Feature 1", and two calls rename each added feature twice.
        AddAttributeColumn(FeatureLayer.sName, GetType(String))
        FeaturesRequireUniqueNames = True
        AddHandler FeatureChanged, Sub(ob As Object, ev As FeatureChangedEventArgs)
                                       If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                                           For Each fid As Integer In ev.FeatureIndicesChanged
                                               SetUniqueFeatureName(fid)
                                           Next
                                       End If
                                   End Sub
    End Sub

    ''' <summary>
    ''' A name not in the table makes DataColumnCollection.Remove throw an ArgumentException.
    ''' </summary>
    Public Sub RemoveAttributeColumn(columnName As String)
        FeatureTable.Columns.Remove(columnName)
    End Sub

    Public Sub AppendFeatureTable(ftLayer As FeatureLayer)

        ' Create FeatureTable set of Columns can added to this one
        Dim sourceDataTable As DataTable = ftLayer.FeatureTable
        Dim thisDatatable As DataTable = Me.FeatureTable
        Dim mapping As New List(Of KeyValuePair(Of Integer, Integer))
        ' Builds source-to-target column index pairs: names must match, neither side may be
        ' read-only, and types must be equal or a Single/Double pair. Example: a Double "Depth"
        ' maps onto a Single "Depth"; an Integer onto a String is skipped.
        For i As Integer = 0 To sourceDataTable.Columns.Count - 1
            If sourceDataTable.Columns(i).ReadOnly Then Continue For
            Dim sidx As Integer = thisDatatable.Columns.IndexOf(sourceDataTable.Columns(i).ColumnName)
            If sidx > -1 Then
                If thisDatatable.Columns(sidx).ReadOnly Then Continue For
                If thisDatatable.Columns(sidx).DataType() Is sourceDataTable.Columns(i).DataType Then
                    mapping.Add(New KeyValuePair(Of Integer, Integer)(i, sidx))
                ElseIf (thisDatatable.Columns(sidx).DataType Is GetType(Single) AndAlso
                        sourceDataTable.Columns(i).DataType Is GetType(Double)) Then
                    mapping.Add(New KeyValuePair(Of Integer, Integer)(i, sidx))
                ElseIf (thisDatatable.Columns(sidx).DataType Is GetType(Double) AndAlso
                       sourceDataTable.Columns(i).DataType Is GetType(Single)) Then
                    mapping.Add(New KeyValuePair(Of Integer, Integer)(i, sidx))
                End If
            End If
        Next

        ' Rows are appended one at a time through AddFeature, so change events fire once per
        ' feature, before the attribute values are copied into the new row.
        For idx As Integer = 0 To ftLayer.FeatureCount - 1
            Dim ft As Feature = ftLayer.Feature(idx)
            Dim row As DataRow = AddFeature(ft)
            Dim srow As DataRow = ftLayer.FeatureRow(idx)
            For Each p As KeyValuePair(Of Integer, Integer) In mapping
                row(p.Value) = srow(p.Key)
            Next
        Next

    End Sub

    Public Sub CopyFeaturesAndAttributes(fid As Integer, copyFromLayer As FeatureLayer)
        CopyFeaturesAndAttributes(New Integer() {fid}, copyFromLayer)
    End Sub

    ''' <summary>
    ''' Unlike AppendFeatureTable, missing columns are created with the source's type, so every
    ''' writable source column ends up in this table.
    ''' </summary>
    Public Sub CopyFeaturesAndAttributes(fids As IList(Of Integer), copyFromLayer As FeatureLayer)
        Dim fDT = copyFromLayer.FeatureTable

        For listI As Integer = 0 To fids.Count - 1
            Dim fid As Integer = fids(listI)
            Dim copyFt As Feature = copyFromLayer.Feature(fid)
            Dim row As DataRow = AddFeature(copyFt)
            ' fids index source rows directly, so each must be a valid source row position.
            Dim sourceRow As DataRow = fDT.Rows(fid)

            For Each dCol As DataColumn In fDT.Columns
                If dCol.ReadOnly Then
                    Continue For
                End If
                ' Returns the existing ordinal when the column is already present, so later rows
                ' add no duplicate columns.
                Dim idx As Integer = AddAttributeColumn(dCol.ColumnName, dCol.DataType)
                row(idx) = sourceRow(dCol.Ordinal)
            Next

        Next

    End Sub
    ''' <summary>
    ''' Copies every source feature, in row order.
    ''' </summary>
    Public Sub CopyFeaturesAndAttributes(copyFromLayer As FeatureLayer)
        Dim fidList As List(Of Integer) = System.Linq.Enumerable.ToList(Enumerable.Range(0, copyFromLayer.FeatureCount))
        CopyFeaturesAndAttributes(fidList, copyFromLayer)
    End Sub

    ''' <summary>
    ''' Copies Features of the copyFromLayer into this, preserving all attribute fields of this layer
    ''' </summary>
    ''' <param name="copyFromLayer"></param>
    ''' <param name="featureRowMapping">Allows an assignment between rows in the copyFromLayer and the other featureLayer (this) that is doing the importing</param>
    ''' <remarks></remarks>
    Public Sub CopyFeaturesAndAttributesPreserveExistingRowsAndColumns(copyFromLayer As FeatureLayer,
                                                                       featureRowMapping As Dictionary(Of DataRow, DataRow))
        Dim thisFeatureRowMapping As New Dictionary(Of Feature, Integer)
        For fid As Integer = 0 To Me.FeatureCount - 1
            thisFeatureRowMapping.Add(Me.Feature(fid), fid)
        Next
        ' Only this layer's columns of simple value types and String are candidates; source
        ' columns missing here or of other types are skipped, so no column is added.
        Dim okColumns = ColumnNames({GetType(Integer), GetType(Boolean), GetType(Double), GetType(Single),
                                     GetType(String), GetType(Int16), GetType(Byte), GetType(Decimal)}).ToHashSet
        Dim otherDatatable = copyFromLayer.FeatureTable

        For fid = 0 To copyFromLayer.FeatureCount - 1
            Dim ft = copyFromLayer.Feature(fid)
            Dim otherRow = otherDatatable.Rows(fid)
            Dim thisRow As DataRow
            ' A source row already paired in featureRowMapping overwrites its paired row in this
            ' layer; any other source row becomes a new feature.
            If featureRowMapping.ContainsKey(otherRow) Then
                thisRow = featureRowMapping(otherRow)
            Else
                thisRow = AddFeature(ft)
            End If
            'Import data to each column from the Others datable
            For colIdx = 0 To otherDatatable.Columns.Count - 1
                Dim othercol = otherDatatable.Columns(colIdx)
                If Not okColumns.Contains(othercol.ColumnName) Then
                    Continue For
                End If

                Dim thisColIdx = Me.FeatureTable.Columns(othercol.ColumnName).Ordinal
                thisRow(othercol.ColumnName) = otherRow(othercol.ColumnName)
            Next
            ' Reset the feature row linking each feature in otherDatatable to this FeatureLayer
            thisRow(FeatureLayer.sFeature) = ft
        Next

    End Sub

    ''' <summary>
    ''' Gives the target this layer's name and a separate copy of the table; the target's previous
    ''' table is discarded.
    ''' </summary>
    Public Overridable Sub CopyTo(Of T As [FeatureLayer])(fLayer As T)
        With fLayer
            .Name = Me.Name
            ._dt = Me.FeatureTable.Copy
        End With
    End Sub

    ''' <summary>
    ''' Swaps the table without adding default columns, raising events, or clearing selection or
    ''' extent.
    ''' </summary>
    Protected Sub OverrideFeatureTable(dt As DataTable)
        _dt = dt
    End Sub

    ''' <summary>
    ''' Every error is swallowed, so callers get no indication of whether anything was deleted.
    ''' </summary>
    Public Overridable Sub DeleteSourceFiles()
        If String.IsNullOrEmpty(SourceFilename) Then
            Return
        End If
        If System.IO.File.Exists(SourceFilename) = False Then
            Return
        End If
        Dim lowercaseExtension As String = System.IO.Path.GetExtension(SourceFilename).ToLower
        Try
            If lowercaseExtension = ".shp" Then
                ShapefileStorage.Delete(SourceFilename)
            ElseIf lowercaseExtension = ".vrt" Then
                ' For a .vrt, the source files it lists are deleted one by one, each failure
                ' ignored so the rest are still tried.
                Dim x = GDALRaster.GetVRTSources(SourceFilename)
                For Each s In x
                    Try
                        If System.IO.File.Exists(s) Then
                            System.IO.File.Delete(s)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            ElseIf System.IO.File.Exists(SourceFilename) Then
                System.IO.File.Delete(SourceFilename)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With no types every column name is returned; otherwise only columns whose DataType exactly
    ''' equals one of the given types.
    ''' </summary>
    Public Function ColumnNames(ParamArray types() As Type) As List(Of String)
        Dim result As New List(Of String)

        ' Called only to make sure the table is loaded, since the loop reads _dt directly.
        FeatureTable()

        For Each col As DataColumn In _dt.Columns()
            If types.Count = 0 OrElse types.Contains(col.DataType) Then
                result.Add(col.ColumnName)
            End If
        Next

        Return result
    End Function

    ''' <summary>Gets the names of column groups in the featurelayer for tree representation</summary>
    Public Overridable Function GetUniqueColumnGroups() As List(Of DataColumnGroup)
        ' A set, so a group shared by several columns is returned once.
        Dim result As New HashSet(Of DataColumnGroup)
        Dim initializedEmptyFeatureTable As Boolean = False
        ' A virtual layer with no table borrows its source layer's table, first creating an empty
        ' one there if needed, so groups can be listed without reading any file.
        If _dt Is Nothing AndAlso TypeOf Me Is IVirtualFeatureLayer Then
            If DirectCast(Me, IVirtualFeatureLayer).SourceLayer._dt Is Nothing Then
                initializedEmptyFeatureTable = True
                DirectCast(Me, IVirtualFeatureLayer).SourceLayer.InitializeEmptyFeatureTable()
            End If
            Me._dt = DirectCast(Me, IVirtualFeatureLayer).SourceLayer._dt
        End If

        ' With no table at all, a temporary empty one supplies the default columns' groups.
        If _dt Is Nothing Then
            initializedEmptyFeatureTable = True
            InitializeEmptyFeatureTable()
        End If

        For Each e In _dt.Columns
            Dim have = TryCast(e, CustomDataColumn)

            If have IsNot Nothing Then
                If have.Group IsNot Nothing Then
                    result.Add(have.Group)
                End If
            End If

        Next

        ' Temporary tables are dropped through ClearFeatureTable, which also empties the selection
        ' and bumps the change counter; the source layer's table is reset directly, without those
        ' effects.
        If initializedEmptyFeatureTable Then
            ClearFeatureTable()
            If TypeOf Me Is IVirtualFeatureLayer Then
                DirectCast(Me, IVirtualFeatureLayer).SourceLayer._dt = Nothing
            End If
        End If

        Return result.ToList
    End Function

    ''' <summary>
    ''' Copies let callers change IsVisible without touching the groups attached to the columns.
    ''' </summary>
    Public Overridable Function GetUniqueColumnGroupCopies() As List(Of DataColumnGroup)
        Dim groups = GetUniqueColumnGroups()
        For index = 0 To groups.Count - 1
            groups(index) = groups(index).GetCopy
        Next
        Return groups
    End Function

    Private Sub RegisterDefaultColumnGroupVisibilities()
        Dim d As List(Of DataColumnGroup)
        If TypeOf Me Is IVirtualFeatureLayer Then
            'This is resetting the features in the Feature Layer always for Virtual Feature layer after the feature are loaded(Bug : RASDev Ticket no:708)
            ' Hence calling 'GetUniqueColumnGroupCopies' method for Virtual Feature layer which creates a copy of it so that it doesn't affect the feature attributes 
            d = GetUniqueColumnGroupCopies()
        Else
            d = GetUniqueColumnGroups()
        End If
        ' Keyed by display name, so when two groups share a name the last one seen sets the
        ' default.
        For Each g In d
            _columnGroupDefaultVisibilities(g.DisplayName) = g.IsVisible
        Next
    End Sub

    ' feature functions
    Public Function AddFeature(feature As Feature) As DataRow
        ' FeatureCount is one past the last row, so the new feature gets the next ID.
        Return InsertFeature(FeatureCount, feature) ' the row is appended to the end
    End Function
    Public Function InsertFeature(fID As Integer, feature As Feature) As DataRow
        If SharedData.DebugEditingTools Then
        End If
        ' The new index is announced before the row exists and again after it is inserted.
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureAdded))
        Dim result = InsertFeatureInternal(fID, feature)
        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureAdded))
        Return result
    End Function
    Public Function AddFeatureRange(ftList As List(Of Feature)) As List(Of DataRow)
        Dim start As Integer = FeatureCount()
        Dim result As New List(Of DataRow)
        ' Enumerable.Range fixes the start at call time: with 5 features and 3 new ones the
        ' indices are 5, 6 and 7, and both events carry the whole range.
        Dim idxArr = Enumerable.Range(Me.FeatureCount, ftList.Count)

        Me.FeatureChangingInternal(New FeatureChangedEventArgs(idxArr, FeatureChangedType.FeatureAdded))
        Dim idx As Integer = 0

        For Each fID As Integer In idxArr
            Dim feature As Feature = ftList(idx)
            If SharedData.DebugEditingTools Then
            End If
            result.Add(InsertFeatureInternal(fID, feature))
            idx += 1
        Next

        FeatureChangedInternal(New FeatureChangedEventArgs(idxArr, FeatureChangedType.FeatureAdded))
        Return result
    End Function
    ''' <summary>
    ''' The row goes in at fID, so rows already at or after fID move down by one.
    ''' </summary>
    Private Function InsertFeatureInternal(fID As Integer, feature As Feature) As DataRow
        Dim dt As DataTable = FeatureTable()
        Dim row As DataRow = dt.NewRow
        row.Item(FeatureColumnName) = feature
        row.Item(sFeatureID) = fID
        dt.Rows.InsertAt(row, fID)

        Return row
    End Function

    ''' <summary>
    ''' Values are placed by column position, in order; a list with more items than the table has
    ''' columns throws.
    ''' </summary>
    Private Function InsertRowEventlessInternal(fID As Integer, rowObjs As IList(Of Object)) As DataRow
        Dim dt As DataTable = FeatureTable()
        Dim row As DataRow = dt.NewRow
        For index = 0 To rowObjs.Count - 1
            row.Item(index) = rowObjs(index)
        Next
        dt.Rows.InsertAt(row, fID)

        Return row
    End Function

    Public Function InsertFeatureRange(fidFeatureMap As Dictionary(Of Integer, Feature)) As Dictionary(Of Integer, DataRow)
        ' Keys are sorted ascending so each is the final position of its feature. Example: rows
        ' A,B,C,D with keys 1 and 4: X goes in at 1 giving A,X,B,C,D, then Y at 4 giving
        ' A,X,B,C,Y,D.
        Dim indexList = From kvp In fidFeatureMap
                        Select kvp.Key
                        Order By Key
        Dim result As New Dictionary(Of Integer, DataRow)

        FeatureChangingInternal(New FeatureChangedEventArgs(indexList, FeatureChangedType.FeatureAdded))

        For Each idx In indexList
            Dim f = fidFeatureMap(idx)
            Dim dr As DataRow = InsertFeatureInternal(idx, f)
            result.Add(idx, dr)
        Next

        FeatureChangedInternal(New FeatureChangedEventArgs(indexList, FeatureChangedType.FeatureAdded))
        Return result
    End Function

    ''' <summary>
    ''' Inserts a raw row with no change events and no extent or spatial index update.
    ''' </summary>
    Public Sub InsertRowEventless(fid As Integer, data As IList(Of Object))
        InsertRowEventlessInternal(fid, data)
    End Sub

    ''' <summary>
    ''' Same ascending key order as InsertFeatureRange, with rows given as raw value lists; events
    ''' are raised once around the whole batch.
    ''' </summary>
    Public Sub InsertDatarowRange(rowMap As Dictionary(Of Integer, IList(Of Object)))
        Dim indexList = From kvp In rowMap
                        Select kvp.Key
                        Order By Key
        FeatureChangingInternal(New FeatureChangedEventArgs(indexList, FeatureChangedType.FeatureAdded))
        For Each idx In indexList
            InsertRowEventlessInternal(idx, rowMap(idx))
        Next
        FeatureChangedInternal(New FeatureChangedEventArgs(indexList, FeatureChangedType.FeatureAdded))
    End Sub

    Public Function GetValuesFromColumn(colName As String) As List(Of Object)
        Dim attributes As New List(Of Object)

        Dim dt = FeatureTable()
        Dim idx As Integer = -1
        For col As Integer = 0 To dt.Columns.Count - 1
            If dt.Columns(col).ColumnName = colName Then
                idx = col
                Exit For
            End If
        Next

        ' An unknown column name yields an empty list rather than an error; otherwise one value
        ' per row in row order, with DBNull for empty cells.
        If idx = -1 Then
            Return attributes
        End If

        For row As Integer = 0 To dt.Rows.Count - 1
            Dim r = dt.Rows(row)

            attributes.Add(r(idx))
        Next

        Return attributes
    End Function

    Public Function SetFeature(fID As Integer, feature As Feature) As DataRow

        Me.FeatureChangingInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureModified))

        If SharedData.DebugEditingTools Then
        End If
        ' Writes the FID cell as well as the feature, so the row's FID matches its position after
        ' the set.
        Dim result = SetFeatureEventless(fID, feature)

        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureModified))
        Return result
    End Function

    ''' <summary>
    ''' Reads _dt directly, so the table must already be loaded.
    ''' </summary>
    Private Function SetFeatureEventless(fid As Integer, ft As Feature) As DataRow
        Dim row = _dt.Rows(fid)
        row.Item(sFeatureID) = fid
        row.Item(FeatureColumnName) = ft
        Return row
    End Function

    Public Sub DeleteFeature(fID As Integer)
        ' Captured before removal so both events can carry the deleted feature.
        Dim feature As Feature = Me.Feature(fID)
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureDeleted, feature))
        _dt.Rows.RemoveAt(fID)
        Me.ValidateSelectedFeatures()

        FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureDeleted, feature))
    End Sub

    Public Sub DeleteFeatureRange(fIDs As IEnumerable(Of Integer))
        ' sorted featureIndices to delete from high index to low index
        Dim orderedIndices = (From fidx In fIDs Order By fidx Descending Select fidx)
        ' This list goes out with FeatureChanging while still empty and is filled during removal,
        ' so it holds the features only by the time FeatureChanged is raised.
        Dim features As New List(Of Feature)
        If SharedData.DebugEditingTools Then
        End If
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(orderedIndices, FeatureChangedType.FeatureDeleted, features))

        ' Going from the highest index down keeps lower indices valid: for {2, 5}, row 5 goes
        ' first and row 2 is still the same row.
        For Each idx In orderedIndices
            features.Add(Me.Feature(idx))
            _dt.Rows.RemoveAt(idx)
        Next

        Me.ValidateSelectedFeatures()
        FeatureChangedInternal(New FeatureChangedEventArgs(orderedIndices, FeatureChangedType.FeatureDeleted, features))
    End Sub
    ''' <summary>Deletes the range of rows from the start to start + count.</summary>
    Public Sub DeleteFeatureRange(start As Integer, count As Integer)
        Dim features As New List(Of Feature)
        Dim ordereIndices As New List(Of Integer)

        ' Example: start 3 and count 2 remove row 4 and then row 3; the features are captured
        ' before any removal, in that same order.
        For idx = start + count - 1 To start Step -1
            ordereIndices.Add(idx)
            features.Add(Me.Feature(idx))
        Next
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(ordereIndices, FeatureChangedType.FeatureDeleted, features))

        For idx = start + count - 1 To start Step -1
            _dt.Rows.RemoveAt(idx)
        Next

        If SharedData.DebugEditingTools Then
        End If
        Me.ValidateSelectedFeatures()
        FeatureChangedInternal(New FeatureChangedEventArgs(ordereIndices, FeatureChangedType.FeatureDeleted, features))
    End Sub

    Public Sub DeleteAllFeatures()
        If SharedData.DebugEditingTools Then
        End If
        ' An unloaded table is not loaded just to be emptied.
        If _dt Is Nothing OrElse
           _dt.Rows.Count = 0 Then
            Return
        End If
        Dim fcount = FeatureCount()
        Dim features As New List(Of Feature)
        For i = 0 To fcount - 1
            features.Add(Me.Feature(i))
        Next
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(Enumerable.Range(0, fcount),
                                               FeatureChangedType.FeatureDeleted, features))
        For idx = fcount - 1 To 0 Step -1
            _dt.Rows.RemoveAt(idx)
        Next

        ' Every row is gone, so the whole selection is emptied rather than trimmed.
        ClearSelection()
        Me.FeatureChangedInternal(New FeatureChangedEventArgs(Enumerable.Range(0, fcount),
                                               FeatureChangedType.FeatureDeleted, features))
    End Sub

    ''' <summary>
    ''' Hook run just before an editable feature is turned back into its saved form; the base does
    ''' nothing.
    ''' </summary>
    Public Overridable Sub BeforeFeatureSave(fid As Integer, feat As IEditableFeature)

    End Sub

    ''' <summary>
    ''' Replaces an editable feature with the result of its Save, without raising events; other
    ''' features are left alone.
    ''' </summary>
    Public Sub EnsureImmutableFeature(fid As Integer)
        Dim f = Me.Feature(fid)

        If TypeOf f Is IEditableFeature Then
            BeforeFeatureSave(fid, CType(f, IEditableFeature))
            SetFeatureEventless(fid, CType(f, IEditableFeature).Save())
        End If
    End Sub

    Public Sub EnsureAllFeaturesImmutable()
        For i = 0 To FeatureCount() - 1
            EnsureImmutableFeature(i)
        Next
    End Sub

    ''' <summary>
    ''' Returns the stored feature if it is already editable; otherwise stores a mutable view in its
    ''' place without events, so later Feature reads return that view until EnsureImmutableFeature
    ''' saves it.
    ''' </summary>
    Public Function EditableFeature(fid As Integer) As IEditableFeature
        Dim iff = Feature(fid)
        Dim iff1 = TryCast(iff, IEditableFeature)
        If iff1 IsNot Nothing Then
            Return iff1
        End If
        Dim editFeat As IEditableFeature = iff.GetMutableView
        SetFeatureEventless(fid, CType(editFeat, Feature))
        Return editFeat

    End Function
    ''' <summary>
    ''' These Notify methods let callers that changed features in place raise the Changing and
    ''' Changed events themselves; they do not touch the table.
    ''' </summary>
    Public Sub NotifyFeatureModifying(fIDs As List(Of Integer), transformer As Transform)
        Me.FeatureChangingInternal(New FeatureChangedEventArgs(fIDs, FeatureChangedType.FeatureModified, transformer))
    End Sub
    Public Sub NotifyFeatureChanging(ftce As FeatureChangedEventArgs)
        Me.FeatureChangingInternal(ftce)
    End Sub

    Public Sub NotifyFeatureModified(fID As Integer)
        Me.FeatureChangedInternal(New FeatureChangedEventArgs(fID, FeatureChangedType.FeatureModified))
    End Sub

    Public Sub NotifyFeatureModified(fIDs As IList(Of Integer))
        Me.FeatureChangedInternal(New FeatureChangedEventArgs(fIDs, FeatureChangedType.FeatureModified))
    End Sub

    Public Sub NotifyFeatureModified(fIDs As List(Of Integer), transformer As Transform)
        Me.FeatureChangedInternal(New FeatureChangedEventArgs(fIDs, FeatureChangedType.FeatureModified, transformer))
    End Sub
    Public Sub NotifyFeatureChanged(ftce As FeatureChangedEventArgs)
        Me.FeatureChangedInternal(ftce)
    End Sub

    '''<summary>Fires the FeatureChanged event which updates the TOC and redraws the map</summary>
    Private Sub FeatureChangedInternal(args As FeatureChangedEventArgs)
        ' Only the changed side can be suppressed; FeatureChangingInternal has no such check.
        If _suppressFeatureChanged > 0 Then
            Return
        End If

        OnFeatureChanged(args) ' just in case the class needs this
        RaiseEvent FeatureChanged(Me, args)
        ' A virtual layer repeats the change on its source layer, which runs that layer's own
        ' handling and event with the same arguments.
        If TypeOf Me Is IVirtualFeatureLayer Then
            CType(Me, IVirtualFeatureLayer).SourceLayer.FeatureChangedInternal(args)
        End If
    End Sub

    '''<summary>Fires the FeatureChanging event which updates the TOC and redraws the map</summary>
    Private Sub FeatureChangingInternal(args As FeatureChangedEventArgs)
        OnFeatureChanging(args) ' just in case the class needs this
        RaiseEvent FeatureChanging(Me, args)
        ' Same forwarding to the source layer as for FeatureChanged.
        If TypeOf Me Is IVirtualFeatureLayer Then
            CType(Me, IVirtualFeatureLayer).SourceLayer.FeatureChangingInternal(args)
        End If
    End Sub

    ''' <summary>
    ''' Marks the layer as changed by refreshing FeaturesTime alone; no event is raised and the
    ''' counter does not move.
    ''' </summary>
    Public Sub ForceFeatureChange(args As FeatureChangedEventArgs, plotLayers As Boolean)
        UpdateFeatureTime()
    End Sub

    Protected Overridable Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        ' When features are only added and an extent exists, it is widened feature by feature; any
        ' other change resets it so the next Extent read recomputes it.
        If args.ChangeType = FeatureChangedType.FeatureAdded AndAlso _extent IsNot Nothing Then
            For Each idx In args.FeatureIndicesChanged
                _extent = Vector.MaximumExtent(_extent, Feature(idx), False)
            Next
        Else
            _extent = Nothing
        End If
        UpdateFeatureTime()
        Interlocked.Increment(_featureChangedCount)

        ' Deleted indices no longer name the removed rows, so attribute resets are skipped for
        ' deletions.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fidx In args.FeatureIndicesChanged
                ResetFeatureAttributes(fidx)
            Next
        End If

        ' Every unsuppressed change, including attribute-only modifications, drops the spatial
        ' index.
        _spatialIndex = Nothing
    End Sub
    Protected Overridable Sub OnFeatureChanging(args As FeatureChangedEventArgs)
    End Sub

    Protected Sub UpdateFeatureTime()
        _featureTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Child class can override this method to reset features based on data changed in this  class.
    ''' </summary>
    ''' <param name="fid"></param>
    Protected Overridable Sub ResetFeatureAttributes(fid As Integer)
    End Sub

    ''' <summary>
    ''' Falls back to the feature ID when the name is empty or missing, so the label is not blank.
    ''' </summary>
    Public Overridable Function GetFeatureDisplayLabel(fid As Integer) As String
        Dim name = GetFeatureName(fid)
        If String.IsNullOrEmpty(name) Then
            Return fid.ToString()
        End If
        Return name
    End Function
    Public Overridable Function GetFeatureName(fid As Integer) As String
        ' TryCast gives Nothing for a DBNull or non-string cell; without a Name column the ID's
        ' text is returned.
        If FeatureTable.Columns.Contains(sName) Then
            Return TryCast(FeatureRow(fid).Item(sName), String)
        Else
            Return fid.ToString
        End If
    End Function

    ''' <summary>
    ''' Without a Name column this does nothing.
    ''' </summary>
    Public Overridable Sub SetFeatureName(fid As Integer, newName As String)
        If FeatureTable.Columns.Contains(sName) Then
            FeatureRow(fid).Item(sName) = newName
        End If
    End Sub

    ''' <summary>
    ''' Takes the next free name made of the type name, a space and a number.
    ''' </summary>
    Public Sub SetUniqueFeatureName(fid As Integer)
        SetFeatureName(fid, GetUniqueFeatureName)
    End Sub

    Public Function FeatureCount() As Integer
        ' Returns the number of features
        Return FeatureTable.Rows.Count
    End Function

    ''' <summary>
    ''' Returns the count of features that pass the feature row filter.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FilteredFeatureCount() As Integer
        ' Without a filter this is the plain row count; with one, each row is tested.
        If Me.FeatureRowFilter Is Nothing Then
            Return FeatureTable.Rows.Count
        End If

        Dim ftable = Me.FeatureTable
        Dim result As Integer = 0
        For Each r As DataRow In ftable.Rows
            If Me.FeatureRowFilter.Invoke(r) Then
                result += 1
            End If
        Next
        Return result

    End Function

    Public Overridable Function Feature(fId As Integer) As Feature
        Dim iFt = FeatureTable()
        ' Out-of-range IDs return Nothing, or throw IndexOutOfRangeException when
        ' SharedData.DebugMode is on.
        If fId >= iFt.Rows.Count OrElse fId < 0 Then
            If SharedData.DebugMode Then
                Throw New IndexOutOfRangeException()
            End If
            Return Nothing
        End If
        ' An empty cell or a non-Feature value goes to ResolveNullFeature, which returns Nothing
        ' unless overridden.
        Dim ft As Feature = TryCast(iFt.Rows(fId).Item(FeatureColumnName), Feature)
        If ft Is Nothing Then
            ft = ResolveNullFeature()
        End If
        Return ft
    End Function

    ''' <summary>
    ''' Override this to set what happens when a feature is asked for and is null
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ResolveNullFeature() As Feature
        Return Nothing
    End Function

    Public Function FeatureRow(fID As Integer) As DataRow
        ' Returns the feature with the specified index
        Dim iFt = FeatureTable()
        If fID >= iFt.Rows.Count OrElse fID < 0 Then
            If SharedData.DebugMode Then
                Throw New IndexOutOfRangeException()
            Else
                Return Nothing
            End If

        End If
        Return iFt.Rows(fID)
    End Function

    Public Function GetSequentialFeatureName(Optional overrideSimpleFeatureTypeName As String = Nothing) As String
        ' Numbering starts at FeatureCount, not 1: with three features, type name "Point" and one
        ' feature named "Point #3", the result is "Point #4". Each candidate is checked against
        ' every name.
        Dim idx = Me.FeatureCount - 1
        Dim isUniqueName As Boolean
        Dim typeName = SimpleFeatureTypeName
        If overrideSimpleFeatureTypeName IsNot Nothing Then
            typeName = overrideSimpleFeatureTypeName
        End If


        Do
            isUniqueName = True
            idx += 1
            For i = 0 To Me.FeatureCount - 1
                If GetFeatureName(i) = typeName & " #" & idx.ToString Then
                    isUniqueName = False
                    Exit For
                End If
            Next
        Loop Until isUniqueName
        Dim uniqueName As String = typeName & " #" & idx.ToString
        Return uniqueName
    End Function

    Public Function FeaturesTime() As DateTime
        ' Returns the time of the last added or removed feature
        ' Used to notify mapper which layers need to be redrawn in case of a change
        FeatureTable()
        ' The load above runs first, so a pending reload has already updated the time before it is
        ' returned.
        Return _featureTime
    End Function

    Public Function FeatureChangedCount() As Long
        Return _featureChangedCount
    End Function

    ''' <summary>
    ''' IDs of rows passing FeatureRowFilter in ascending order, or all IDs when there is no filter.
    ''' </summary>
    Public Function FilteredFIDS() As List(Of Integer)
        Dim filteredFIDList As New List(Of Integer)
        Dim featCount = FeatureCount()
        For i = 0 To (featCount - 1)
            If (Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter.Invoke(FeatureRow(i))) Then
                filteredFIDList.Add(i)
            End If
        Next
        Return filteredFIDList
    End Function

    ''' <summary>
    ''' Feature types the base layer accepts, returned by AvailableFeatureTypes.
    ''' </summary>
    Private Shared _typeList As New List(Of Type) From {
        GetType(Point),
        GetType(MultiPoint),
        GetType(Polyline),
        GetType(Polygon),
        GetType(Tin),
        GetType(MeshFV2D)
    }

    Public Overridable Function AvailableFeatureTypes() As List(Of Type)
        'Return a list containing the types of features a layer can have - The base Feature Layer can contain all types
        Return _typeList
    End Function

    ''' <summary>
    ''' Distinct runtime types of the stored features, in first-seen order.
    ''' </summary>
    Public Function ActualFeatureTypes() As List(Of Type)
        Return Features().Select(Function(ft) ft.GetType).Distinct().ToList()
    End Function

    Public Function ColumnMatchesType(colIdx As Integer, t As Type) As Boolean

        Dim dCol As DataColumn = FeatureTable.Columns(colIdx)

        If dCol.DataType Is GetType(Point2DCollection) Then
            Return True
        End If

        Return False
    End Function

    Public Overridable Sub ComputeExtent()
        ' computes the extent of the layer from the feature extents
        _extent = Nothing
        ' With no rows passing the filter, the extent stays Nothing.
        If Me.FilteredFeatureCount = 0 Then Return
        If Me.FeatureRowFilter IsNot Nothing Then
            Dim fts As New List(Of IExtent)
            Dim idx = 0
            ' idx runs alongside the rows so the feature read is the one in the row that passed.
            For Each r In FeatureRows()
                If Me.FeatureRowFilter.Invoke(r) Then
                    fts.Add(Feature(idx))
                End If
                idx += 1
            Next
            _extent = New Extent(fts.ToArray())
        Else
            _extent = New Extent(Features().Cast(Of IExtent).ToArray())
        End If

    End Sub

    ''' <summary>
    ''' Features are hashed in row order, so reordering the same features changes the hash.
    ''' </summary>
    Public Overridable Sub MD5HashAppend(hash As Hash)
        FeatureTable()
        For i = 0 To FeatureCount() - 1
            Feature(i).MD5HashAppend(hash)
        Next
    End Sub

    ''' <summary>
    ''' Only the layer name is written; the element is returned unattached for the caller to place.
    ''' </summary>
    Public Function GetLayerUpdateXML(doc As XmlDocument) As XmlElement
        Dim xmlLayer As XmlElement = doc.CreateElement("Layer")
        xmlLayer.SetAttribute(XMLNameAttr, Name)

        Return xmlLayer
    End Function

    Public Sub EnsureAllFeaturesHaveUniqueNames()
        For i = 0 To Me.FeatureCount - 1
            Dim myName As String = GetFeatureName(fid:=i)
            If String.IsNullOrEmpty(myName) Then
                SetUniqueFeatureName(fid:=i)
                Continue For
            End If

            ' Comparison ignores case and looks only at earlier features, so the first occurrence
            ' keeps its name. Example: "A", "a", "B" keep "A" and "B" and give the second a
            ' generated name.
            For i2 = 0 To i - 1
                Dim otherName As String = GetFeatureName(fid:=i2)
                If otherName.Equals(myName, StringComparison.CurrentCultureIgnoreCase) Then
                    ' Set the name of the duplicate(which is at location #i) to its unique name
                    ' This is to ensure that the Original-featurename is preserved, rather than
                    ' reassigning the same name to multiple layers.
                    SetUniqueFeatureName(fid:=i)
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills only empty names; duplicates are left alone.
    ''' </summary>
    Public Sub EnsureAllFeaturesHaveNames()
        For i1 = 0 To Me.FeatureCount - 1
            Dim myName As String = GetFeatureName(fid:=i1)
            If String.IsNullOrEmpty(myName) Then
                SetUniqueFeatureName(fid:=i1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' With the default type name the prefix is "Feature ", so results look like "Feature 1".
    ''' </summary>
    Public Overridable Function GetUniqueFeatureName() As String
        Return GetUniqueFeatureName(SimpleFeatureTypeName & " ")
    End Function

    Public Function GetUniqueFeatureName(prefix As String) As String
        ' Counts up from 1 until no feature has the name: with "Feature 1" and "Feature 2" taken
        ' the result is "Feature 3". Matching trims and lower-cases, so " feature 1 " also blocks
        ' "Feature 1".
        Dim idx As Integer = 1
        While ContainsFeatureName(prefix & idx.ToString)
            idx += 1
        End While

        Return prefix & idx.ToString
    End Function

    Public Function ContainsFeatureName(name As String) As Boolean
        Return GetFeatureByName(name) <> -1
    End Function

    ''' <summary>
    ''' Returns the FeatureID of the first feature to have a matching name, or -1 if this layer does not contain an Attribute with that value
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns>featureID or -1 if it was not found</returns>
    ''' <remarks></remarks>
    Public Function GetFeatureByName(name As String) As Integer
        If name Is Nothing Then
            Return -1
        End If

        ' Names compare after trimming and lower-casing; an empty name matches the first unnamed
        ' feature.
        For i = 0 To Me.FeatureCount - 1
            Dim otherName As String = GetFeatureName(fid:=i)
            If String.IsNullOrEmpty(otherName) Then
                If String.IsNullOrEmpty(name) Then
                    Return i
                End If
            ElseIf otherName.Trim.ToLower = name.Trim.ToLower Then
                Return i
            End If
        Next
        Return -1
    End Function
    Public Function GetUniqueColumnStringValue(columnName As String, prefix As String) As String
        Dim dt As DataTable = FeatureTable()
        Dim colIdx As Integer = FeatureTable.Columns.IndexOf(columnName)
        ' An unknown column gives an empty string. Otherwise numbering starts at 1 after a space:
        ' prefix "Reach" with "Reach 1" taken gives "Reach 2", with no trimming or lower-casing.
        If colIdx = -1 Then Return ""

        Dim idx As Integer = 1
        While ContainsColumnStringValue(dt, colIdx, prefix & " " & idx.ToString)
            idx += 1
        End While

        Return prefix & " " & idx.ToString
    End Function

    Public Function ContainsColumnStringValue(colIdx As Integer, value As String) As Boolean
        Return ColumnStringValueIndex(Me.FeatureTable, colIdx, value) >= 0
    End Function

    Public Function ContainsColumnStringValue(colName As String, value As String) As Boolean
        Return ColumnStringValueIndex(FeatureTable, FeatureTable.Columns.IndexOf(colName), value) >= 0
    End Function
    Private Function ContainsColumnStringValue(dt As DataTable, colIdx As Integer, value As String) As Boolean
        Return ColumnStringValueIndex(dt, colIdx, value) >= 0
    End Function
    Private Function ColumnStringValueIndex(dt As DataTable, colIdx As Integer, value As String) As Integer
        ' Walks Me.FeatureCount rows of dt, so dt must be this layer's table; an empty cell
        ' matches only an empty or Nothing value, and the first matching row index is returned.
        For i = 0 To Me.FeatureCount - 1
            Dim otherValue As String = TryCast(dt.Rows(i).Item(colIdx), String)
            If String.IsNullOrEmpty(otherValue) Then
                If String.IsNullOrEmpty(value) Then
                    Return i
                Else
                    Continue For
                End If
            End If

            If otherValue = value Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Both overloads hand parsing to TimeSeriesVariable.Parse, from a file name or from an open
    ''' reader.
    ''' </summary>
    Protected Function ReadVariableUnitDataset(h5Filename As String, dset As String) As List(Of TimeSeriesVariable)
        Return TimeSeriesVariable.Parse(h5Filename, dset)
    End Function
    Protected Function ReadVariableUnitDataset(h5r As H5Reader, dset As String) As List(Of TimeSeriesVariable)
        Return TimeSeriesVariable.Parse(h5r, dset)
    End Function


    ''' <summary>
    ''' Override to exclude single features from selection and from every spatial query in this
    ''' class.
    ''' </summary>
    Public Overridable Function FeatureIsHitTestable(fid As Integer) As Boolean
        Return True
    End Function

    Public Overridable Sub CopySelectedFeaturesToSharedDataClipboard()
        'clear SharedData Clipboard
        SharedData.CopiedFeatures.Clear()
        SharedData.CopiedFeaturesDataRows.Clear()
        SharedData.CopiedFromDataRows.Clear()
        SharedData.CopiedFeatureLayer = Me
        Dim Features As New List(Of Feature)
        ' Features are copied in selection order, and the same IDs go along so each row lines up
        ' with its feature.
        Dim fids = SelectedFeatures.FIDs().ToList
        For Each fid In fids
            Features.Add(Feature(fid))
        Next
        CopyFeaturesToSharedDataClipboardInternal(Features, Me, fids)
    End Sub

    Private Shared Sub CopyFeaturesToSharedDataClipboardInternal(features As IList(Of Feature), Optional featLayer As FeatureLayer = Nothing, Optional fids As IList(Of Integer) = Nothing)
        Dim FeatureSkipped As Boolean = False
        For idx As Integer = 0 To features.Count - 1
            Dim feature As Feature = features(idx)
            ' Features that are Nothing are skipped and reported once at the end; their rows are
            ' skipped too, so the feature and row lists stay aligned.
            If feature Is Nothing Then
                FeatureSkipped = True
                Continue For
            End If

            ' The clipboard keeps the EnsureImmutable form of each feature, and the same object
            ' goes into its copied row.
            Dim imm As Feature = feature.EnsureImmutable
            SharedData.CopiedFeatures.Add(imm)
            If featLayer IsNot Nothing Then
                Dim dr = featLayer.FeatureTable.NewRow
                ' A detached new row whose values are a shallow copy of the source row's
                ' ItemArray; only the Feature cell is replaced.
                dr.ItemArray = DirectCast(featLayer.FeatureTable.Rows(fids(idx)).ItemArray.Clone, Object())
                dr(featLayer.FeatureColumnName) = imm
                SharedData.CopiedFeaturesDataRows.Add(dr)
                ' A weak reference, so the clipboard does not keep the source row alive after it
                ' is removed or its table is dropped.
                SharedData.CopiedFromDataRows.Add(New WeakReference(Of DataRow)(featLayer.FeatureTable.Rows(fids(idx))))
            End If
        Next
        If FeatureSkipped Then
            SharedData.ReportMessage("Some features did not have GIS coordinates so they were not copied", False, False)
        End If
    End Sub
    ''' <summary>
    ''' Copies bare features with no layer, so both row lists stay empty.
    ''' </summary>
    Public Shared Sub CopyFeatureToSharedDataClipboard(feats As IList(Of Feature))
        'clear SharedData Clipboard
        SharedData.CopiedFeatures.Clear()
        SharedData.CopiedFeaturesDataRows.Clear()
        SharedData.CopiedFromDataRows.Clear()
        SharedData.CopiedFeatureLayer = Nothing
        CopyFeaturesToSharedDataClipboardInternal(feats)
    End Sub
    Public Sub CopyAllFeaturesToSharedDataClipboard()

        'clear SharedData Clipboard
        SharedData.CopiedFeatures.Clear()
        SharedData.CopiedFeaturesDataRows.Clear()
        SharedData.CopiedFromDataRows.Clear()
        SharedData.CopiedFeatureLayer = Me
        ' IDs 0 to FeatureCount - 1 pair each row with its feature by position.
        CopyFeaturesToSharedDataClipboardInternal(Features.ToList, Me, Enumerable.Range(0, FeatureCount).ToList)
    End Sub

#Region "FeatureLayer Tools"

    ''' <summary>
    ''' Title is the simple type name, the display label and a suffix: the geometry name for
    ''' non-result geometry, the plan short ID for result geometry plus " (Results)" when geometry
    ''' and plan short IDs match, and nothing for other layers.
    ''' </summary>
    Protected Friend Overridable Function GetCMSTitle(fid As Integer) As String
        Dim suffix = ""
        If TypeOf Me Is IGeometryLayer AndAlso Not CType(Me, IGeometryLayer).Geometry.IsResultFile() Then
            suffix = CType(Me, IGeometryLayer).Geometry.Name.InParentheses
        ElseIf TypeOf Me Is IGeometryLayer AndAlso CType(Me, IGeometryLayer).Geometry.IsResultFile() Then
            suffix = CType(Me, IGeometryLayer).Geometry.Results.PlanAttributes.PlanShortID.InParentheses
            If CType(Me, IGeometryLayer).Geometry.GeometryShortID() = CType(Me, IGeometryLayer).Geometry.Results.PlanAttributes.PlanShortID Then
                suffix &= " (Results)"
            End If
        End If
        Return [SimpleFeatureTypeName] & ": " & GetFeatureDisplayLabel(fid) & " " & suffix
    End Function

    ''' <summary>
    ''' Only geometry layers supply a terrain here; the base returns Nothing.
    ''' </summary>
    Protected Overridable Function GetAssociatedTerrainLayer() As TerrainLayer
        If TypeOf Me Is IGeometryLayer Then
            Return CType(Me, IGeometryLayer).GetAssociatedTerrainLayer()
        End If
        Return Nothing
    End Function

#Region "Selection"
    Public Sub AddSelected(featureID As Integer)
        Me.SelectedFeatures.Add(featureID)
    End Sub

    Public Sub ClearSelection()
        SelectedFeatures.ClearSelection()
    End Sub

    ''' <summary>
    ''' Built by SpatialIndex.GetAppropriateSpatialIndex on first use and reused until a change or
    ''' clear sets it back to Nothing.
    ''' </summary>
    Public Function EnsureSpatialIndex() As SpatialIndex(Of Integer)
        If _spatialIndex Is Nothing Then
            _spatialIndex = SpatialIndex.GetAppropriateSpatialIndex(Me)
        End If
        Return _spatialIndex
    End Function


    ''' <summary>
    ''' A point pick becomes an Extent built from the point and nearDistance, then a single
    ''' selection within it.
    ''' </summary>
    Public Overrides Function SetSelection(pointM As PointM, nearDistance As Double, selectionMode As SelectionMode, ByRef layerNeedsRedraw As Boolean) As Boolean
        Return SetSelection(New Extent(pointM, nearDistance, nearDistance), selectionMode, SelectionRange.SelectSingle, layerNeedsRedraw)
    End Function

    Public Overrides Function SetSelection(ext As Extent, selectionMode As SelectionMode, selectionRange As SelectionRange, ByRef layerNeedsRedraw As Boolean) As Boolean
        ' Always sets layerNeedsRedraw to False, and returns True unless an open feature is not a
        ' MultiPoint; unknown modes throw.
        layerNeedsRedraw = False
        Dim timer As Stopwatch = Stopwatch.StartNew()

        ' With a feature open, the pick selects points of that feature rather than whole features.
        Dim open = Me.SelectedFeatures.GetFirstOpenFeature

        If open IsNot Nothing Then
            Dim mpt As MultiPoint = TryCast(Me.Feature(open.FId), MultiPoint)
            If mpt Is Nothing Then
                Return False
            End If
            mpt.SelectPoints(ext, selectionMode, selectionRange, open)
        Else

            ' Replace clears the selection first. With SelectSingle it keeps only the lowest FID
            ' that is hit. Every mode skips features that are Nothing or have no points.
            If selectionMode = SelectionMode.Replace Then
                SelectedFeatures.ClearSelection()
                Dim selFIDs As New List(Of Integer)
                For fid As Integer = 0 To Me.FeatureCount - 1
                    Dim f = Me.Feature(fid)
                    If f Is Nothing OrElse f.Count = 0 Then Continue For
                    If Me.FeatureRowFilter IsNot Nothing AndAlso
                       Not Me.FeatureRowFilter(Me.FeatureRow(fid)) Then
                        Continue For
                    End If


                    If f.Intersects(ext) Then
                        If Me.FeatureIsHitTestable(fid) Then
                            selFIDs.Add(fid)
                            If selectionRange = SelectionRange.SelectSingle Then Exit For
                        End If
                    End If
                Next
                ' All hits are added in one AddRange after the scan.
                SelectedFeatures.AddRange(selFIDs)
            ElseIf selectionMode = SelectionMode.Append Then
                ' selectionRange does not limit Append, Deselect or Toggle; every hit is affected.
                For fid As Integer = 0 To Me.FeatureCount - 1
                    Dim f = Me.Feature(fid)
                    If f Is Nothing OrElse f.Count = 0 Then Continue For
                    If Me.FeatureRowFilter IsNot Nothing AndAlso
                       Not Me.FeatureRowFilter(Me.FeatureRow(fid)) Then
                        Continue For
                    End If
                    If Me.Feature(fid).Intersects(ext) Then
                        If Me.FeatureIsHitTestable(fid) Then
                            SelectedFeatures.Add(fid)
                        End If
                    End If
                Next
            ElseIf selectionMode = SelectionMode.Deselect Then
                For fid As Integer = 0 To Me.FeatureCount - 1
                    Dim f = Me.Feature(fid)
                    If f Is Nothing OrElse f.Count = 0 Then Continue For
                    If Me.FeatureRowFilter IsNot Nothing AndAlso
                       Not Me.FeatureRowFilter(Me.FeatureRow(fid)) Then
                        Continue For
                    End If
                    If Me.Feature(fid).Intersects(ext) Then
                        If Me.FeatureIsHitTestable(fid) Then
                            SelectedFeatures.Remove(fid)
                        End If
                    End If
                Next
            ElseIf selectionMode = SelectionMode.Toggle Then
                ' Toggle flips each hit on its own: a selected hit is removed, an unselected one
                ' added.
                For fid As Integer = 0 To Me.FeatureCount - 1
                    Dim f = Me.Feature(fid)
                    If f Is Nothing OrElse f.Count = 0 Then Continue For
                    If Me.FeatureRowFilter IsNot Nothing AndAlso
                       Not Me.FeatureRowFilter(Me.FeatureRow(fid)) Then
                        Continue For
                    End If
                    If Me.Feature(fid).Intersects(ext) Then
                        If Me.FeatureIsHitTestable(fid) Then
                            If SelectedFeatures.Contains(fid) Then
                                SelectedFeatures.Remove(fid)
                            Else
                                SelectedFeatures.Add(fid)
                            End If
                        End If
                    End If
                Next
            Else
                Throw New NotImplementedException
            End If
        End If

        timer.Stop()
        Dim c = SelectedFeatures.Count
        Return True
    End Function

    Public Overridable Function SpatialQueryFIDs(pt As PointM, dist As Double) As List(Of Integer)
        If Me.FeatureCount = 0 Then Return New List(Of Integer)
        ' Index results are only candidates; each is re-checked against the filter, exact
        ' intersection and hit-testability, and the IDs come back ascending without duplicates.
        Dim res = EnsureSpatialIndex.GetElements(pt, dist, True)
        Return res.OrderBy(Function(idx) idx).ToList().Distinct().Where(Function(x)

                                                                            If Me.FeatureRowFilter IsNot Nothing Then
                                                                                Return Me.FeatureRowFilter.Invoke(Me.FeatureRow(x)) AndAlso
                                                                                    Me.Feature(x).Intersects(pt, dist) AndAlso Me.FeatureIsHitTestable(x)
                                                                            Else
                                                                                Return Me.Feature(x).Intersects(pt, dist) AndAlso Me.FeatureIsHitTestable(x)
                                                                            End If
                                                                        End Function).ToList()

    End Function

    Public Overridable Function SpatialQueryFIDs(ext As Extent) As List(Of Integer)
        If Me.FeatureCount = 0 Then Return New List(Of Integer)
        Dim res = EnsureSpatialIndex.GetElements(ext, True)
        Return res.OrderBy(Function(idx) idx).ToList().Distinct().Where(Function(x)
                                                                            If Me.FeatureRowFilter IsNot Nothing Then
                                                                                Return Me.FeatureRowFilter.Invoke(Me.FeatureRow(x)) AndAlso
                                                                                    Me.Feature(x).Intersects(ext) AndAlso Me.FeatureIsHitTestable(x)
                                                                            Else
                                                                                Return Me.Feature(x).Intersects(ext) AndAlso Me.FeatureIsHitTestable(x)
                                                                            End If
                                                                        End Function).ToList()
    End Function

    Public Overridable Function SpatialQueryFID(pt As PointM, dist As Double) As Integer
        If Me.FeatureCount = 0 Then Return -1
        Dim res = EnsureSpatialIndex.GetElements(pt, dist, True).OrderBy(Function(idx) idx).ToList()
        'Ensure the ordering of results already produce the most prominent Feature.
        If res.Count > 0 Then
            ' Candidates are tried from the highest ID down, so when several features match the
            ' highest ID wins; -1 when none does.
            For i As Integer = res.Count - 1 To 0 Step -1
                Dim idx = res(i)
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter.Invoke(Me.FeatureRow(idx)) Then
                    If Me.Feature(idx).Intersects(pt, dist) AndAlso Me.FeatureIsHitTestable(idx) Then
                        Return idx
                    End If
                End If
            Next
            Return -1

        End If
        Return -1
    End Function

    ''' <summary>
    ''' Same highest-ID-first rule as the point overload, applied to an extent.
    ''' </summary>
    Public Overridable Function SpatialQueryFID(ext As Extent) As Integer
        If Me.FeatureCount = 0 Then Return -1
        Dim res = EnsureSpatialIndex.GetElements(ext, True).OrderBy(Function(idx) idx).ToList()
        If res.Count > 0 Then
            'Ensure the ordering of results already produce the most prominent Feature.
            For i As Integer = res.Count - 1 To 0 Step -1
                Dim idx = res(i)
                If Me.FeatureRowFilter Is Nothing OrElse Me.FeatureRowFilter.Invoke(Me.FeatureRow(idx)) Then
                    If Me.Feature(idx).Intersects(ext) AndAlso
                        Me.FeatureIsHitTestable(idx) Then
                        Return idx
                    End If
                End If
            Next
            Return -1
        End If
        Return -1
    End Function
    ''' <summary>
    ''' List will be empty if there is nothing to be found.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="ext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpatialQuerySubfeatures(fid As Integer, ext As Extent) As List(Of Integer)
        Dim results As New List(Of Integer)
        Dim ft = Feature(fid)
        If FeatureRowFilter IsNot Nothing AndAlso Not FeatureRowFilter.Invoke(FeatureRow(fid)) Then
            Return results
        End If

        Dim mpt As MultiPoint = TryCast(ft, MultiPoint)
        If mpt Is Nothing Then
            Return results
        End If
        ' Points are tested from the last index to the first, so results come back in descending
        ' point order: for a 4-point feature with points 1 and 3 inside, the list is [3, 1].
        For ptIndex As Integer = mpt.Count - 1 To 0 Step -1
            Dim fea = Feature(fid)
            If fea IsNot Nothing AndAlso ext.Contains(mpt.PointM(ptIndex)) AndAlso FeatureIsHitTestable(fid) Then
                results.Add(ptIndex)
            End If
        Next
        Return results
    End Function
    ''' <summary>
    ''' List will be empty if there is nothing to be found.
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <param name="pt"></param>
    ''' <param name="dist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpatialQuerySubfeatures(fid As Integer, pt As PointM, dist As Double) As List(Of Integer)
        Dim results As New List(Of Integer)
        Dim fea = Feature(fid)
        If FeatureRowFilter IsNot Nothing AndAlso Not FeatureRowFilter.Invoke(FeatureRow(fid)) Then
            Return results
        End If
        If Not FeatureIsHitTestable(fid) Then
            Return results
        End If

        Dim mpt As MultiPoint = TryCast(fea, MultiPoint)
        If mpt Is Nothing Then
            Return results
        End If
        Dim res As List(Of Integer) = Nothing
        ' Candidates come from the feature's quadtree or its point spatial index, whichever it
        ' uses; a missing one yields an empty list, and each candidate is confirmed with CloseTo.
        If mpt.UsingQuadTree Then
            Dim tree = mpt.GetPointQuadTree
            If tree Is Nothing Then
                Return results
            End If
            res = tree.GetAllValuesWithinCircle(pt.X, pt.Y, dist)
        Else
            Dim sIdx = mpt.GetPointSpatialIndex
            If sIdx Is Nothing Then
                Return results
            End If
            res = sIdx.GetElements(pt.X, pt.Y, dist, True)
        End If
        For Each ptIndex In res
            If mpt.PointM(ptIndex).CloseTo(pt, dist) Then
                results.Add(ptIndex)
            End If
        Next
        Return results
    End Function

    Public Function SpatialQuerySubfeature(fid As Integer, ext As Extent) As Integer
        Throw New NotImplementedException() 'UNUSED
    End Function

    Public Overridable Function SpatialQuerySubfeature(fid As Integer, pt As PointM, dist As Double) As Integer
        Dim fea = Feature(fid)
        If FeatureRowFilter IsNot Nothing AndAlso Not FeatureRowFilter.Invoke(FeatureRow(fid)) Then
            Return -1
        End If
        Dim mpt As MultiPoint = TryCast(fea, MultiPoint)
        If mpt Is Nothing Then
            Return -1
        End If
        If mpt.Count = 0 Then
            Return -1
        End If

        Dim res As List(Of Integer) = Nothing
        If mpt.UsingQuadTree Then
            Dim tree = mpt.GetPointQuadTree
            If tree Is Nothing Then
                Return -1
            End If
            res = tree.GetAllValuesWithinCircle(pt.X, pt.Y, dist)
        Else
            Dim sIdx = mpt.GetPointSpatialIndex
            If sIdx Is Nothing Then
                Return -1
            End If
            res = sIdx.GetElements(pt.X, pt.Y, dist, True)
        End If
        ' Returns the first confirmed point in the order the index reports candidates, which need
        ' not be the nearest.
        For Each ptIndex In res
            If mpt.PointM(ptIndex).CloseTo(pt, dist) Then
                Return ptIndex
            End If
        Next
        Return -1
    End Function

    '''<summary>Computes the extent of all selected features</summary>
    Public Function GetSelectionExtent() As Extent
        ' Nothing when there is no selection or no selected feature has a finite extent.
        If SelectedFeatures Is Nothing Then Return Nothing
        If SelectedFeatures.Count = 0 Then Return Nothing
        Dim ext As Extent = Nothing
        For Each selFeat In SelectedFeatures
            Dim feature = Me.Feature(selFeat.FId)
            If feature Is Nothing Then Continue For

            ' A selected feature hidden by the filter raises an exception instead of being
            ' skipped.
            If FeatureRowFilter IsNot Nothing AndAlso Not FeatureRowFilter.Invoke(FeatureRow(selFeat.FId)) Then
                Throw New Exception("You filtered out a selected feature, it should not have been selected in the first place.")
            End If
            Dim fExt As Extent = feature.GetExtent()
            If RasMapperLib.Extent.IsNullOrInfinite(fExt) Then
                Continue For
            End If

            If ext Is Nothing Then
                ext = fExt
            Else
                ' Merged through UnionXY, so the result spans every usable selected feature in X
                ' and Y.
                ext = fExt.UnionXY(ext)
            End If

            Dim b As Boolean = selFeat.IsOpen

        Next
        Return ext
    End Function

    Public Function ComputeCentroidSelectedFeatures() As PointM
        Dim x As Double = 0
        Dim y As Double = 0
        ' Plain mean of feature centroids, not weighted by size: centroids (0,0) and (4,2) give
        ' (2,1). With nothing selected, the Double division 0/0 gives NaN coordinates.
        For Each selFID In SelectedFeatures.FIDs
            Dim f = Me.Feature(selFID)
            If FeatureRowFilter IsNot Nothing AndAlso Not FeatureRowFilter.Invoke(FeatureRow(selFID)) Then
                Throw New Exception("You filtered out a selected feature, it should not have been selected in the first place.")
            End If
            Dim cent As PointM = f.Centroid
            x += cent.X
            y += cent.Y
        Next
        Dim xCent As Double = x / SelectedFeatures.Count
        Dim yCent As Double = y / SelectedFeatures.Count
        Return New PointM(xCent, yCent)
    End Function

#End Region

#End Region

#Region "XML IO"

    '''<summary>Saves the 'Feature' datacolumngroup metadata and all vertices</summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        ' save alterations to the data column groups

        Dim gc As List(Of DataColumnGroup)
        ' Virtual layers read copies, matching the copies their defaults were recorded from.
        If TypeOf Me Is IVirtualFeatureLayer Then
            gc = GetUniqueColumnGroupCopies()
        Else
            gc = GetUniqueColumnGroups()
        End If
        Dim DataColumnGroupVisibilitiesNode As XmlElement = doc.CreateElement("DataColumnGroupVisibilities")
        Dim haveAChangedGroup As Boolean = False
        For Each colGroup In gc
            ' Only groups with a recorded default whose visibility now differs are written, and
            ' the parent element is added only if at least one is.
            If _columnGroupDefaultVisibilities.ContainsKey(colGroup.DisplayName) AndAlso
                _columnGroupDefaultVisibilities(colGroup.DisplayName) <> colGroup.IsVisible Then
                ' only save the change if it's different from the default value

                Dim visibilityNode As XmlElement = doc.CreateElement("DataColumnGroupVisibility")
                DataColumnGroupVisibilitiesNode.AppendChild(visibilityNode)
                visibilityNode.SetAttribute("DisplayName", colGroup.DisplayName)
                visibilityNode.SetAttribute("IsVisible", colGroup.IsVisible.ToString)
                haveAChangedGroup = True
            End If
        Next
        If haveAChangedGroup Then xmlLayer.AppendChild(DataColumnGroupVisibilitiesNode)

        'SaveFeaturess
        If TypeOf (Me) Is IRasmapFeatureLayer Then
            ' Each feature becomes an element named by XMLElementName holding its name, type XY
            ' and FeatureToCSV text; the group element is written even when there are no features.
            Dim flyr = DirectCast(Me, IRasmapFeatureLayer)
            Dim FeatureLayerNode As XmlElement = doc.CreateElement(flyr.XMLGroupName)
            xmlLayer.AppendChild(FeatureLayerNode)

            ' write all features of layer to file
            Dim fCount = Me.FeatureCount()
            If fCount = 0 Then
                Return
            End If
            For i As Integer = 0 To fCount - 1
                Dim nodeName = Me.GetFeatureName(i)

                Dim FeatureNode As XmlElement = doc.CreateElement(flyr.XMLElementName)
                FeatureLayerNode.AppendChild(FeatureNode)

                FeatureNode.SetAttribute(XMLNameAttr, nodeName)
                FeatureNode.SetAttribute(XMLTypeAttr, TypeXY)
                FeatureNode.InnerText = Me.FeatureToCSV(i)
            Next

        End If
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim gc As XmlNodeList = xmlLayer.SelectNodes("DataColumnGroupVisibilities/DataColumnGroupVisibility")

        Dim cg As List(Of DataColumnGroup)
        If TypeOf Me Is IVirtualFeatureLayer Then
            cg = GetUniqueColumnGroupCopies()
        Else
            cg = GetUniqueColumnGroups()
        End If
        ' Each saved entry sets the first group with a matching display name; entries without a
        ' match are ignored, and a missing IsVisible reads as False.
        For Each x As XmlNode In gc
            Dim DataColumnGroupName As String = StringAttribute(x, "DisplayName", "")
            Dim DataColumnGroupIsVisible As Boolean = BooleanAttribute(x, "IsVisible", False)
            For Each dcg As DataColumnGroup In cg
                If dcg.DisplayName = DataColumnGroupName Then
                    dcg.IsVisible = DataColumnGroupIsVisible
                    Exit For
                End If
            Next
        Next

        If TypeOf (Me) Is IRasmapFeatureLayer Then
            Dim f As IRasmapFeatureLayer = DirectCast(Me, IRasmapFeatureLayer)
            Dim FeaturesNode As XmlNode = xmlLayer.SelectSingleNode(f.XMLGroupName)
            ' The table is loaded first, so imported features are appended after any rows read
            ' from the source file.
            Me.FeatureTable()
            If FeaturesNode IsNot Nothing Then
                For Each x As XmlNode In FeaturesNode.SelectNodes(f.XMLElementName)
                    ' An exception while reading one element is swallowed and the loop moves on to
                    ' the next element.
                    Try
                        Dim name As String = x.Attributes("Name").Value
                        Dim type As String = x.Attributes(XMLTypeAttr).Value
                        Dim coordCSV As String = x.InnerText
                        ' CSVToFeature returns Nothing in the base class, so nothing is imported
                        ' unless a subclass overrides it.
                        Dim FeatureFromImport As Feature = Me.CSVToFeature(coordCSV, type)
                        If FeatureFromImport IsNot Nothing Then
                            Me.AddFeature(FeatureFromImport).Item("Name") = name
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

        End If

    End Sub

#End Region

#Region "MultiFileLayer Functions"
    ''' <summary>
    ''' A valid shapefile name expands to every file ShapefileStorage.GetAllFiles returns for it;
    ''' any other name uses the base list.
    ''' </summary>
    Public Overrides Function GetAllSourceFiles() As List(Of String)
        If ShapefileStorage.IsValidFilename(SourceFilename) Then
            Return ShapefileStorage.GetAllFiles(SourceFilename)
        End If

        Return MyBase.GetAllSourceFiles()
    End Function
#End Region


#Region "FeatureToCSV"
    ''' <summary>
    ''' The base versions write empty text and read back no feature; layers that keep features in
    ''' XML override both as a pair.
    ''' </summary>
    Protected Overridable Function FeatureToCSV(fId As Integer) As String
        Return ""
    End Function
    Protected Overridable Function CSVToFeature(featureCSV As String, typeName As String) As Feature
        Return Nothing
    End Function

#End Region


    ''' <summary>
    ''' Enumerates the current feature DataRows in the FeatureTable
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function FeatureRows() As IEnumerable(Of DataRow)
        ' The table and the loop bound are fixed when enumeration starts, so removing rows during
        ' enumeration makes dt.Rows(i) go past the end.
        Dim dt = FeatureTable()
        For i = 0 To dt.Rows.Count - 1
            Yield dt.Rows(i)
        Next

    End Function

    ''' <summary>
    ''' Enumerates the current features in the FeatureTable, allowing LINQ syntax to query Features
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function Features() As IEnumerable(Of Feature)
        ' Yields through Feature, so empty cells come back through ResolveNullFeature and may be
        ' Nothing.
        For i = 0 To FeatureCount() - 1
            Yield Feature(i)
        Next

    End Function
    ''' <summary>
    ''' Enumerates the current features in the FeatureTable and only yield types that derive for the inputted type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function FeaturesOfType(Of T As Feature)() As IEnumerable(Of T)
        ' TypeOf is False for Nothing, so unresolved features are skipped; subclasses of T are
        ' included.
        For i = 0 To FeatureCount() - 1
            Dim f = Feature(i)
            If TypeOf f Is T Then
                Yield CType(f, T)
            End If
        Next
    End Function

    ''' <summary>
    ''' Enumerates the current features in the FeatureTable and only yield types that Equals the inputted type.  It will not give derived classes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Iterator Function FeaturesOfExactType(Of T As Feature)() As IEnumerable(Of T)
        ' Compares the runtime type with GetType(T), so subclasses of T are left out.
        For i = 0 To FeatureCount() - 1
            Dim f As Feature = Feature(i)
            If f.GetType Is GetType(T) Then
                Yield CType(f, T)
            End If
        Next
    End Function

End Class
