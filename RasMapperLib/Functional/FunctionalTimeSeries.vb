' Time series defined by a function of date rather than by stored samples, so it has a value for
' any instant from Date.MinValue to Date.MaxValue. Sample just invokes the stored function, and
' Discretize turns it into a RegularTimeSeries by sampling at fixed steps. ConstantTimeSeries is
' the simplest case: its function returns one value for every date.
Imports H5Assist

Namespace Functional
    Public Class FunctionalTimeSeries
        Inherits TimeSeries

        Private _lambda As Func(Of Date, Double)

        ''' <summary>
        ''' The value is amplitude * Sin(frequency * seconds elapsed since offsetDate, or since
        ''' Date.MinValue when no offset is given), so frequency acts in radians per second; e.g.
        ''' amplitude 2 and frequency π/60 give 2 at thirty seconds after the offset.
        ''' </summary>
        Public Shared Function SineWave(Optional amplitude As Double = 1, Optional frequency As Double = 1, Optional offsetDate As Date? = Nothing) As FunctionalTimeSeries
            Dim f = Function(dt As Date) As Double
                        Dim dtref As Date = Date.MinValue
                        If offsetDate IsNot Nothing Then
                            dtref = offsetDate.Value
                        End If
                        Dim now = dt - dtref
                        Dim val = amplitude * Math.Sin(frequency * now.TotalSeconds)
                        Return val
                    End Function
            Return New FunctionalTimeSeries(f)
        End Function

        Public Overrides ReadOnly Property StartTime As Date
            Get
                Return Date.MinValue
            End Get
        End Property

        Public Overrides ReadOnly Property EndTime As Date
            Get
                Return Date.MaxValue
            End Get
        End Property

        Public Sub New(lambda As Func(Of Date, Double))
            Me.New(lambda, "", "")
        End Sub

        Public Sub New(lambda As Func(Of Date, Double), varName As String, units As String)
            MyBase.New(varName, units)
            _lambda = lambda
        End Sub

        ''' <summary>
        ''' canExtrapolate is ignored because the function is defined for every date.
        ''' </summary>
        Public Overrides Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double
            Return _lambda.Invoke(dt)
        End Function

        ''' <summary>
        ''' Sample i is taken at startDate + i*dt, so count 3 with a one-hour dt samples at 0, 1 and
        ''' 2 hours; a count of zero or less gives an empty series. Variable and units carry over to
        ''' the result.
        ''' </summary>
        Public Function Discretize(startDate As Date, dt As TimeSpan, count As Integer) As RegularTimeSeries
            Dim data As New List(Of Double)
            For i As Integer = 0 To count - 1
                data.Add(Sample(startDate.AddSeconds(dt.TotalSeconds * i), False))
            Next
            Return New RegularTimeSeries(startDate, data, dt, Variable, Units)
        End Function

        Public Overrides Sub Save(h5w As VB.H5Writer, groupName As String)
            Throw New NotImplementedException()
        End Sub

        Protected Overrides Sub SaveInternal(hw As VB.H5Writer, groupName As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public Class ConstantTimeSeries
        Inherits FunctionalTimeSeries

        Public Sub New(constVal As Double)
            Me.New(constVal, "", "")
        End Sub

        Public Sub New(constVal As Double, varName As String, units As String)
            MyBase.New(Function(dt As Date) constVal, varName, units)
        End Sub
    End Class

End Namespace
