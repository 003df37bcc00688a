' Exposes gridded records from a DSS file as an animatable raster layer, where each time step is
' one profile. On first use, EnsureMetadataLoaded reads the file catalog through ProcessFileInfo
' and keeps only paths that match the layer's path filter. It groups them by the date in their E
' part and sorts them by date, and it works out a combined extent and a native projection.
' Resample and the TryRead methods then read grids by profile index. Before use, each grid has its
' rows reversed, its nodata values normalised and its values scaled. _layerInfo and
' _availableProfiles share one date order, so an index into one also fits the other.
Imports System.IO
Imports Geospatial.Core
Imports Geospatial.GDALAssist
Imports Geospatial.Rasters
Imports Garnemex.Dss
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.Extensions

''' <summary>
''' Profile state comes from the current index: any index outside 0 to ProfileCount - 1 means the
''' null profile.
''' </summary>
Public Class DSSRasterLayer
    Inherits Layer
    Implements IAnimatingLayer

    ''' <summary>
    ''' Pairs each distinct E-part date with the DSS paths stored under it, sorted by date; it stays
    ''' Nothing until metadata loads.
    ''' </summary>
    Protected _layerInfo As List(Of KeyValuePair(Of Date, List(Of String)))
    Protected Shared ReadOnly _albersProj As Geospatial.GDALAssist.Proj4Projection = New Proj4Projection("+proj=aea +lat_0=23 +lat_1=29.5 +lat_2=42.5 +lon_0=-96")

    ''' <summary>
    ''' Reading the extent triggers the lazy catalog scan, so the value is in the shared SRS when
    ''' that projection was available at load time.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            EnsureMetadataLoaded()
            Return _extent
        End Get
    End Property
    ''' <summary>
    ''' Native projection of the grids: taken from the first grid that carries an SRS definition, or
    ''' the shared Albers projection when none does.
    ''' </summary>
    Protected _localProj As Geospatial.GDALAssist.Projection
    Private _TreatZeroAsNoData As Boolean = False

    Public Overridable ReadOnly Property TreatZeroAsNoData As Boolean
        Get
            Return _TreatZeroAsNoData
        End Get
    End Property

    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' Also loads metadata through ProfileCount, so checking the state of a fresh layer can
            ' open the file.
            Return _currentProfileIndex >= 0 AndAlso _currentProfileIndex < ProfileCount
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return If(AvailableProfiles Is Nothing, 0, AvailableProfiles.Count)
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentProfileIndex
        End Get
        Set(value As Integer)
            _currentProfileIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            ' Profile names are the Date.ToString text of each E-part date, in date order.
            Return If(IsNullProfile, "None", AvailableProfiles(CurrentProfileIndex))
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(filename As String)
        MyBase.New("DSS Raster Layer", filename)
    End Sub

    Public Sub New(layername As String, filename As String)
        MyBase.New(layername, filename)
    End Sub

    ''' <summary>
    ''' The pathname has its D and E parts cleared at once, so it works as a filter that matches
    ''' every time step of one record.
    ''' </summary>
    Public Sub New(lyrName As String, srcFilename As String, pathname As String)
        MyBase.New(lyrName, srcFilename)
        _dssPath = CleanOutTimeParts(pathname)
    End Sub

    Private _dssPath As String
    Private _renderedLastWithIndex As Integer = -1
    Private _currentProfileIndex As Integer = -1
    Private _CanProvideMinMax As Boolean = False
    Private _CanAnimate As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False

    ''' <summary>
    ''' Load is lazy and runs once, gated on _availableProfiles being Nothing. A missing file gives
    ''' an empty profile list and a null extent. A read failure gives empty lists and sets
    ''' ErrorMessage, and the extent is left as it was.
    ''' </summary>
    Public Sub EnsureMetadataLoaded()
        If _availableProfiles Is Nothing Then
            If Not SourceFileExists Then
                _availableProfiles = New List(Of String)
                _extent = Extent.NullExtent
                Return
            End If
            Try
                _layerInfo = ProcessFileInfo()
                _availableProfiles = _layerInfo.Select(Function(lyr) lyr.Key.ToString()).ToList
            Catch ex As Exception
                _layerInfo = New List(Of KeyValuePair(Of Date, List(Of String)))
                _availableProfiles = New List(Of String)
                ErrorMessage = ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A trailing slash is added before parsing, and then the D and E parts are blanked. If parsing
    ''' throws, the slash-appended input is returned unchanged.
    ''' </summary>
    Public Shared Function CleanOutTimeParts(dssPath As String) As String
        Try
            If Not dssPath.EndsWith("/") Then
                dssPath &= "/"
            End If

            Return New DssPath(dssPath) With {.Dpart = "", .Epart = ""}.FullPath
        Catch ex As Exception
            Return dssPath
        End Try
    End Function

    ''' <summary>
    ''' Scans the whole catalog once, and every matching grid is opened here to union its extent. A
    ''' file with many time steps therefore makes the first load cost more.
    ''' </summary>
    Private Function ProcessFileInfo() As List(Of KeyValuePair(Of Date, List(Of String)))
        If Not String.IsNullOrEmpty(_dssPath) Then
            _dssPath = CleanOutTimeParts(_dssPath)
        End If

        Dim ext As Extent = Nothing

        Using dssr As New DssReader(SourceFilename, 3)
            Dim dssPaths = dssr.GetCatalog.Paths.Select(Function(dssPath) dssPath.FullPath).ToArray
            Dim filterPath = New DssPath(_dssPath)
            Dim dssMatches = PathAssist.FilterByPart(dssPaths, filterPath)
            Dim rngToLyrs = New Dictionary(Of Date, List(Of String))
            For i = 0 To dssMatches.Count - 1
                Dim path = dssMatches(i)
                Dim thisDpath = New DssPath(path)
                Utilities.DSS.ConvertFromDSSDateTime(thisDpath.Dpart)
                Dim edate = Utilities.DSS.ConvertFromDSSDateTime(thisDpath.Epart)
                Dim lyrList As List(Of String) = Nothing
                ' Grids that share an E-part date go into the same list, so one profile can hold
                ' several paths.
                If Not rngToLyrs.TryGetValue(edate, lyrList) Then
                    lyrList = New List(Of String)
                    rngToLyrs(edate) = lyrList
                End If
                lyrList.Add(path)
                Dim gr = dssr.GetGrid(path, False)
                Dim nativeExt = GetNativeExtent(gr)
                ' The first grid's extent seeds the union; later grids widen it with UnionXY.
                If ext Is Nothing Then
                    ext = nativeExt
                Else
                    ext = ext.UnionXY(nativeExt)
                End If

                If _localProj Is Nothing AndAlso Not String.IsNullOrEmpty(gr.SRSDefinition) Then
                    Dim fsrs = SanitizeFauwazProjection(gr.SRSDefinition)
                    _localProj = New WKTProjection(fsrs)
                End If
            Next

            If _localProj Is Nothing Then
                _localProj = DSSRasterLayer._albersProj
            End If

            ' The combined native extent is projected into the shared SRS only when the extent is
            ' valid and that SRS exists; otherwise it stays in native coordinates.
            If Extent.IsValid(ext) AndAlso SharedData.SRSProjection IsNot Nothing Then
                _extent = Geospatial.GDALAssist.Projector.GetBoundingBox(ext.Convert(), _localProj, SharedData.SRSProjection, 6).Convert
            Else
                _extent = ext
            End If

            ' Any match selects the first (earliest) profile; no match leaves the layer in the
            ' null-profile state.
            If rngToLyrs.Count > 0 Then
                _currentProfileIndex = 0
            Else
                _currentProfileIndex = -1
            End If

            Return rngToLyrs.OrderBy(Function(kvp) kvp.Key).ToList
        End Using
    End Function

    Public Shared Function SanitizeFauwazProjection(srs As String) As String
        ' Replaces a meter unit written with a 0.0 factor by a "Meter" unit with factor 1.0 before
        ' the WKT is parsed.
        Return srs.Replace("UNIT[""M"",0.0]", "UNIT[""Meter"",1.0]")
    End Function

    ''' <summary>
    ''' The output is first filled with -9999 for raster.CellCount cells. Each grid of the profile
    ''' is then warped, or simply resampled when a projection is missing, into the same values
    ''' array. It returns False for an out-of-range index or a target that does not overlap the
    ''' layer extent.
    ''' </summary>
    Public Function Resample(raster As RasMapperLib.RasterM, pfIdx As Integer, ByRef values() As Single) As Boolean
        EnsureMetadataLoaded()
        If pfIdx < 0 OrElse pfIdx >= AvailableProfiles.Count Then Return False
        If Not raster.Overlaps(Extent) Then Return False
        Utility.Buffers.ArraySetAllVB(values, -9999.0F, raster.CellCount)
        Using dssr As New DssReader(SourceFilename, 3)
            Dim dateEntry = _layerInfo(pfIdx)
            Dim gridFN = dateEntry.Value

            If gridFN Is Nothing Then
                Return False
            End If
            Dim gridd As Single() = Nothing
            For Each gridPath In gridFN
                Dim dssGrid = dssr.GetGrid(gridPath, True)
                Dim units As String = dssGrid.Units
                Dim dssGridNativeRaster = GetNativeRaster(dssGrid)

                ReadInvertRatioDSSGrid(dssGrid, gridd, GetConversionFactor(dssGrid))
                If _localProj IsNot Nothing AndAlso SharedData.SRSProjection IsNot Nothing Then
                    ' The transformer goes from the shared SRS to the grid's local projection.
                    Dim im As New Geospatial.GDALAssist.ReprojectionTransformer(SharedData.SRSProjection, _localProj)
                    Dim rp = dssGridNativeRaster.Convert
                    Dim rlt = raster.Convert
                    Geospatial.Rasters.RasterOperations.WarpData(rp, gridd, rlt, values, im)
                Else
                    Geospatial.Rasters.RasterOperations.Resample(
                        dssGridNativeRaster.Convert(),
                        gridd,
                        New ResampleArgs(raster.Convert),
                        values)
                End If
            Next
        End Using

        ' This pass runs after all grids are written, so zeros that come from any source cell
        ' become nodata.
        If TreatZeroAsNoData Then
            Dim len1 = values.Length
            For i = 0 To len1 - 1
                If values(i) = 0 Then values(i) = -9999.0F
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Opens its own reader for a single call; to read many tiles, use the overload that accepts a
    ''' caller-held reader.
    ''' </summary>
    Public Function TryReadNativeTile(pfIdx As Integer, ByRef values() As Single) As Boolean
        EnsureMetadataLoaded()
        Using dssr As New DssReader(SourceFilename, 3)
            Return TryReadNativeTile(dssr, pfIdx, values)
        End Using
    End Function

    ''' <summary>
    ''' Reads only the first path of the profile at ratio 1, in the grid's own cell layout with no
    ''' resampling.
    ''' </summary>
    Public Function TryReadNativeTile(dssr As Garnemex.Dss.DssReader, pfIdx As Integer, ByRef values() As Single) As Boolean
        Dim gridPaths = _layerInfo(pfIdx).Value
        If gridPaths.IsNullOrEmpty() Then Return False
        Dim gridPath = gridPaths.FirstOrDefault()
        If String.IsNullOrEmpty(gridPath) Then Return False
        Dim dssGrid = dssr.GetGrid(gridPath, True)
        ReadInvertRatioDSSGrid(dssGrid, values, 1)
        Return True
    End Function

    ''' <summary>
    ''' Works like TryReadNativeTile, except every valid value is multiplied by ratio.
    ''' </summary>
    Public Function TryReadRatioTile(dssr As Garnemex.Dss.DssReader, pfIdx As Integer, ratio As Single, ByRef values() As Single) As Boolean
        Dim gridPaths = _layerInfo(pfIdx).Value
        If gridPaths.IsNullOrEmpty() Then Return False
        Dim gridPath = gridPaths.FirstOrDefault()
        If String.IsNullOrEmpty(gridPath) Then Return False
        Dim dssGrid = dssr.GetGrid(gridPath, True)
        ReadInvertRatioDSSGrid(dssGrid, values, ratio)
        Return True
    End Function

    ''' <summary>
    ''' Reverses row order while copying. For example, with 3 rows of 4 cells, destination row 0
    ''' (indices 0 to 3) takes source row 2 (indices 8 to 11). Both -9999 and Single.MinValue become
    ''' -9999 and are not scaled.
    ''' </summary>
    Public Shared Sub ReadInvertRatioDSSGrid(grid As Garnemex.Dss.Grid, ByRef values() As Single, ratio As Single)
        Dim srcData = grid.Data
        Utility.Buffers.EnsureArraySize(values, srcData.Length)
        For j = 0 To grid.NumberOfCellsY - 1
            Dim jFrom = grid.NumberOfCellsY - j - 1
            For i = 0 To grid.NumberOfCellsX - 1
                Dim sIdx = jFrom * grid.NumberOfCellsX + i
                Dim dIdx = j * grid.NumberOfCellsX + i
                Dim v = srcData(sIdx)
                If v = -9999.0F OrElse v = Single.MinValue Then
                    values(dIdx) = -9999.0F
                Else
                    values(dIdx) = v * ratio
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Hook for subclasses; the base factor of 1 leaves values unchanged. Only Resample uses it.
    ''' </summary>
    Protected Overridable Function GetConversionFactor(sampleGrid As Garnemex.Dss.Grid) As Single
        Return 1.0F
    End Function

    ''' <summary>
    ''' Returns the profile dates in the same order as AvailableProfiles.
    ''' </summary>
    Public Function TryGetDatetimes() As List(Of Date)
        EnsureMetadataLoaded()
        Return _layerInfo.Select(Function(lyr) lyr.Key).ToList
    End Function

    Private _availableProfiles As List(Of String)
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            EnsureMetadataLoaded()
            Return _availableProfiles
        End Get
    End Property

    ''' <summary>
    ''' Corners are cell indices times cell size. For example, cell size 2000, LowerLeftCellX 10 and
    ''' 5 columns give X from 20000 to 30000. The Extent constructor takes the upper bounds before
    ''' the lower ones.
    ''' </summary>
    Public Shared Function GetNativeExtent(grid As Garnemex.Dss.Grid) As Extent
        Dim cs = grid.CellSize,
            nx = grid.NumberOfCellsX,
            ny = grid.NumberOfCellsY,
            x1 = grid.LowerLeftCellX * cs,
            x2 = (grid.LowerLeftCellX + nx) * cs,
            y1 = grid.LowerLeftCellY * cs,
            y2 = (grid.LowerLeftCellY + ny) * cs
        Return New Extent(x2, x1, y2, y1)
    End Function

    Public Shared Function GetNativeRaster(grid As Garnemex.Dss.Grid) As RasMapperLib.RasterM
        Dim nx = grid.NumberOfCellsX,
            ny = grid.NumberOfCellsY
        ' The constructor takes rows first, then columns.
        Dim dssGridNativeRaster As New RasMapperLib.RasterM(ny, nx, DSSRasterLayer.GetNativeExtent(grid))
        Return dssGridNativeRaster
    End Function
    Private _raster As RasterM
    Private _values() As Single

    ''' <summary>
    ''' The first profile that RoughlyEquals the given name wins; with no match the current index
    ''' stays as it was.
    ''' </summary>
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        For i = 0 To AvailableProfiles.Count - 1
            If profile.RoughlyEquals(AvailableProfiles(i)) Then
                CurrentProfileIndex = i
                Return
            End If
        Next
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' An index of -1 puts the layer in the null-profile state, so CurrentProfileName reports
        ' "None".
        CurrentProfileIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        CurrentProfileIndex = -1
    End Sub
End Class
