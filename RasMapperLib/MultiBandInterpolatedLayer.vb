' Wraps a GDAL raster, or one subdataset inside it, as an interpolated layer whose bands serve as
' animation profiles. Band names are read lazily from per-band Name metadata into _loadedBands.
' Profile properties, TrySetProfile and Resample all work from that cache and _currentBandIndex,
' where -1 is the null profile. Every raster open goes through GetGDRName, which resolves the GDAL
' open name once from the source file and subdataset. Shared helpers write timestamps and metadata
' to HDF5, and a VRT helper copies per-band timestamps from source files into the VRT's band
' metadata.
Option Strict On
Imports System.IO
Imports System.Xml
Imports Geospatial.GDALAssist
Imports H5Assist.VB
Imports Utility.Extensions
Imports Utility.Progress

Public Class MultiBandInterpolatedLayer
    Inherits InterpolatedLayer
    Implements IAnimatingLayer


    ''' <summary>
    ''' Band display names in band order. Nothing means not yet loaded, or no source file, and tells
    ''' EnsureMetadataLoaded to read them.
    ''' </summary>
    Protected _loadedBands As List(Of String)
    ''' <summary>
    ''' Zero-based index into _loadedBands for the selected profile; -1 is the null profile. It
    ''' starts at 0, so a new layer shows its first band.
    ''' </summary>
    Protected _currentBandIndex As Integer = 0
    ''' <summary>
    ''' Compared with _currentBandIndex in NeedNewBitmap. Starting at -1 makes the first render of
    ''' band 0 ask for a fresh bitmap.
    ''' </summary>
    Protected _renderedLastWithIndex As Integer = -1
    ''' <summary>
    ''' Subdataset name from the constructor or from XML; empty means the source file itself is
    ''' opened.
    ''' </summary>
    Protected _subDataset As String = ""

    ''' <summary>
    ''' Description of Band used to read this layer...
    ''' </summary>
    Public ReadOnly Property SubDataset As String
        Get
            Return _subDataset
        End Get
    End Property

    ''' <summary>
    ''' Cached name passed to GDALRaster: either the source path or the resolved subdataset name.
    ''' When it is empty, GetGDRName resolves and stores it.
    ''' </summary>
    Protected _fullyQualifiedPath As String

    ''' <summary>
    ''' These three are private and never assigned in this class, so they stay False; max and min
    ''' requests fall back to the null profile instead.
    ''' </summary>
    Private _CanProvideMinMax As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Private _IsMinProfile As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    Private _CanAnimate As Boolean = True
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property



#Region "IAnimatingLayer"

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return _currentBandIndex = -1
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' Any non-negative index counts as a profile, even one past the band count;
            ' CurrentProfileName reports None for that case.
            Return _currentBandIndex >= 0
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return _currentBandIndex
        End Get
        Set(value As Integer)
            ' Only this setter raises OnCurrentBandChanged. TrySetProfile, SetToMaxProfile,
            ' SetToMinProfile and XML loading write the field directly and skip the hook.
            _currentBandIndex = value
            OnCurrentBandChanged()
        End Set
    End Property

    ''' <summary>
    ''' Empty hook that subclasses can override to react to a band change made through
    ''' CurrentProfileIndex.
    ''' </summary>
    Protected Overridable Sub OnCurrentBandChanged()

    End Sub

    Public ReadOnly Property CurrentProfileName As String
        Get
            EnsureMetadataLoaded()
            ' A negative or past-the-end index, or a layer with no readable source, reports None
            ' instead of throwing.
            If _loadedBands Is Nothing OrElse _currentBandIndex < 0 OrElse _currentBandIndex >= _loadedBands.Count Then
                Return "None"
            End If
            Return _loadedBands(_currentBandIndex)
        End Get
    End Property


    ''' <summary>
    ''' Gets a list of available profile names.
    ''' </summary>
    ''' <value>The available profile names.</value>
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            EnsureMetadataLoaded()
            If _loadedBands Is Nothing Then Return New List(Of String)()
            ' ToList returns a new list, so callers cannot change the cached band names.
            Return _loadedBands.ToList()
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            EnsureMetadataLoaded()
            If _loadedBands Is Nothing Then Return 0
            Return _loadedBands.Count
        End Get
    End Property


#End Region

    Protected Overrides Function NeedNewBitmap(raster As RasterM) As Boolean
        ' A band switch forces a redraw even when the base class sees no other change. When both
        ' indexes match, for example both -1, the base class decides.
        If _renderedLastWithIndex <> _currentBandIndex Then
            Return True
        End If
        Return MyBase.NeedNewBitmap(raster)
    End Function

    Private _overrideProjection As Projection
    ''' <summary>
    ''' Handed to each GDALRaster opened in Resample through SetOverrideProjection.
    ''' </summary>
    Public Property OverrideProjection As Projection
        Get
            Return _overrideProjection
        End Get
        Set(value As Projection)
            _overrideProjection = value
        End Set
    End Property

    ''' <summary>
    ''' Initilizes a new instance of the <see cref="MultiBandInterpolatedLayer"/> class.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        MyBase.New("Multi Band Raster Layer")

    End Sub

    ''' <summary>
    ''' This constructor and the next leave _fullyQualifiedPath empty, so GetGDRName resolves it on
    ''' first use.
    ''' </summary>
    Sub New(srcFilename As String)
        MyBase.New("Multi Band Raster Layer", srcFilename)
    End Sub

    Sub New(lyrName As String, srcFilename As String)
        MyBase.new(lyrName, srcFilename)
    End Sub

    Sub New(lyrName As String, srcFilename As String, subDatasetName As String)
        MyBase.new(lyrName, srcFilename)
        _subDataset = subDatasetName
        ' With no subdataset the file itself is opened, so no lookup is needed.
        If String.IsNullOrEmpty(subDatasetName) Then
            _fullyQualifiedPath = srcFilename
            Exit Sub
        End If

        ' Resolving here opens the file now if it exists, and the result is cached for every later
        ' GetGDRName call.
        _fullyQualifiedPath = TryGetGDRName(srcFilename, subDatasetName)
    End Sub

    ''' <summary>
    ''' Maps a short subdataset name to the full GDAL subdataset name the file lists. It falls back
    ''' to the source path when there is no subdataset or no file. It falls back to the short name
    ''' when nothing matches or opening fails.
    ''' </summary>
    Public Shared Function TryGetGDRName(srcFilename As String, subDsName As String) As String
        If String.IsNullOrEmpty(subDsName) Then Return srcFilename
        ' GDAL full subdataset names quote the file path, so a quote marks a name that is already
        ' fully qualified.
        If subDsName.Contains("""") Then
            Return subDsName 'Probably already processed!
        End If
        If Not File.Exists(srcFilename) Then Return srcFilename

        Try
            Using gdr As New GDALRaster(srcFilename)
                Dim fqNames = gdr.GetSubDatasets()
                For Each kvp In fqNames
                    ' The first listed subdataset whose full name RoughlyEndsWith the short name
                    ' wins, so list order decides when several names share an ending.
                    If kvp.Key.RoughlyEndsWith(subDsName) Then
                        Return kvp.Key
                    End If
                Next
            End Using
        Catch ex As Exception

        End Try
        Return subDsName 'Fail...
    End Function

    ''' <summary>
    ''' Resets the state of this data type so metadata can be reloaded.
    ''' </summary>
    ''' <remarks>This is probably not a database or file exists...just called when the user wants to reload the layer.</remarks>
    Public Sub ResetData()
        ' Only the band-name cache is cleared. The selected index and the resolved GDAL name are
        ' kept, so an index past the new band count shows as None.
        _loadedBands = Nothing
    End Sub




    ''' <summary>
    ''' Loads the metadata (profile names) if they haven't been loaded already.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub EnsureMetadataLoaded()
        'This can be "slow".  It implementers need to open the raster to get the band count.
        If _loadedBands Is Nothing AndAlso MyBase.SourceFileExists Then
            ' Runs only when nothing is cached and the source exists. If the file is missing,
            ' _loadedBands stays Nothing and each later call tries again.
            Using gdr As New GDALRaster(GetGDRName())
                Dim bandCount = gdr.GetBandCount()
                _loadedBands = New List(Of String)
                ' The Name values are indexed from zero while GDAL band numbers start at 1, hence
                ' bandIndex - 1 below.
                Dim allNames = gdr.GetMetadataItemsFromEachBand("Name", "")
                For bandIndex = 1 To bandCount
                    Dim bandName = allNames(bandIndex - 1)
                    ' An unnamed band gets a 1-based label; a missing Name on the second of three
                    ' bands yields Band 2 in that slot.
                    If String.IsNullOrEmpty(bandName) Then
                        _loadedBands.Add("Band " & bandIndex.ToString())
                    Else
                        _loadedBands.Add(bandName)
                    End If
                Next
            End Using
        End If
    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        ' Resamples the selected band; with the null profile (-1) the overload returns False.
        Return Resample(_currentBandIndex, raster, values)
    End Function

    ''' <summary>
    ''' A function to build the intepolated <paramref name="values" /> array at each coordinate in the passed <paramref name="raster" /> object.
    ''' </summary>
    ''' <returns>A single precision array of the same length in Cell Center sorted order.  A missing value should be set to -1E9.</returns>
    Public Overridable Overloads Function Resample(profileIndex As Integer, raster As RasterM, ByRef values() As Single) As Boolean
        ' ProfileCount loads metadata first, so these return False before any raster is opened:
        ' the null profile, an index past the last band, and a layer with no readable source
        ' (count 0).
        If profileIndex < 0 OrElse profileIndex >= ProfileCount Then
            Return False
        End If
        EnsureMetadataLoaded()
        Using gdr = New GDALRaster(GetGDRName())
            gdr.SetOverrideProjection(_overrideProjection)
            Dim targetProj = SharedData.SRSProjection
            Utilities.Converter.Convert(raster)

            Throw New NotImplementedException()
        End Using
    End Function

    ''' <summary>
    ''' Cache used by GetTimeSeries: one value array per band indexed by cell, the grid those arrays
    ''' follow, and that grid's projection. A Nothing projection means points are used without
    ''' reprojection.
    ''' </summary>
    Private _allData As List(Of Single())
    Private _dataRaster As RasterM
    Private _dataProjection As Projection

    'Does not alter _currentBandIndex!!!
    Private Function EnsureEVERYTHINGLoaded() As Boolean
        EnsureMetadataLoaded()
        If _loadedBands Is Nothing Then Return False
        _allData = New List(Of Single())(_loadedBands.Count)
        Using gdr = New GDALRaster(GetGDRName())
            Throw New NotImplementedException()
        End Using
    End Function


    ''' <summary>
    ''' Extracts the Time Series for the point.  Handles any projections if needed.
    ''' </summary>
    ''' <param name="pt">The point.</param>
    ''' <param name="values">The array (values are overwritten).</param>
    ''' <param name="times">The times for each value (empty if not supported)</param>
    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean
        ' Values come from the per-band caches, one per timestamp, so the timestamp count sets the
        ' output length.
        If Not EnsureEVERYTHINGLoaded() Then Return False
        times = TryGetDatetimes().ToArray()
        If times.IsNullOrEmpty() Then Return False
        If _dataRaster Is Nothing Then Return False

        ' The output has one slot per timestamp, and the i-th value is read from the i-th band's
        ' cached array at the point's cell.
        ReDim values(times.Count - 1)

        ' Without a data projection the map point is used directly; otherwise it is first moved
        ' from the map projection into the data projection.
        If _dataProjection Is Nothing Then
            ' A point outside the data grid returns False and leaves values as a freshly zeroed
            ' array.
            If Not _dataRaster.Contains(pt) Then Return False
            Dim ci = _dataRaster.CellIndex(pt)
            For i = 0 To values.Count - 1
                values(i) = _allData(i)(ci)
            Next
        Else
            Dim p = {pt.X, pt.Y}
            ' After this call, p(0) and p(1) are read back as the reprojected X and Y.
            Projector.TransformPoints(SharedData.SRSProjection, _dataProjection, p)
            Dim ptNew = New PointM(p(0), p(1))
            If Not _dataRaster.Contains(ptNew) Then Return False
            Dim ci = _dataRaster.CellIndex(ptNew)
            For i = 0 To values.Count - 1
                values(i) = _allData(i)(ci)
            Next
        End If
        Return True
    End Function

    Protected Function TrySaveDateTimes(h5w As H5Writer, folder As String, prog As ProgressReporter) As Boolean

        Dim dts = TryGetDatetimes()
        ' Saving needs exactly one timestamp per profile, and none may equal the default Date.
        If dts Is Nothing OrElse dts.Count <> AvailableProfiles.Count OrElse dts.Any(Function(dt) dt = Nothing) Then
            prog.ReportError("Error processing layer - could not parse timestamps.")
            Return False
        End If
        Dim path = folder & "/Timestamp"
        ' Timestamps are written as text in the ddMMMyyyy HH:mm:ss.fff pattern, with millisecond
        ' precision.
        Dim vals = dts.Select(Function(ts) ts.ToString("ddMMMyyyy HH:mm:ss.fff")).ToArray()
        h5w.WriteArray(path, vals)
        Return True
    End Function

    ''' <summary>
    ''' True only for the two-entry list MinValue then MaxValue. SaveInRangeDateTimes accepts that
    ''' list even though neither entry is a usable time.
    ''' </summary>
    Private Shared Function IsConstant(datetimes As List(Of Date)) As Boolean
        If datetimes Is Nothing Then Return False
        If datetimes.Count <> 2 Then Return False
        If datetimes(0) <> Date.MinValue Then Return False
        If datetimes(1) <> Date.MaxValue Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Writes the timestamps that fall within the plan's start and end, plus the one just before
    ''' the first of them. Each chosen band index is returned with its time in inRangeDTs.
    ''' </summary>
    Public Shared Function SaveInRangeDateTimes(h5w As H5Writer, folder As String, res As RASResults, dateTimes As List(Of Date), ByRef inRangeDTs As List(Of Tuple(Of Integer, Date)), timeFormat As String, prog As ProgressReporter) As Boolean

        ' Rejects lists that are null, empty, or all default/MaxValue, unless they form the pair
        ' IsConstant accepts. Nothing for Date equals MinValue, so that pair passes the All test.
        If dateTimes Is Nothing OrElse dateTimes.Count = 0 OrElse dateTimes.All(Function(dt) dt = Nothing OrElse dt = DateTime.MaxValue) Then
            If Not IsConstant(dateTimes) Then
                prog.ReportError("Error processing layer - could not parse timestamps.")
                Return False
            End If
        End If

        inRangeDTs = New List(Of Tuple(Of Integer, Date))

        Dim resStartTime = res.PlanAttributes.StartTime
        Dim resEndTime = res.PlanAttributes.EndTime

        ' Sorting by time keeps each original band index as the value. Two bands with the same
        ' timestamp make SortedList.Add throw ArgumentException.
        Dim sL = New SortedList(Of Date, Integer)()
        For i = 0 To dateTimes.Count - 1
            sL.Add(dateTimes(i), i)
        Next

        inRangeDTs = New List(Of Tuple(Of Integer, Date))
        For i = 0 To sL.Count - 1
            Dim sdt = sL.Keys(i)
            Dim bandIndex = sL.Values(i)
            ' Example: bands at hours 0, 1, 2 and 3 with a plan from 0:30 to 2:30 give bands 0, 1
            ' and 2. Hour 1 is the first in range, so hour 0 is added before it to bracket the
            ' start; hour 3 is past the end.
            If sdt >= resStartTime AndAlso sdt <= resEndTime Then
                If inRangeDTs.Count = 0 AndAlso i > 0 Then
                    inRangeDTs.Add(Tuple.Create(sL.Values(i - 1), sL.Keys(i - 1)))
                End If
                inRangeDTs.Add(Tuple.Create(bandIndex, sdt))
                If sdt > resEndTime Then Exit For
            End If
        Next
        ' No sorted timestamp inside the plan window means the data does not overlap the run.
        If inRangeDTs.Count = 0 Then
            prog.ReportError("Plan time range is " & resStartTime.ToString() & " to " & resEndTime.ToString() & " but data ranges from " & sL.First.ToString() & " to " & sL.Last.ToString() & " (Data does not overlap)")
            Return False
        End If

        Dim path = folder & "/Timestamp"
        ' Unlike TrySaveDateTimes, the caller chooses the text format here.
        Dim vals = inRangeDTs.Select(Function(tup) tup.Item2.ToString(timeFormat)).ToArray()
        h5w.WriteArray(path, vals)
        Return True
    End Function

    ''' <summary>
    ''' Writes these as attributes of objectName: Units, Data Type, the projection WKT when a
    ''' projection is given, and the raster description under the name Raster.
    ''' </summary>
    Public Shared Sub SaveMetadata(h5w As H5Writer, objectName As String, units As String, dataTypeName As String, raster As RasterM, proj As Projection, prog As ProgressReporter)
        h5w.WriteAttribute(objectName, "Units", units)
        h5w.WriteAttribute(objectName, "Data Type", dataTypeName)
        If proj IsNot Nothing Then
            h5w.WriteAttribute(objectName, "Projection", proj.GetWKT())
        End If
        HDF5Storage.SaveAttribute(h5w, objectName, raster, "Raster")
    End Sub




    Public Function ReadRaster(gdr As GDALRaster, profileIndex As Integer, ByRef v() As Single) As Boolean

        Return False

    End Function

    Public Overrides Function GetGDRName() As String
        ' Resolution is lazy and cached; a fallback result is cached too, so the lookup is not
        ' repeated.
        If String.IsNullOrEmpty(_fullyQualifiedPath) Then
            _fullyQualifiedPath = TryGetGDRName(SourceFilename, _subDataset)
        End If
        Return _fullyQualifiedPath
    End Function

    ''' <summary>
    ''' Opens the raster on each call and parses one date per band; subclasses can supply their own
    ''' source of times.
    ''' </summary>
    Public Overridable Function TryGetDatetimes() As List(Of Date)
        Using gdr As New GDALRaster(GetGDRName())
            Return gdr.TryParseDatetimesPerBand().ToList()
        End Using
    End Function

    Public Function GetDatetimesNETCDF() As List(Of Date)
        Dim ics As New List(Of Date)

        Using gdr As New GDALRaster(GetGDRName())

            'The native NetCDF driver writes the NETCDF_DIM_time_VALUES metadata item as a string containing the decimal # of minutes between the Epoch and the Timestamp.
            Dim Items = gdr.GetMetadataItem("NETCDF_DIM_time_VALUES", "")
            ' A file without this metadata item gives an empty list.
            If String.IsNullOrEmpty(Items) Then Return ics

            'Clean up the string a bit, strip off the "{", "}" and spaces
            Items = Items.Replace("{", "")
            Items = Items.Replace("}", "")
            ' With the braces removed, each comma-separated entry becomes one candidate value per
            ' band.
            Dim ic = Items.Split(","c)
            If ic.IsNullOrEmpty() Then Return ics

            ' Base instant that the minute offsets are added to.
            Dim dt As Date = New Date(1970, 1, 1, 0, 0, 0)

            For bandIndex = 0 To ic.Count - 1
                Dim min As Long
                ' Entries that are not whole numbers, such as 90.5, are skipped, so the list can
                ' be shorter than the band count. For example, {0,60,120} gives the epoch, one
                ' hour after it and two hours after it.
                If Long.TryParse(ic(bandIndex), min) Then

                    ics.Add(dt.AddMinutes(min))
                End If
            Next

        End Using

        Return ics


    End Function

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim xMetadata As XmlNode = xmlLayer.SelectSingleNode("Metadata")
        If xMetadata IsNot Nothing Then
            ' Written directly, so OnCurrentBandChanged does not run. Missing attributes give the
            ' null profile and no subdataset.
            _currentBandIndex = Utilities.XML.IntegerAttribute(xMetadata, "BandIndex", -1)
            _subDataset = Utilities.XML.StringAttribute(xMetadata, "SubDataset", "")
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        Dim xMetadata As XmlElement = doc.CreateElement("Metadata")
        xmlLayer.AppendChild(xMetadata)
        ' Uses the same attribute names XMLLoadMetadata reads, so the index and subdataset
        ' round-trip.
        xMetadata.SetAttribute("BandIndex", _currentBandIndex.ToString)
        xMetadata.SetAttribute("SubDataset", _subDataset)

    End Sub


    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        EnsureMetadataLoaded()
        If _loadedBands Is Nothing Then
            _currentBandIndex = -1
            Exit Sub
        End If
        ' IndexOf needs an exact name and returns -1 when the name is absent, which selects the
        ' null profile.
        _currentBandIndex = _loadedBands.IndexOf(profile)
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' There is no max or min band, so both requests select the null profile.
        _currentBandIndex = -1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        _currentBandIndex = -1
    End Sub

    ''' <summary>
    ''' Copies per-band timestamps from a VRT's source files into the VRT's own band metadata as
    ''' Timestamp items. It does this only for .vrt sources that exist.
    ''' </summary>
    Public Sub TryInitializeKnownTagsToVRTData()

        If Not SourceFileExists Then Exit Sub
        If Not SourceFilename.RoughlyEndsWith(".vrt") Then Exit Sub

        Try
            'For now this is called by the TIFF file when loading a dependency files (including this .VRT).
            'Get the Source File
            Dim srcFiles = GDALRaster.GetVRTSources(SourceFilename)
            ' Maps each source file to its per-band timestamps. A source that fails to open maps
            ' to Nothing, and its VRT bands are then skipped.
            Dim timestamps As New Dictionary(Of String, Date())
            For Each f In srcFiles
                ' The VRT itself can appear in its own source list and is not read for timestamps.
                If f.RoughlyEquals(SourceFilename) Then
                    Continue For
                End If
                Try
                    Using gdr As New GDALRaster(f)
                        timestamps(f) = gdr.TryParseDatetimesPerBand()
                    End Using
                Catch
                    timestamps(f) = Nothing
                End Try
            Next
            Using gdr As New GDALRaster(SourceFilename)
                Dim bandCount = gdr.GetBandCount()
                For bandIndex = 1 To bandCount
                    Dim srcFile As String = ""
                    Dim srcBandIndex As Integer
                    ' Finds the source file and 1-based source band behind this VRT band; an empty
                    ' file or a band of zero or less means there is no mapping.
                    gdr.TryIdentifyVRTFileForBand(bandIndex, srcFile, srcBandIndex)
                    If String.IsNullOrEmpty(srcFile) OrElse srcBandIndex <= 0 Then
                        Continue For
                    End If
                    If timestamps(srcFile) Is Nothing Then Continue For
                    ' srcBandIndex is 1-based, so its timestamp sits at srcBandIndex - 1. The
                    ' stored text keeps whole seconds.
                    gdr.SetMetadataItem(bandIndex, "Timestamp", timestamps(srcFile)(srcBandIndex - 1).ToString("ddMMMyyyy HH:mm:ss"), "")
                Next
            End Using
        Catch ex As Exception
            ' Any failure ends the whole pass, including a band whose source file was not
            ' collected above, and is only printed to debug output.
            Debug.Print("TryInitializeKnownTagsToVRTData: Error caught " + ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Reads a GRIB_VALID_TIME value written as a number followed by sec UTC and treats the number
    ''' as Unix seconds; 60 sec UTC gives one minute past the epoch, in UTC. Any other form returns
    ''' False and leaves dt unchanged.
    ''' </summary>
    Private Function TryParseGRIBTimestamps(kvps As Dictionary(Of String, String), ByRef dt As Date) As Boolean
        Dim x = ""
        If kvps.TryGetValue("GRIB_VALID_TIME", x) Then
            If x.RoughlyEndsWith("sec UTC") Then
                Dim l As Long
                If Long.TryParse(x.Substring(0, x.Length - "sec UTC".Length).Trim(), l) Then
                    dt = DateTimeOffset.FromUnixTimeSeconds(l).UtcDateTime
                    Return True
                End If
            End If
        End If
        Return False
    End Function


End Class
