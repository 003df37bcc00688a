' Loads meteorological station points from the stations dataset under the meteorology
' event-conditions group of an HDF file. Loading creates one placeholder point per station, fills
' the managed columns from the dataset, then replaces each point with the coordinates held in the
' native X and Y columns. The default met rasterization is read during that same load, so its
' property reads the feature table first. Station names then build per-station dataset paths under
' a folder for each met variable.
Imports Geospatial.VectorFeatures
Imports RasMapperLib.HDF5Storage
Imports RasMapperLib.RASEventConditions
Imports RasMapperLib.RASGeometry
Imports H5Assist.VB
Public Class MeteorologicalStationLayer
    Inherits PointFeatureLayer

    Private Const HDFGroupName As String = "Event Conditions/Meteorology"

    Private Const sStationName As String = "Station Name"
    Private Const sGageHeight As String = "Gage Height"
    Private Const sLatitude As String = "Latitude"
    Private Const sLongitude As String = "Longitude"
    Private Const sXValue As String = "X (Native)"
    Private Const sYValue As String = "Y (Native)"

    Private _defaultMetRasterization As RasterM
    Public ReadOnly Property DefaultMetRasterization() As RasterM
        Get
            EnsureDataLoaded()
            Return _defaultMetRasterization
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the stations dataset is absent; otherwise the layer only records the
    ''' reader's filename and reads the data later through its own reader.
    ''' </summary>
    Public Shared Function TryParseMetLayer(hr As H5Reader) As MeteorologicalStationLayer
        Dim metStationsDatasetName = "Event Conditions/Meteorology/Meteorology Stations"
        If Not hr.ExistsAsDataset(metStationsDatasetName) Then
            Return Nothing
        End If
        Dim metLayer As New MeteorologicalStationLayer(hr.Filename)
        Return metLayer
    End Function

    Public Sub New()

    End Sub
    Public Sub New(sourceFilename As String)
        MyBase.New("Meteorological Stations", sourceFilename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The native X and Y columns get a second name of X and Y, while every other column
        ' repeats its own name.
        AddManagedAttributeColumn(sStationName, sStationName, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sGageHeight, sGageHeight, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLatitude, sLatitude, GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sLongitude, sLongitude, GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sXValue, "X", GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sYValue, "Y", GetType(Double), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' With no source file, or no stations dataset, the table is left with no features.
        If Not Me.SourceFileExists Then Exit Sub
        Using r = New H5Assist.VB.H5Reader(Me.SourceFilename)
            Dim metStationsDatasetName = "Event Conditions/Meteorology/Meteorology Stations"
            If Not r.ExistsAsDataset(metStationsDatasetName) Then
                Return
            End If

            TryReadRaster(r, HDFGroupName, _defaultMetRasterization, "Raster Parameter")
            ' The first dimension of the stations dataset is taken as the station count.
            Dim stationCount As Integer = CInt(r.GetDatasetDimensions(metStationsDatasetName)(0))

            ' Placeholder points create the rows that ReadManagedColumns fills. For example, with
            ' 3 stations, three (0,0) points are added, the columns are read, and then each point
            ' is replaced by its X/Y pair.
            For i = 0 To stationCount - 1
                AddFeature(New Point(0, 0))
            Next
            ReadManagedColumns(r, metStationsDatasetName)

            For i = 0 To stationCount - 1
                SetFeature(i, GetPointFromColumns(i))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' LoadFeatureTable is the only code that fills _defaultMetRasterization, so the table is read
    ''' before the raster field is returned.
    ''' </summary>
    Private Sub EnsureDataLoaded()
        FeatureTable()
    End Sub

    Public Function GetMetDatasetNames(metTypeName As String) As List(Of String)
        Dim datasetNames As New List(Of String)
        ' Produces one path per feature, in feature-index order: the variable's folder name, a
        ' slash, then the station name.
        Dim metTypeFolderName = GetMetFolderName(metTypeName) + "/"
        For i = 0 To FeatureCount() - 1
            Dim stationName = GetStationName(i)
            datasetNames.Add(metTypeFolderName + stationName)
        Next
        Return datasetNames
    End Function

    Public Function GetWindVelocityXDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Velocity X")
    End Function

    Public Function GetWindVelocityYDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Velocity Y")
    End Function

    Public Function GetWindSpeedDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Speed")
    End Function

    Public Function GetWindDirectionDatasetNames() As List(Of String)
        Return GetMetDatasetNames("Wind Direction")
    End Function

    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return GetStationName(fid)
    End Function

    Public Function GetStationName(fid As Integer) As String
        Return FeatureTable().GetString(fid, sStationName, "")
    End Function

    Private Function GetPointFromColumns(fid As Integer) As Point
        ' A missing coordinate gives NaN, which yields a point with NaN coordinates rather than an
        ' error.
        Dim x As Double = FeatureTable().GetDouble(fid, sXValue, Double.NaN)
        Dim y As Double = FeatureTable().GetDouble(fid, sYValue, Double.NaN)
        Return New Point(x, y)
    End Function
End Class
