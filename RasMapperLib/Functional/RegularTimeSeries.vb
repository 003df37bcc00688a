' Time series stored as a start date, a fixed time step and a list of values, so each sample's
' date is computed rather than stored. EndTime and Duration count one full step per value, which
' puts EndTime one step after the last sample's date. SaveInternal writes the start date, step and
' values into a group that TimeSeries.Save has already prepared, and TryLoad reads the same
' attribute and dataset names back. Sample interpolates by converting elapsed time into a
' fractional index.
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Extensions
Imports Utility.Extensions.ListExtensions

Namespace Functional
    ''' <summary>
    ''' A Regularly-sampled time series.
    ''' Stored as a time step and an array of values.
    ''' </summary>
    Public Class RegularTimeSeries
        Inherits DiscreteTimeSeries

        ''' <summary>
        ''' These names are the type tag and HDF5 attribute names written by SaveInternal and
        ''' checked by TryLoad and TimeSeries.LoadAll, so writer and readers must keep them
        ''' identical.
        ''' </summary>
        Public Const sH5TypeName As String = "Regular Time Series"
        Public Const sH5StartDateTime As String = "Start Date"
        Public Const sH5DTSeconds As String = "Timestep (seconds)"

        Private _timeStep As TimeSpan
        Private _startTime As Date
        Private _data As List(Of Double)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _data.Count
            End Get
        End Property

        Default Public Overrides Property Value(idx As Integer) As Double
            Get
                Return _data(idx)
            End Get
            Set(value As Double)
                _data(idx) = value
            End Set
        End Property

        Public Overrides ReadOnly Property DateTime(idx As Integer) As Date
            Get
                ' Sample idx falls at start + idx steps; e.g. with a 600-second step, idx 3 is
                ' thirty minutes after start. idx is not checked against Count.
                Return _startTime + TimeSpan.FromSeconds(Me.Timestep.TotalSeconds * idx)
            End Get
        End Property

        Public Overrides ReadOnly Property StartTime As Date
            Get
                Return _startTime
            End Get
        End Property

        Public Overrides ReadOnly Property EndTime As Date
            Get
                ' With 4 values and a one-hour step, EndTime is start + 4 h, while the last
                ' sample, DateTime(3), is at start + 3 h.
                Return _startTime.AddSeconds(Me.Timestep.TotalSeconds * _data.Count)
            End Get
        End Property

        Public ReadOnly Property Timestep As TimeSpan
            Get
                Return _timeStep
            End Get
        End Property
        Public Overrides ReadOnly Property Duration As TimeSpan
            Get
                Return TimeSpan.FromSeconds(Me.Timestep.TotalSeconds * _data.Count)
            End Get
        End Property


        Public Sub New(start As Date, data As IList(Of Double), timestep As TimeSpan)
            Me.New(start, data, timestep, "", "")
        End Sub

        Public Sub New(start As Date, data As IList(Of Double), timestep As TimeSpan, variableName As String, units As String)
            MyBase.New(variableName, units)
            _startTime = start
            _data = data.ToList
            _timeStep = timestep
        End Sub

        ''' <summary>
        ''' Creates a new RegularTimeSeries with the given start date, values and time step length in seconds
        ''' </summary>
        Public Sub New(start As Date, data As IList(Of Double), timestepSeconds As Double)
            ' Converts the seconds to a TimeSpan and leaves the variable name and units empty.
            Me.New(start, data, TimeSpan.FromSeconds(timestepSeconds), "", "")
        End Sub

        ''' <summary>
        ''' Saves this time series to an HDF5 file
        ''' </summary>
        Protected Overrides Sub SaveInternal(h5w As H5Writer, groupName As String)
            ' The type tag is written first so LoadAll can recognise the group. The start date is
            ' stored as text via ToString and the step in seconds, matching what TryLoad parses
            ' back.
            h5w.WriteAttribute(groupName, sH5TypeAttribute, sH5TypeName)
            h5w.WriteAttribute(groupName, sH5StartDateTime, Me.StartTime.ToString)
            h5w.WriteAttribute(groupName, sH5DTSeconds, Me.Timestep.TotalSeconds)
            h5w.WriteArray(groupName & "/Data", _data.ToArray)
        End Sub

        ''' <summary>
        ''' Tries to load HDF5 time series data into a RegularTimeSeries object. If this dataset does not exist or is not a valid time series dataset this will return nothing.
        ''' </summary>
        Public Shared Function TryLoad(hr As H5Reader, groupName As String) As RegularTimeSeries
            ' Every failure returns Nothing instead of throwing: a missing group, attribute or
            ' Data dataset, an unparseable start date, or any exception from the reader.
            Try
                If Not hr.ExistsAsGroup(groupName) Then Return Nothing
                Dim start As String = ""
                If Not hr.TryReadAttributeScalar(groupName, sH5StartDateTime, start) Then Return Nothing
                Dim dtStart As Date
                If Not Date.TryParse(start, dtStart) Then Return Nothing

                Dim timeStepSeconds As Double = 0
                If Not hr.TryReadAttributeScalar(groupName, sH5DTSeconds, timeStepSeconds) Then Return Nothing
                Dim dt As TimeSpan = TimeSpan.FromSeconds(timeStepSeconds)

                Dim dsName As String = groupName & "/" & "Data"
                If Not hr.ExistsAsDataset(dsName) Then Return Nothing
                Dim data As Double() = Nothing
                hr.ReadDataset(dsName, data)

                Dim var As String = ""
                Dim units As String = ""
                ' Missing Variable or Units attributes leave these as empty strings.
                TimeSeries.LoadVariableUnits(hr, groupName, var, units)

                Return New RegularTimeSeries(dtStart, data, dt, var, units)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Adds another data point to the end of the current time series
        ''' </summary>
        Public Sub Add(v As Double)
            ' Appending a value also moves EndTime and Duration out by one step, since both are
            ' derived from the count.
            _data.Add(v)
        End Sub

        Public Overrides Function CopyData() As List(Of Double)
            Return _data.ToList
        End Function
        Public Overrides Function CopyDates() As List(Of Date)
            ' Dates are rebuilt from StartTime and Timestep, giving Count entries that match
            ' DateTime(i).
            Dim dl As New List(Of Date)
            Dim cd = Me.StartTime
            For i = 0 To Count - 1
                dl.Add(cd.AddSeconds(Me.Timestep.TotalSeconds * i))
            Next
            Return dl
        End Function

        Public Overrides Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double
            If Count = 0 Then Return Double.NaN
            If dt = StartTime Then Return _data.First
            If dt = EndTime Then Return _data.Last
            If dt < StartTime Then
                If canExtrapolate Then Return _data.First Else Return Double.NaN
            End If
            If dt > EndTime Then
                If canExtrapolate Then Return _data.Last Else Return Double.NaN
            End If
            ' frac = elapsed seconds / Duration * Count, which equals elapsed / step; e.g. a 10 s
            ' step, values a, b and c, and dt 15 s after start give frac 1.5, idx 1 and the result
            ' 0.5*b + 0.5*c.
            Dim tStep As TimeSpan = dt - Me.StartTime
            Dim frac As Double = (tStep.TotalSeconds / Me.Duration.TotalSeconds) * _data.Count
            Dim idx As Integer = CInt(Math.Truncate(frac))
            Dim nShiftNext As Integer = idx + 1
            ' Between the last sample and EndTime there is no next value, so the upper index is
            ' clamped; dt 25 s in the example above gives idx 2 with both bounds on c, which
            ' returns c.
            If nShiftNext > _data.Count - 1 Then nShiftNext = _data.Count - 1
            Dim partFraction As Double = frac - idx
            Dim valLower As Double = _data(idx)
            Dim valUpper As Double = _data(nShiftNext)

            Return (partFraction * valUpper) + ((1 - partFraction) * valLower)
        End Function

        ''' <summary>
        ''' Creates a new IrregularTimeSeries sharing the same values/dates as this series. Note that the data is copied so the two time series objects are independent.
        ''' </summary>
        Public Function ToIrregularTimeSeries() As IrregularTimeSeries
            Return New IrregularTimeSeries(Me.CopyData, Me.CopyDates)
        End Function


    End Class
End Namespace
