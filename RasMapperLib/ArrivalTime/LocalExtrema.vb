Namespace ArrivalTime
    ''' <summary>
    ''' A turning point of a time series: whether it is a minimum or a maximum, and the time step
    ''' index where it falls.
    ''' </summary>
    Public Structure LocalExtrema
        Public Extrema As ExtremaType
        Public Time As Integer

        Public Sub New(extrema As ExtremaType, time As Integer)
            Me.Extrema = extrema
            Me.Time = time
        End Sub

        Public Overrides Function ToString() As String
            Return $"{Extrema} at {Time}"
        End Function
    End Structure
End Namespace
