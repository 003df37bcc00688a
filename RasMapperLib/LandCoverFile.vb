Imports Geospatial.Rasters
Imports Geospatial.Vectors
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utilities
Imports Utility.Extensions
Imports System.Collections.Concurrent
Imports System.IO

Partial Public Class LandCoverFile

#Region "variables"
    Public Const INPUT_NAME As String = "Name Field"
    Public Const MAPPED_NAME As String = "Classification"
    Public Filename As String
    Public ShortName As String
    Public IsRaster As Boolean

    ''' <summary>
    ''' Represents the mapping of a raw input value to a named classification. May be left blank/nothing and user mapped later.
    ''' </summary>
    Public ValueToOutput As System.Data.DataTable

    Private _selectedIdentifierColumnName As String
    Private _restrictToExtent As Extent = Extent.Infinite
    ''' <summary>
    ''' Extent of every polygon read, before any restriction.
    ''' </summary>
    Public FullExtent As Extent
    ''' <summary>
    ''' Extent of the polygons kept (inside the restriction).
    ''' </summary>
    Public Extent As Extent

    ''' <summary>
    ''' Columns in the attribute table that are not calculated fields. If
    ''' user changes the name of one of these, they'll be told that their LandCoverFile
    ''' is broken and needs to be updated.
    ''' </summary>
    Public FieldColumns As New List(Of String)

    Public FieldColumnIdxs As New List(Of Integer)

    ''' <summary>
    ''' Text-based attributes that will
    ''' allow the user to identify which of their inputs should go into each
    ''' of the output columns.
    ''' </summary>
    Public AttributeColumns As List(Of String)

    Public FeatureTable As System.Data.DataTable
    Public PolygonsInBounds As New List(Of Integer)
    Public PolygonLayer As PolygonFeatureLayer

    Public NoDataValue As Integer
    Public CellSize As Double

    Public Units As String

    ''' <summary>
    '''  Extents after taking into consideration _restrictToExtent and converting units.
    ''' </summary>
    Public DesiredPixelExtents As PixelRange

    ''' <summary>
    '''  Extents after taking into consideration _restrictToExtent and converting units.
    ''' </summary>
    Public DesiredExtents As Geospatial.Vectors.Extent

    ''' <summary>
    ''' Set to true when _restrictToExtent leads to part of the input being ignored.
    ''' </summary>
    Public ToBeCropped As Boolean

    Public UsedProjectProjection As Boolean = False

    ''' <summary>
    ''' If the file does not define its own projection, we assume that it is the
    ''' same as the project in which the user opened RasMapper.
    ''' </summary>
    Public LocalProjection As Projection

    ''' <summary>
    ''' The projection of the project in which we're working.
    ''' </summary>
    Private _projectProjection As Projection

    Public ErrMsg As String
    Public Success As Boolean

    Public Const NODATASTR As String = "NoData"

#End Region

    Public Sub New(fileName As String, restrictToExtent As Extent, projectProjection As Projection)
        Me.Filename = fileName
        ShortName = System.IO.Path.GetFileName(fileName)
        _projectProjection = projectProjection
        If Extent.IsValid(restrictToExtent) Then
            _restrictToExtent = restrictToExtent
        End If

        ' True whenever a valid restricting extent was given, even if nothing ends up cut. An
        ' invalid extent is not stored and leaves this False.
        If _restrictToExtent Is Nothing Then
            ToBeCropped = False
        Else
            ToBeCropped = True
        End If
        ValueToOutput = New DataTable()
        Dim first = New DataColumn(INPUT_NAME, GetType(String))
        Dim second = New DataColumn(MAPPED_NAME, GetType(String)) 'types documentation: https://msdn.microsoft.com/en-us/library/ywy7h4bs(v=vs.110).aspx
        first.ReadOnly = True 'inputs are names found in teh file and cannot be changed.
        ValueToOutput.Columns.Add(first)
        ValueToOutput.Columns.Add(second)
        ' The two columns must exist before this call, because raster initialization and the
        ' identifier setter add rows to ValueToOutput.
        InitializeFile()
    End Sub

    Public Overrides Function ToString() As String
        Return ShortName
    End Function

    Private ReadOnly _vectorLookup As New Dictionary(Of String, Integer) 'keys are in same order as elements in table. These tell you which row of real data a given table value comes from.
    Private ReadOnly _rasterLookup As New Dictionary(Of Integer, Integer)

    Public Function VectorLookup(val As String) As Integer
        ' Throws KeyNotFoundException until SetNameIDMap has built the vector lookup, or for a
        ' value it does not hold.
        Return _vectorLookup(val)
    End Function

    Public Function PolygonLookup(polyIdx As Integer) As Integer
        Dim vectorValueColIdx As Integer = Me.FeatureTable.Columns.IndexOf(SelectedIdentifierColumn)
        ' polyIdx indexes FeatureTable rows. The identifier cell must be non-null, and its value
        ' must have been among the in-bounds values collected when the column was selected.
        ' Otherwise the conversion or the lookup throws.
        Dim vectorVal As String = Me.FeatureTable.Rows(polyIdx).Item(vectorValueColIdx)
        Return VectorLookup(vectorVal)
    End Function

    Public Function RasterLookup(val As Integer) As Integer
        ' Throws KeyNotFoundException until SetNameIDMap has built the raster lookup, or for a
        ' value it does not hold.
        Return _rasterLookup(val)
    End Function

#Region "Initialization"

    ''' <summary>
    ''' User-selected column value uniquely defines a Land Cover category. 
    ''' User may change this using a drop-down menu.
    ''' </summary>
    Public Property SelectedIdentifierColumn() As String
        Get
            Return _selectedIdentifierColumnName
        End Get
        Set(ByVal value As String)
            'Changing selected column might erase user-mapping.
            If value = _selectedIdentifierColumnName Then Return
            ' The field must be assigned before the rebuild below, because the column index is
            ' read back through this property.
            _selectedIdentifierColumnName = value

            'Populate values with the unique entries from the selected column
            ValueToOutput.Rows.Clear()
            Dim selectedColumnIdx = FeatureTable.Columns.IndexOf(SelectedIdentifierColumn)

            ' Only polygons in bounds contribute. Null cells are skipped, and duplicates collapse
            ' to one row by an exact, case-sensitive match.
            Dim uniqueEntries As New HashSet(Of String)
            For i = 0 To PolygonsInBounds.Count - 1
                Dim row = FeatureTable.Rows(PolygonsInBounds(i))
                'this code assumes that SelectedColumn is of type string.
                If Not IsDBNull(row(selectedColumnIdx)) Then
                    uniqueEntries.Add(CType(row(selectedColumnIdx), String))
                End If
            Next

            For Each row In uniqueEntries
                ValueToOutput.Rows.Add(row, row)
            Next

        End Set
    End Property

    Public Function ColumnType(ByVal colName As String) As Type
        Return FeatureTable.Columns(colName).DataType
    End Function

    Private Sub InitializeFile()
        'Fill out FeatureTable, AttributeColumns, ValueToOutput, and NoDataValue
        Dim ext As String = IO.Path.GetExtension(Filename)
        Dim dir As String = IO.Path.GetDirectoryName(Filename)
        Dim successFul As Boolean
        ' A .shp extension is tried first, then a file named "gdb" in the same folder selects
        ' SSURGO. Any other file is read as a raster.
        If ext.RoughlyEquals(".shp") Then
            successFul = InitializePolygon()
        ElseIf File.Exists(System.IO.Path.Combine(dir, "gdb")) Then
            successFul = InitializeSSURGO()
        Else
            successFul = InitializeRaster()
        End If

        ' On failure Success stays False, and the initializer that failed has already set ErrMsg.
        If successFul Then
            ErrMsg = ""
            Success = True
        End If
    End Sub

    Private Function InitializePolygon() As Boolean
        IsRaster = False
        PolygonLayer = New PolygonFeatureLayer("Polygons SHP", Filename)
        LocalProjection = ShapefileStorage.GetProjection(Filename)

        FeatureTable = PolygonLayer.FeatureTable

        If PolygonLayer.FeatureCount = 0 Then
            Success = False
            ErrMsg = ShortName & " has 0 features."
            Return False
        End If

        For i As Integer = 0 To PolygonLayer.FeatureCount - 1
            Dim f = PolygonLayer.Feature(i)
            If Not TypeOf (f) Is Polygon Then
                Success = False
                ErrMsg = ShortName & " is not a polygon shapefile."
                Return False
            End If

            Dim fExtent = CType(f, Polygon).ComputeExtent
            FullExtent = New Extent(FullExtent, fExtent)
            ' Polygons are kept if they overlap the restriction, not only if contained, so edge
            ' polygons are kept whole. FullExtent grows from every polygon and Me.Extent only from
            ' kept ones.
            If (Not ToBeCropped) OrElse fExtent.Overlaps(_restrictToExtent) Then
                PolygonsInBounds.Add(i)
                Me.Extent = New Extent(Me.Extent, fExtent)
            End If
        Next

        If PolygonsInBounds.Count = 0 Then
            Success = False
            ErrMsg = "There were no valid polygons in the target area for " & ShortName
            Return False
        End If

        AttributeColumns = New List(Of String)
        For i = 0 To FeatureTable.Columns.Count - 1
            Dim col As DataColumn = FeatureTable.Columns(i)
            ' Only writable string columns can serve as identifiers.
            If col.ReadOnly Then Continue For
            'can't do anything with numbers or ints or etc
            If col.DataType IsNot GetType(String) Then Continue For
            AttributeColumns.Add(col.ColumnName)
        Next

        If AttributeColumns.Count = 0 Then
            Success = False
            ErrMsg = "There were no string attribute columns for identifying land-use categories in " & ShortName
            Return False
        End If

        'Configure user-selected default attribute column.
        For Each columnName In AttributeColumns
            Dim column = FeatureTable.Columns(columnName)
            'Use name-key
            If SelectedIdentifierColumn = "" AndAlso column.DataType Is GetType(String) Then SelectedIdentifierColumn = columnName
        Next
        If SelectedIdentifierColumn = "" Then SelectedIdentifierColumn = AttributeColumns(0)

        Return True
    End Function

    Private Function InitializeSSURGO() As Boolean
        IsRaster = False
        If _restrictToExtent Is Nothing Then
            ' SsurgoLayer needs an extent, so no restriction becomes an infinite one. ToBeCropped
            ' was already set in the constructor and stays False.
            _restrictToExtent = Extent.Infinite
        End If
        PolygonLayer = New SsurgoLayer(Filename, _restrictToExtent)
        LocalProjection = ShapefileStorage.GetProjection(Filename)

        FeatureTable = PolygonLayer.FeatureTable

        If PolygonLayer.FeatureCount = 0 Then
            Success = False
            ErrMsg = "There were no valid polygons in the target area for " & ShortName
            Return False
        End If
        ' The layer was built for the restricting extent, so all of its features count as in
        ' bounds.
        PolygonsInBounds = Enumerable.Range(0, PolygonLayer.FeatureCount).ToList


        AttributeColumns = New List(Of String)
        For i = 0 To FeatureTable.Columns.Count - 1
            Dim col As DataColumn = FeatureTable.Columns(i)
            If col.ReadOnly Then Continue For
            'can't do anything with numbers or ints or etc
            If col.DataType IsNot GetType(String) Then Continue For
            AttributeColumns.Add(col.ColumnName)
        Next

        If AttributeColumns.Count = 0 Then
            Success = False
            ErrMsg = "There were no string attribute columns for identifying land-use categories in " & ShortName
            Return False
        End If

        'Configure user-selected default attribute column.
        For Each columnName In AttributeColumns
            Dim column = FeatureTable.Columns(columnName)
            'Use name-key
            If SelectedIdentifierColumn = "" AndAlso column.DataType Is GetType(String) Then SelectedIdentifierColumn = columnName
            'Default to Hydrologic group.
            If columnName = "Hydrologic Group" Then SelectedIdentifierColumn = columnName
        Next
        If SelectedIdentifierColumn = "" Then SelectedIdentifierColumn = AttributeColumns(0)

        Return True
    End Function

    ''' <summary>
    ''' The distinct values of the raster's first band, ascending, with its no-data value (read into
    ''' NoDataValue) among them when the band has one. The whole file is read, a row at a time.
    ''' </summary>
    Private Function GetUniqueRasterValues(list As List(Of Integer)) As Boolean
        Try
            Geospatial.GDALAssist.GDALSetup.EnsureInitialized()
            Using ds = OSGeo.GDAL.Gdal.Open(Filename, OSGeo.GDAL.Access.GA_ReadOnly)
                Dim band = ds.GetRasterBand(1)
                Dim noData As Double, hasNoData As Integer
                band.GetNoDataValue(noData, hasNoData)
                If hasNoData <> 0 Then NoDataValue = CInt(noData)
                Dim values As New HashSet(Of Integer)
                Dim row(band.XSize - 1) As Integer
                For y = 0 To band.YSize - 1
                    band.ReadRaster(0, y, band.XSize, 1, row, band.XSize, 1, 0, 0)
                    values.UnionWith(row)
                Next
                list.Clear()
                list.AddRange(values.OrderBy(Function(v) v))
            End Using
            Return True
        Catch ex As Exception
            ErrMsg = "Could not read the values of " & ShortName & ": " & ex.Message
            Return False
        End Try
    End Function

    Private Function InitializeRaster() As Boolean
        IsRaster = True

        'In case someone import ssurgo, then a raster:
        Me.FeatureTable = Nothing
        Me.AttributeColumns = Nothing

        Dim list As New List(Of Integer)
        If Not GetUniqueRasterValues(list) Then
            If ErrMsg = "" Then ErrMsg = "Unknown error reading file: " & ShortName
            Success = False
            Return False
        End If

        For Each e In list
            ' The no-data value is labelled "NoData" instead of its number. IsRoughlyNoDataString
            ' lets SetNameIDMap match it to a named category.
            If e = NoDataValue Then
                ValueToOutput.Rows.Add(e.ToString(), NODATASTR)
            Else
                ValueToOutput.Rows.Add(e.ToString(), e.ToString())
            End If
        Next

        Return True
    End Function

#End Region


    ''' <summary>
    ''' If the first column of values in ValueToOutput is just an int list, we assume 
    ''' </summary>
    Public Function KeysAreInts() As Boolean
        ' An empty or missing table is not treated as integer keys.
        If ValueToOutput Is Nothing OrElse ValueToOutput.Rows.Count = 0 Then
            Return False
        End If

        For Each o In ValueToOutput.Rows
            Dim val As String = DirectCast(o, DataRow)(INPUT_NAME)
            Dim i As Integer = 0
            If Not Integer.TryParse(val, i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when every input is an integer equal to a category ID and its mapped name
    ''' roughly matches that category's name. An empty table gives False.
    ''' </summary>
    Public Function VerifyKnownNamingScheme(categories As List(Of LandCoverCategory)) As Boolean
        If ValueToOutput Is Nothing OrElse ValueToOutput.Rows.Count = 0 Then
            Return False
        End If

        For Each dtRow In ValueToOutput.Rows
            Dim row As DataRow = dtRow
            Dim val As String = row(INPUT_NAME)
            Dim key As Integer = 0
            If Not Integer.TryParse(val, key) Then
                Return False
            End If

            Dim lcc As LandCoverCategory = categories.FirstOrDefault(Function(s) s.ID = key)
            If lcc Is Nothing Then Return False 'key given was not in list of known keys.
            If Not lcc.Name.RoughlyEquals(CStr(row(MAPPED_NAME))) Then Return False 'name associated with key was wrong.

        Next
        Return True
    End Function

    Private Function GetMappedNames() As Dictionary(Of String, String)
        Dim answer As New Dictionary(Of String, String)
        For Each dtRow In ValueToOutput.Rows
            Dim row As DataRow = dtRow
            ' Add throws on a repeated input name. Both initializers add each input value once.
            answer.Add(row(INPUT_NAME), row(MAPPED_NAME))
        Next
        Return answer
    End Function

    Public Shared Function IsRoughlyNoDataString(str As String) As Boolean
        ' str must not be Nothing. Only "nodata" and "no data", ignoring case and outer spaces,
        ' are accepted.
        Dim s As String = str.ToLowerInvariant.Trim
        If s = "nodata" OrElse s = "no data" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Input is an array of names and ids.
    ''' Expected results:
    ''' a dictionary with keys in the external-layer namespace (usually doubles) and values in the internal-layer namespace (usually ints).
    ''' </summary>
    Public Sub SetNameIDMap(ByVal names As String(), ByVal ids As Integer())
        'Vectors use user-input strings as keys, rasters'-- by default--use ints.  But we allow the user to
        'name their no-data with a string.
        Dim normalize As Func(Of String, String) = Function(s As String)
                                                       If IsRoughlyNoDataString(s) Then
                                                           Return NODATASTR
                                                       Else
                                                           ' No-data spellings become NODATASTR exactly, and
                                                           ' every other name is lowered and trimmed, so "
                                                           ' Forest" and "forest" resolve to the same id.
                                                           Return s.ToLowerInvariant.Trim
                                                       End If
                                                   End Function

        'external to internal map
        'a dictionary with keys in the external-layer namespace and values in the internal namespace.
        Dim readableToInternal As New Dictionary(Of String, Integer)
        For i = 0 To names.Count - 1
            ' Each normalized name must be unique and ids needs at least as many entries as names.
            ' Names that differ only by case or surrounding spaces, or both "nodata" and "no
            ' data", collide and make Add throw.
            readableToInternal.Add(normalize(names(i)), ids(i))
        Next

        Dim mappedNames As Dictionary(Of String, String) = GetMappedNames()
        'keys are strings-- they come from the feature classification on the number ble. These represent the data that we associate with the UI component of the property grid. These are the thing that we need to go back to for loading etc.
        'values are strings-- they point to the individual lc configurations.
        'I know that this can be a little confusing, but the alternatives are much worse.
        If IsRaster Then
            _rasterLookup.Clear()
            For Each kvp In mappedNames
                ' Raster input names are integer strings written by InitializeRaster, so
                ' Convert.ToInt32 reads them back. Every mapped name must normalize to an entry in
                ' names, otherwise the indexer throws KeyNotFoundException. A no-data row is
                ' mapped to "NoData", so names must then include a no-data spelling.
                _rasterLookup.Add(System.Convert.ToInt32(kvp.Key), readableToInternal(normalize(kvp.Value)))
            Next
        Else
            _vectorLookup.Clear()
            For Each kvp In mappedNames
                _vectorLookup.Add(kvp.Key, readableToInternal(normalize(kvp.Value)))
            Next

        End If
    End Sub

End Class
