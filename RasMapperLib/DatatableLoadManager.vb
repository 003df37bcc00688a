' Keeps a list of table columns, each with a name in memory, an optional name in an HDF5 dataset,
' a type, a group and a view state, alongside an HDF5 memory/disk map that moves values between
' those columns and a dataset. The Add methods register columns in the list, the map, or both.
' InitializeDataTable builds the DataTable schema from the list, and Read and Write hand the row
' data to the map. ReadColumns and WriteColumns store the column list itself as a compound
' dataset. Merge, LoadFrom and IsEquivalent build or compare managers from these lists.
#Region "Imports"

Imports System.Runtime.CompilerServices
Imports H5Assist
Imports H5Assist.Identifiers
Imports Geospatial.GDALAssist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility
Imports Utility.Extensions

#End Region

''' <summary>
''' Data Table Loader
''' </summary>
Public Class DatatableLoadManager

#Region "Subclass for Column and Enumerator for Data/Memory Mapping"

    ''' <summary>
    ''' What a mapped column looks like, contains
    ''' the columnName as in memory and as on disk
    ''' and the object type that the disk value should be
    ''' read as
    ''' </summary>
    Public Class MappedColumnDefinition

        ''' <summary>
        ''' The constructor does not set Mapping, so a new definition keeps the enum default,
        ''' MemoryOnly.
        ''' </summary>
        Public Sub New(ByVal memoryColumnName As String, ByVal diskName As String, ByVal colType As Type, Optional colGroup As DataColumnGroup = Nothing, Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange)
            InMemoryName = memoryColumnName
            Me.DiskName = diskName
            Type = colType
            Group = colGroup
            Me.ViewState = viewState
        End Sub

        Public InMemoryName, DiskName As String
        Public Mapping As DatatableLoadManager.MemoryDiskMappingType
        Public Type As Type
        Public ViewState As DataColumnViewState = DataColumnViewState.FreeRange
        Public Group As DataColumnGroup = Nothing

        ''' <summary>
        ''' Compares names, Mapping and Type by reference identity. Group and ViewState are ignored,
        ''' so two columns that differ only in view state still count as equivalent.
        ''' </summary>
        Public Function IsEquivalent(ByVal other As MappedColumnDefinition) As Boolean
            If Me.InMemoryName = other.InMemoryName _
                AndAlso Me.DiskName = other.DiskName _
                AndAlso Me.Mapping = other.Mapping _
                AndAlso Me.Type Is other.Type Then
                Return True
            End If
            Return False
        End Function

    End Class

    Public Enum MemoryDiskMappingType
        ''' <summary>
        ''' Column is only mapped to and read from memory (provided a default value)
        ''' </summary>
        MemoryOnly = 0
        ''' <summary>
        ''' Column is only mapped to and read from disk.  It is not loaded in memory normally.
        ''' </summary>
        DiskOnly
        ''' <summary>
        ''' data column in memory name is different than on disk, but data will be mapped between them
        ''' </summary>
        MemoryAndDisk
    End Enum

#End Region

#Region "Variables and Properties"

    ''' <summary>
    ''' Holds columns in registration order, which is the order WriteColumns saves and
    ''' InitializeDataTable adds them. Columns registered through AddWriteOnly are not in this list.
    ''' </summary>
    Private _columnList As New List(Of MappedColumnDefinition)

    ''' <summary>
    ''' Returns new definition objects, so changing the returned list or its items does not alter
    ''' this manager. Mapping is not copied and reads as MemoryOnly in every copy.
    ''' </summary>
    Public ReadOnly Property ColumnList() As List(Of MappedColumnDefinition)
        Get
            Dim rV As New List(Of MappedColumnDefinition)
            For i = 0 To _columnList.Count - 1
                rV.Add(New MappedColumnDefinition(_columnList(i).InMemoryName, _columnList(i).DiskName, _columnList(i).Type,
                                                  _columnList(i).Group, _columnList(i).ViewState))
            Next
            Return rV
        End Get
    End Property

    ''' <summary>
    ''' Carries the columns that have a disk name, plus write-only values. Read and Write use it,
    ''' and _columnList does not drive them.
    ''' </summary>
    Private _h5MemoryMap As New HDF5MemoryDiskMap()

#End Region

#Region "Methods"

#Region "Loading and Initializing Data Table"

    ''' <summary>
    ''' Registers the column in both the disk map and the column list, so it takes part in table
    ''' setup and in dataset reads and writes.
    ''' </summary>
    Public Sub [Add](ByVal memoryColumnName As String,
                     ByVal diskColumnName As String,
                     ByVal colType As Type,
                     Optional ByVal outputMessageIfNotFound As Boolean = False,
                     Optional ByVal colGroup As DataColumnGroup = Nothing,
                     Optional ByVal viewState As DataColumnViewState = DataColumnViewState.FreeRange)
        _h5MemoryMap.Add(memoryColumnName, diskColumnName, colType, outputMessageIfNotFound)
        _columnList.Add(New MappedColumnDefinition(memoryColumnName, diskColumnName, colType, colGroup, viewState))
    End Sub

    Public Sub [Add](ByVal columnName As String,
                     ByVal colType As Type,
                     Optional ByVal outputMessageIfNotFound As Boolean = False,
                     Optional ByVal colGroup As DataColumnGroup = Nothing,
                     Optional ByVal viewState As DataColumnViewState = DataColumnViewState.FreeRange)
        ' DataColumns in memory and on disk have the same name
        _h5MemoryMap.Add(columnName, columnName, colType, outputMessageIfNotFound)
        _columnList.Add(New MappedColumnDefinition(columnName, columnName, colType, colGroup, viewState))
    End Sub

    ''' <summary>
    ''' The empty disk name keeps this column out of the disk map. ReadColumns relies on that empty
    ''' name to skip the map when it restores the column.
    ''' </summary>
    Public Sub AddMemoryOnly(ByVal memoryColumnName As String,
                             ByVal colType As Type,
                             Optional ByVal colGroup As DataColumnGroup = Nothing,
                             Optional ByVal viewState As DataColumnViewState = DataColumnViewState.FreeRange)
        _columnList.Add(New MappedColumnDefinition(memoryColumnName, "", colType, colGroup, viewState))
    End Sub

    ''' <summary>
    ''' Goes only to the disk map. The value for each row comes from writeValue, and no DataTable
    ''' column is created.
    ''' </summary>
    Public Sub AddWriteOnly(Of T As Structure)(ByVal diskColumnName As String, writeValue As Func(Of Integer, T))
        _h5MemoryMap.AddWriteOnly(Of T)(diskColumnName, writeValue)
    End Sub

    ''' <summary>
    ''' Consumes a datatable and initializes the columns
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <remarks></remarks>
    Public Sub InitializeDataTable(ByVal dt As DataTable)
        For i = 0 To _columnList.Count - 1
            Dim col As MappedColumnDefinition = _columnList(i)
            Dim memoryName As String = col.InMemoryName
            ' Columns the table already has are left untouched, even if their type differs, so
            ' calling this more than once does not duplicate columns.
            If dt.Columns.IndexOf(memoryName) = -1 Then
                dt.Columns.Add(New CustomDataColumn(memoryName, col.Type, col.ViewState, col.Group))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Consumes a hdf5 group and datatable and fills values into the data table
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <param name="dataset"></param>
    ''' <param name="dt"></param>
    ''' <remarks></remarks>
    Public Sub Read(ByVal hr As H5Reader, ByVal dataset As String, ByVal dt As DataTable)
        ' Delegates to the map, so only columns with a disk name or write-only entries are filled.
        ' Memory-only columns keep whatever the table holds.
        _h5MemoryMap.Read(hr, dataset, dt)
    End Sub

    Public Sub Write(ByVal hw As H5Writer, ByVal dataset As String, ByVal dt As DataTable)
        _h5MemoryMap.Write(hw, dataset, dt)
    End Sub

    ''' <summary>
    ''' Rebuilds definitions saved by WriteColumns and appends them to the columns already
    ''' registered. If the dataset is missing or has no elements, nothing changes.
    ''' </summary>
    Public Sub ReadColumns(ByVal hr As H5Reader, ByVal dataset As String)
        If hr.ExistsAsDataset(dataset) Then
            Dim elements = hr.ReadCompoundElements(dataset)
            If elements.Count > 0 Then
                Dim inMemoryNames() As String = Nothing
                Dim diskNames() As String = Nothing
                Dim colTypeNames() As String = Nothing
                Dim viewStates() As Integer = Nothing

                ' Fields are picked by name with RoughlyEquals, so their order in the file does
                ' not matter.
                For Each val As KeyValuePair(Of H5Assist.Identifiers.CompoundFieldDefinition, Array) In elements
                    If val.Key.Name.RoughlyEquals("InMemoryName") Then
                        inMemoryNames = val.Value
                    ElseIf val.Key.Name.RoughlyEquals("DiskName") Then
                        diskNames = val.Value
                    ElseIf val.Key.Name.RoughlyEquals("Type") Then
                        colTypeNames = val.Value
                    ElseIf val.Key.Name.RoughlyEquals("ViewState") Then
                        viewStates = val.Value
                    End If
                Next

                For i As Integer = 0 To inMemoryNames.Length - 1
                    ' Type names are resolved with Type.GetType from the full name that
                    ' WriteColumns stored. The group is not saved, so restored columns have none.
                    AddColumn(New MappedColumnDefinition(inMemoryNames(i), diskNames(i), Type.GetType(colTypeNames(i)), Nothing, CType(viewStates(i), DataColumnViewState)))
                    ' Memory-only columns were saved with an empty disk name, and this check keeps
                    ' them out of the disk map again.
                    If Not String.IsNullOrEmpty(diskNames(i)) Then
                        _h5MemoryMap.Add(inMemoryNames(i), diskNames(i), Type.GetType(colTypeNames(i)), False)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the column list as a one-dimensional compound dataset with one row per column. Its
    ''' fields are in-memory name, disk name, type full name and integer view state.
    ''' </summary>
    Public Sub WriteColumns(ByVal hw As H5Writer, ByVal dataset As String)
        Dim ftd As New CompoundTypeDefinition

        Dim inMemoryMaxLength As Integer = 0
        Dim diskMaxLength As Integer = 0
        Dim typeMaxLength As Integer = 0

        ' With an empty column list these arrays have zero length and every string width stays 0.
        Dim inMemoryNames(_columnList.Count - 1) As String
        Dim diskNames(_columnList.Count - 1) As String
        Dim colTypeNames(_columnList.Count - 1) As String
        Dim viewStates(_columnList.Count - 1) As Integer
        For i As Integer = 0 To _columnList.Count - 1
            ' Each string field is sized to the longest value in its column. For example, names
            ' "Flow" and "Elevation" give an InMemoryName width of 9.
            If _columnList(i).InMemoryName.Length > inMemoryMaxLength Then inMemoryMaxLength = _columnList(i).InMemoryName.Length
            If _columnList(i).DiskName.Length > diskMaxLength Then diskMaxLength = _columnList(i).DiskName.Length
            If _columnList(i).Type.FullName.Length > typeMaxLength Then typeMaxLength = _columnList(i).Type.FullName.Length

            inMemoryNames(i) = _columnList(i).InMemoryName
            diskNames(i) = _columnList(i).DiskName
            colTypeNames(i) = _columnList(i).Type.FullName
            viewStates(i) = _columnList(i).ViewState
        Next

        ' The order of these fields sets the indexes 0 to 3 that WriteColumns uses below, so both
        ' must change together.
        ftd.AddStringField("InMemoryName", inMemoryMaxLength)
        ftd.AddStringField("DiskName", diskMaxLength)
        ftd.AddStringField("Type", typeMaxLength)
        ftd.AddField(Of Integer)("ViewState")

        hw.Create1DCompoundDataset(dataset, _columnList.Count, ftd)

        Using writer As New VB.CompoundWriter(hw, dataset, _columnList.Count)
            writer.WriteColumn(0, inMemoryNames)
            writer.WriteColumn(1, diskNames)
            writer.WriteColumn(2, colTypeNames)
            writer.WriteColumn(Of Integer)(3, viewStates)
        End Using
    End Sub

    ''' <summary>
    ''' Returns a new manager and leaves both inputs as they are. It holds this manager's columns
    ''' first, then the other's.
    ''' </summary>
    Public Function Merge(ByVal dtManagerOther As DatatableLoadManager) As DatatableLoadManager
        Dim memMgr As New DatatableLoadManager
        For i As Integer = 0 To _columnList.Count - 1
            ' The same definition objects are shared with the source managers, not copied, and
            ' duplicate names are kept.
            memMgr.AddColumn(_columnList(i))
        Next
        For i As Integer = 0 To dtManagerOther._columnList.Count - 1
            memMgr.AddColumn(dtManagerOther._columnList(i))
        Next
        ' The disk map is merged on its own terms by HDF5MemoryDiskMap.Merge, separately from the
        ' column lists.
        memMgr._h5MemoryMap = _h5MemoryMap.Merge(dtManagerOther._h5MemoryMap)
        Return memMgr
    End Function

    Private Sub AddColumn(col As MappedColumnDefinition)
        _columnList.Add(col)
    End Sub

    ''' <summary>
    ''' Builds a manager from the layout of an existing compound dataset and throws
    ''' ArgumentException when the dataset does not exist.
    ''' </summary>
    Public Overloads Shared Function LoadFrom(hr As H5Reader, dataset As String) As DatatableLoadManager
        If Not hr.ExistsAsDataset(dataset) Then Throw New ArgumentException(dataset & " not found in " & hr.Filename)
        Dim rV = hr.ReadCompoundElements(dataset)

        Dim dm As New DatatableLoadManager
        For Each kvp In rV
            ' Each compound field becomes a column with the same memory and disk name, typed by
            ' the field's type. Group and view state keep their defaults.
            dm.Add(kvp.Key.Name, kvp.Key.Type)
        Next

        Return dm
    End Function

    ''' <summary>
    ''' Compares the two column lists in both directions. Both ByRef lists are always replaced, even
    ''' if the caller passed them in.
    ''' </summary>
    Public Function IsEquivalent(ByVal dtmCompare As DatatableLoadManager,
                                 Optional ByRef onlyInBase As List(Of MappedColumnDefinition) = Nothing,
                                 Optional ByRef onlyInNew As List(Of MappedColumnDefinition) = Nothing) As Boolean

        onlyInBase = New List(Of MappedColumnDefinition)()
        For i = 0 To _columnList.Count - 1
            Dim thisCol As MappedColumnDefinition = _columnList(i)
            ' Only one matching column is needed, so repeated columns are not counted. For
            ' example, {A, A} against {A} is equivalent.
            Dim result = dtmCompare._columnList.FirstOrDefault(Function(colMap) thisCol.IsEquivalent(colMap))

            If result Is Nothing Then
                onlyInBase.Add(thisCol)
            End If
        Next

        onlyInNew = New List(Of MappedColumnDefinition)()
        For i = 0 To dtmCompare._columnList.Count - 1
            Dim thisCol As MappedColumnDefinition = dtmCompare._columnList(i)
            Dim result = _columnList.FirstOrDefault(Function(colMap) thisCol.IsEquivalent(colMap))

            If result Is Nothing Then
                onlyInNew.Add(thisCol)
            End If
        Next

        ' For example, base {A, B} against {B, C} gives onlyInBase [A], onlyInNew [C], and returns
        ' False.
        Return onlyInBase.Count = 0 AndAlso onlyInNew.Count = 0

    End Function

#End Region

#End Region

End Class
