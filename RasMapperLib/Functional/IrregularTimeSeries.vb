' Time series that holds parallel lists of values and their dates, with StartTime and EndTime
' taken from the first and last stored dates. Sample interpolates linearly between neighbouring
' dates and relies on the date list being in ascending order. Add appends to both lists together,
' so the two lists stay the same length.
Imports H5Assist

Namespace Functional
    ''' <summary>
    ''' A Discrete time series with irregular time steps.
    ''' </summary>
    Public Class IrregularTimeSeries
        Inherits DiscreteTimeSeries

        Public Const sH5TypeName As String = "Irregular Time Series"


        ''' <summary>
        ''' _dateTimes(i) is the date of _data(i); both lists are private copies made in the
        ''' constructor.
        ''' </summary>
        Private _dateTimes As List(Of Date)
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
                Return _dateTimes(idx)
            End Get
        End Property

        Public Overrides ReadOnly Property StartTime As Date
            Get
                ' An empty series reports the default Date for both ends, so its Duration is zero.
                Return _dateTimes.FirstOrDefault
            End Get
        End Property

        Public Overrides ReadOnly Property EndTime As Date
            Get
                Return _dateTimes.LastOrDefault
            End Get
        End Property

        Public Overrides ReadOnly Property Duration As TimeSpan
            Get
                Return EndTime - StartTime
            End Get
        End Property

        Public Sub New(data As IList(Of Double), dateTimes As IList(Of Date))
            Me.New(data, dateTimes, "", "")
        End Sub

        ''' <summary>
        ''' Inputs are copied with ToList, so later changes to the caller's lists do not affect this
        ''' series; data and dateTimes need equal lengths because the indexers pair them by
        ''' position.
        ''' </summary>
        Public Sub New(data As IList(Of Double), dateTimes As IList(Of Date), variable As String, units As String)
            MyBase.New(variable, units)
            _data = data.ToList
            _dateTimes = dateTimes.ToList
        End Sub

        Public Sub Add(v As Double, dt As Date)
            _data.Add(v)
            _dateTimes.Add(dt)
        End Sub

        Public Overrides Function CopyData() As List(Of Double)
            Return _data.ToList
        End Function

        Public Overrides Function CopyDates() As List(Of Date)
            Return _dateTimes.ToList
        End Function

        ''' <summary>
        ''' Exact matches on the end dates return those values directly. Outside the range, the
        ''' nearest end value is returned only when canExtrapolate is set, and NaN otherwise. An
        ''' empty series always gives NaN.
        ''' </summary>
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

            'Find the second date here that exceeds the given date dt
            For i As Integer = 0 To Count - 1
                ' The first stored date later than dt is the upper bracket and i-1 is the lower;
                ' e.g. dates 0h, 2h and 6h with values 10, 20 and 40, and dt at 3h, give i = 2,
                ' fraction 1/4 and 0.25*40 + 0.75*20 = 25.
                Dim iDt As Date = _dateTimes(i)
                If dt < iDt Then 'This is the one we want
                    Dim im1Dt As Date = _dateTimes(i - 1)
                    Dim fraction As Double = (dt - im1Dt).TotalSeconds / (iDt - im1Dt).TotalSeconds
                    Return (fraction * _data(i)) + ((1 - fraction) * _data(i - 1))
                End If
            Next

            ' Reached only when no stored date exceeds dt, which the range checks above rule out
            ' for ascending dates.
            Return Double.NaN
        End Function

        Protected Overrides Sub SaveInternal(hw As VB.H5Writer, groupName As String)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
