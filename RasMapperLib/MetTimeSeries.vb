Imports Geospatial
Imports Geospatial.PairedData
Imports Geospatial.Rasters
Imports Utility.Extensions

''' <summary>
''' Class to represent meteorological station time-series data.
''' </summary>
Public Class MetTimeSeries

    ''' <summary>
    ''' Units for data in AllValues.
    ''' </summary>
    Private _UnitString As String

    ''' <summary>
    ''' Particular data type for data in AllValues.
    ''' </summary>
    Private _DataType As String

    ''' <summary>
    ''' Complete list of values.
    ''' </summary>
    Private ReadOnly _allValues As List(Of Single)

    ''' <summary>
    ''' Optionally null list of times in days, where time 0 is at the start of the simulation.
    ''' If non-null, it should be the same length as _allValues.
    ''' </summary>
    Private ReadOnly _allSimTimes As List(Of Double)

    ''' <summary>
    ''' Optionally null list of dates.
    ''' If present, should be the same length as _allValues.
    ''' </summary>
    Private _allDates As List(Of Date)

    ''' <summary>
    ''' Selects which time list is read: Absolute and Processed read _allDates, SimulationStart
    ''' reads _allSimTimes added to a start date.
    ''' </summary>
    Private _timeType As TimeDataType

    Public ReadOnly Property TotalCount As Integer
        Get
            Return _allValues.Count
        End Get
    End Property

    Public ReadOnly Property AllValues As List(Of Single)
        Get
            Return _allValues
        End Get
    End Property

    Public ReadOnly Property UnitString As String
        Get
            Return _UnitString
        End Get
    End Property

    Public ReadOnly Property DataType As String
        Get
            Return _DataType
        End Get
    End Property

    ''' <summary>
    ''' The lists are copied, so later changes to the caller's lists do not reach this series.
    ''' simTimeInDays needs one entry per value, because GetAllTimes indexes it by value
    ''' position.
    ''' </summary>
    Public Sub New(vals As IList(Of Single), simTimeInDays As IList(Of Double), units As String, dataType As String)
        If vals Is Nothing OrElse simTimeInDays Is Nothing Then
            Throw New ArgumentNullException
        End If
        _allValues = vals.ToList
        _allSimTimes = simTimeInDays.ToList
        _allDates = Nothing
        _timeType = TimeDataType.SimulationStart
        _UnitString = units
        _DataType = dataType
    End Sub

    Public Sub New(vals As IList(Of Single), simTimes As IList(Of Date), units As String, dataType As String)
        If vals Is Nothing OrElse simTimes Is Nothing Then
            Throw New ArgumentNullException
        End If
        ' Every time lookup indexes dates by value position, so the lengths must match.
        If (vals.Count <> simTimes.Count) Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If
        _allValues = vals.ToList
        _allDates = simTimes.ToList
        _allSimTimes = Nothing
        _timeType = TimeDataType.Absolute
        _UnitString = units
        _DataType = dataType
    End Sub

    ''' <summary>
    ''' Keeps both time forms; the readers below use the dates whenever they exist.
    ''' </summary>
    Public Sub New(vals As IList(Of Single), simTimes As IList(Of Date), simTimeInDays As IList(Of Double), units As String, dataType As String)
        If vals Is Nothing OrElse simTimes Is Nothing OrElse simTimeInDays Is Nothing Then
            Throw New ArgumentNullException
        End If
        If (vals.Count <> simTimes.Count) Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If
        If (vals.Count <> simTimeInDays.Count) Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If
        _allValues = vals.ToList
        _allDates = simTimes.ToList
        _allSimTimes = simTimeInDays.ToList
        _timeType = TimeDataType.Processed
        _UnitString = units
        _DataType = dataType
    End Sub

    ''' <summary>
    ''' Create a new timeseries object that just represents the data with a constant value indefinitely.
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="units"></param>
    ''' <param name="dataType"></param>
    ''' <returns></returns>
    Public Shared Function ConstantValue(value As Single, units As String, dataType As String) As MetTimeSeries
        ' The MinValue/MaxValue pair is the marker that IsConstantValueTimeSeries and
        ' PointMetTimeSeriesLayer.SanitizeDateTimes look for, so keep exactly these two dates.
        Return New MetTimeSeries(New Single() {value, value}, {Date.MinValue, Date.MaxValue}, units, dataType)
    End Function

    ''' <summary>
    ''' Tests to see if this time-series is a constant value time-series.
    ''' </summary>
    ''' <returns></returns>
    Public Function IsConstantValueTimeSeries() As Boolean
        Return _allDates IsNot Nothing AndAlso _allDates.Count = 2 AndAlso _allDates(0) = Date.MinValue AndAlso _allDates(1) = Date.MaxValue
    End Function

    ''' <summary>
    ''' Builds a regular series. For example, a start of 00:00 with a one-hour dt gives index 3
    ''' a time of start plus 0.125 days, which is 03:00. An empty values list gives an empty
    ''' series.
    ''' </summary>
    Public Shared Function FromRTS(values As IList(Of Single), startTime As Date, dt As TimeSpan, units As String, dataType As String) As MetTimeSeries
        Dim times(0 To values.Count - 1) As Date
        For i = 0 To values.Count - 1
            times(i) = startTime.AddDays(dt.TotalDays * i)
        Next
        Return New MetTimeSeries(values, times, units, dataType)
    End Function

    ''' <summary>
    ''' Times are in days from simulation start. A 15-minute dt gives 0, 0.0104 and 0.0208 days.
    ''' </summary>
    Public Shared Function FromRTS(values As IList(Of Single), dt As TimeSpan, units As String, dataType As String) As MetTimeSeries
        Dim times(0 To values.Count - 1) As Double
        For i = 0 To values.Count - 1
            times(i) = dt.TotalDays * i
        Next
        Return New MetTimeSeries(values, times, units, dataType)
    End Function

    ''' <summary>
    ''' Trims the timeseries to within the time window.
    ''' </summary>
    ''' <param name="dtStart"></param>
    ''' <param name="dtEnd"></param>
    ''' <param name="values">All the values in the time window.</param>
    ''' <param name="times">All the times in the time window.</param>
    Public Sub GetTimeSeries(dtStart As Date, dtEnd As Date, ByRef values As List(Of Single), ByRef times As List(Of Date))
        ' A constant series is stretched to exactly the requested window, whatever dates are
        ' stored.
        If IsConstantValueTimeSeries() Then
            values = New List(Of Single)
            times = New List(Of Date)
            values.Add(_allValues(0))
            values.Add(_allValues(0))
            times.Add(dtStart)
            times.Add(dtEnd)
            Exit Sub
        End If
        ' Relative times are anchored at dtStart here, so time 0 falls on the window start.
        Dim allTimes As List(Of DateTime) = GetAllTimes(dtStart)
        ' see if we have enough data to render the layer
        If allTimes.Count = 0 Then
            values = New List(Of Single)
            times = New List(Of Date)
            Exit Sub
        End If
        Dim dtStartIdx As Integer = 0
        Dim dtCount As Integer = 0
        allTimes.TrimIndexOf(New Predicate(Of Date)(Function(dt As Date) dt >= dtStart AndAlso dt <= dtEnd), dtStartIdx, dtCount)
        ' A negative start index is treated as no stored time inside the window.
        If (dtStartIdx < 0) Then
            'Our start time may be between two days. Let's grab those.
            If ((dtStart > allTimes.First) AndAlso (dtStart < allTimes.Last)) Then
                ' BinarySearch needs times in ascending order.
                dtStartIdx = allTimes.BinarySearch(dtStart)
                If dtStartIdx < 0 Then
                    'When BinarySearch fails to find an exact match, it returns the bitwise complement of
                    'the index of the next element that is larger than the search object.
                    'Typically, dates are ascending in time within Met files, so lets pick apart the bitwise complement.
                    dtStartIdx = Not dtStartIdx
                    ' With a window from 2h to 4h over samples at 0h and 6h, the complement
                    ' gives 1 with a count of 1. The padding below then widens this to both
                    ' bracketing samples.
                    dtCount = 1
                Else
                    dtStartIdx = -1
                    dtCount = 0
                End If
            End If
        End If
        If dtStartIdx < 0 OrElse dtCount <= 0 Then
            ' no data in the time window
            values = New List(Of Single)
            times = New List(Of Date)
        Else
            ' Adds one sample before and one after the window so values at its edges can be
            ' interpolated. For example, a match at start 3 with count 3 in 10 samples becomes
            ' start 2 with count 5, covering indices 2 to 6.
            If dtStartIdx > 0 Then
                dtStartIdx -= 1
                dtCount += 1
            End If
            ' TotalCount equals allTimes.Count, so this check keeps GetRange in bounds.
            If dtStartIdx + dtCount < TotalCount Then
                dtCount += 1
            End If
            values = _allValues.GetRange(dtStartIdx, dtCount).ToList
            times = allTimes.GetRange(dtStartIdx, dtCount).ToList
        End If
    End Sub

    ''' <summary>
    ''' Returns every sample without trimming. dtOffset is used only for simulation-relative
    ''' series.
    ''' </summary>
    Public Sub GetCompleteTimeSeries(dtOffset As Date, ByRef values As List(Of Single), ByRef times As List(Of Date))
        values = New List(Of Single)
        times = New List(Of Date)
        If _timeType = TimeDataType.Absolute OrElse _timeType = TimeDataType.Processed Then
            For i = 0 To TotalCount - 1
                values.Add(_allValues(i))
                times.Add(_allDates(i))
            Next
        Else
            For i = 0 To TotalCount - 1
                values.Add(_allValues(i))
                times.Add(dtOffset.AddDays(_allSimTimes(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns one date per value. A relative time of 0.5 days with a noon offset gives
    ''' midnight of the next day.
    ''' </summary>
    Public Function GetAllTimes(dtOffset As Date) As List(Of Date)
        Dim allTimes As List(Of DateTime) = New List(Of Date)
        If _timeType = TimeDataType.Absolute OrElse _timeType = TimeDataType.Processed Then
            For i = 0 To TotalCount - 1
                allTimes.Add(_allDates(i))
            Next
        Else
            For i = 0 To TotalCount - 1
                allTimes.Add(dtOffset.AddDays(_allSimTimes(i)))
            Next
        End If
        Return allTimes
    End Function

End Class
