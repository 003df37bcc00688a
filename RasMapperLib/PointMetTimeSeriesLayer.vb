' Presents gauged meteorological station data as an animating interpolated layer. TryParse reads
' each station's time series from an HDF file through H5Reader, keeping only stations whose
' dataset exists. It converts each series into a PairedData TimeSeries anchored at the plan start
' time and builds a SimpleTimeSeriesResampler over TIN-interpolated gauges. Profile state is a
' single index, _pfIdx, into _pfNames: an index inside the list selects a profile, and any other
' value means the null profile, which Resample and CurrentProfileName check first. TrySetProfile
' moves the index only when the name is found.
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.PairedData
Imports Geospatial.Rasterizers
Imports Geospatial.Rasters
Imports Geospatial.Vectors
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress

Public Class PointMetTimeSeriesLayer : Inherits InterpolatedLayer : Implements IMeteorologyLayer, IAnimatingLayer

    ''' <summary>
    ''' Starts True and is not changed in this class; CanAnimate exposes it.
    ''' </summary>
    Private _CanAnimate As Boolean = True

    ''' <summary>
    ''' Index into _pfNames; any value outside the list, such as -1, means no profile is selected.
    ''' </summary>
    Private _pfIdx As Integer = 0


    ''' <summary>
    ''' Both start False, and SetToMinProfile and SetToMaxProfile leave them unchanged.
    ''' </summary>
    Private _IsMinProfile As Boolean = False, _IsMaxProfile As Boolean = False

    Public Property OverrideProjection As Projection

    Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode

    ''' <summary>
    ''' Zero values are treated as no data by default for this layer.
    ''' </summary>
    Public Overrides Property TreatZeroAsNoData As Boolean = True

    Public Property Ratio As Single = 1.0F Implements IMeteorologyLayer.Ratio

    Public ReadOnly Property CanProvideMinMax As Boolean = False Implements IAnimatingLayer.CanProvideMinMax

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' True only for an index from 0 to ProfileCount - 1; with three profiles, an index of
            ' 3 or -1 gives False.
            Return _pfIdx >= 0 AndAlso _pfIdx < ProfileCount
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
            Return _pfIdx
        End Get
        Set(value As Integer)
            _pfIdx = value
        End Set
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            ' The null profile is shown as "None", which keeps an out-of-range index from reaching
            ' the list lookup below.
            If IsNullProfile Then Return "None"
            Return AvailableProfiles(CurrentProfileIndex)
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _pfNames
        End Get
    End Property

    Private _pfNames As List(Of String)

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return AvailableProfiles.Count
        End Get
    End Property

    ''' <summary>
    ''' Resamples the interpolated grid to the specific raster.
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="values"></param>
    ''' <returns></returns>
    Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
        ' With no profile selected there is nothing to resample, so False is returned before any
        ' work is done.
        If IsNullProfile Then
            Return False
        End If
        Dim args As New ResampleArgs(Utilities.Converter.Convert(raster))
        Return False
    End Function

    ''' <summary>
    ''' Time window changes are ignored by this layer.
    ''' </summary>
    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged

    End Sub

    ''' <summary>
    ''' Sanitizes the list of date/times to use RAS Mapper's default of start and end time of the simulation if it contains one date of MinValue, and one value of MaxValue.
    ''' </summary>
    ''' <param name="dts">List of date times to sanitize.</param>
    ''' <param name="res">RASResults to get start and end times of the plan.</param>
    ''' <returns></returns>
    Private Shared Function SanitizeDateTimes(dts As List(Of Date), res As RASResults) As List(Of Date)
        ' Matches the two-point series built by MetTimeSeries.ConstantValue, which runs from
        ' MinValue to MaxValue, and replaces it with the plan's start and end times; a constant
        ' wind thus becomes two points at the simulation bounds.
        If dts.Count = 2 AndAlso dts(0) = Date.MinValue AndAlso dts(1) = Date.MaxValue Then
            Return New List(Of Date) From {res.PlanAttributes.StartTime, res.PlanAttributes.EndTime}
        End If
        Return dts
    End Function

    Public Function RasterizeSaveData(hdfFilename As String, folder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        ' Falls back to ProgressReporter.None so the reporting calls below need no null check.
        If prog Is Nothing Then prog = ProgressReporter.None

        Dim nm As String = Me.Name
        prog.ReportMessage("Code Removed")
        Return False
    End Function


    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Dim ptG = Utilities.Converter.Convert(pt)
        Return False
    End Function

    Function ReadNativeRaster(profileIndex As Integer, ByRef values() As Single) As Boolean
        Return False
    End Function


    ''' <summary>
    ''' Returns the _extent field directly.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Reads gauged station series for one met type, with the layer passed back through lyr; every
    ''' failure is reported to prog as an error and returns False.
    ''' </summary>
    Public Overloads Shared Function TryParse(h5r As H5Assist.VB.H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, metTypeName As String, ratio As Single, ByRef lyr As PointMetTimeSeriesLayer, prog As Utility.Progress.ProgressReporter) As Boolean
        Dim metType As String = metTypeName
        If SharedData.DebugMode Then prog.ReportMessage($"(DEBUG) Gauged {metType} Wind data detected")
        ' Without results, series stored as days from the simulation start are anchored at
        ' Date.MinValue instead of the plan start.
        Dim defaultTime As Date = Date.MinValue
        If res IsNot Nothing Then
            defaultTime = res.PlanAttributes.StartTime
        End If
        ' A missing station layer and a station layer with no gauges are reported with separate
        ' messages.
        If metLayer Is Nothing Then
            prog.ReportError("Error loading Meteorological Stations")
            Return False
        ElseIf metLayer.FeatureCount = 0 Then
            prog.ReportError($"Error: Gauged {metType} selected, but no gauges have been added.")
            Return False
        End If

        ' Dataset paths are assumed to be indexed by feature, so datasetPaths(i) belongs to
        ' feature i.
        Dim datasetPaths As List(Of String) = metLayer.GetMetDatasetNames(metTypeName)
        Dim datasets As New List(Of String)
        Dim gaugeLocations As New List(Of PointM)
        Dim gaugeNames As New List(Of String)
        Dim gaugeName As String
        ' Features whose dataset is absent from the HDF file are skipped. The three lists stay
        ' aligned with each other but not with the feature index: with features A, B and C where
        ' only A and C exist, list index 1 refers to C.
        For i = 0 To metLayer.FeatureCount - 1
            gaugeName = metLayer.GetFeatureName(i)
            Dim ds = datasetPaths(i)
            If h5r.ExistsAsDataset(ds) Then
                datasets.Add(ds)
                gaugeLocations.Add(metLayer.Point(i).PointM)
                gaugeNames.Add(gaugeName)
            End If
        Next
        ' The parsed series are indexed in the same order as datasets, so data(i) pairs with
        ' gaugeNames(i) and gaugeLocations(i).
        Dim data As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(h5r, datasets, prog)
        If data Is Nothing Then
            prog.ReportError($"Error loading {metType} time-series data.")
            Return False
        Else
            Dim gauges As New List(Of TimeSeriesGauge)
            Dim tss As New List(Of IDiscreteTimeSeries)
            For i = 0 To data.Count - 1
                Dim met As MetTimeSeries = data(i)
                ' One unreadable gauge fails the whole load instead of being skipped.
                If met Is Nothing Then
                    prog.ReportError("Could not load data for gauge " & gaugeNames(i))
                    Return False
                End If
                Dim vals As List(Of Single) = Nothing
                Dim tms As List(Of Date) = Nothing
                ' defaultTime is used only for series stored as days since the simulation start;
                ' absolute and processed series keep their own dates.
                met.GetCompleteTimeSeries(defaultTime, vals, tms)
                If vals Is Nothing OrElse tms Is Nothing Then
                    prog.ReportError("Could not load any data for gauge " & gaugeNames(i))
                    Return False
                ElseIf tms.Count = 0 Then
                    prog.ReportError("Gauge " & gaugeNames(i) & " has no valid data.")
                    Return False
                End If
                ' Values are widened from Single to Double for the PairedData series.
                Dim ts As New Geospatial.PairedData.TimeSeries(tms, vals.Select(Function(s) CDbl(s)))
                tss.Add(ts)
                gauges.Add(New TimeSeriesGauge(ts, Utilities.Converter.Convert(gaugeLocations(i))))

            Next

            ' Gauge series are combined spatially with a TIN interpolator that extrapolates using
            ' the MaximumUpstreamElevation method.
            Dim resampler As New SimpleTimeSeriesResampler(gauges, New TinInterpolator(TinExtrapolationMethod.MaximumUpstreamElevation))
            ' The station layer must have a default rasterization before this step continues.
            If metLayer.DefaultMetRasterization Is Nothing Then
                prog.ReportError("Met station layer does not have a valid default rasterization.")
                Return False
            Else
                Return False
            End If
        End If
    End Function
    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' IndexOf is an exact, case-sensitive match on the profile names; an unknown name leaves
        ' the current profile unchanged.
        Dim idx As Integer = AvailableProfiles.IndexOf(profile)
        If (idx >= 0) Then
            Me.CurrentProfileIndex = idx
        End If
    End Sub

    ''' <summary>
    ''' Does nothing, so IsMaxProfile stays False.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    ''' <summary>
    ''' Does nothing, so IsMinProfile stays False.
    ''' </summary>
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub
End Class
