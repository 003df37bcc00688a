Namespace Functional
    ''' <summary>
    ''' Base for series stored as values at indexed times. The Copy methods return new lists, so
    ''' editing them leaves the series unchanged.
    ''' </summary>
    Public MustInherit Class DiscreteTimeSeries
        Inherits TimeSeries

        ''' <summary>
        ''' The number of time steps
        ''' </summary>
        Public MustOverride ReadOnly Property Count As Integer

        ''' <summary>
        ''' Creates and returns a copy of the data as a List(of Double)
        ''' </summary>
        Public MustOverride Function CopyData() As List(Of Double)
        ''' <summary>
        ''' Creates and returns a copy of the date/times as a List(of Date)
        ''' </summary>
        Public MustOverride Function CopyDates() As List(Of Date)
        ''' <summary>
        ''' Default property, so ts(i) reads or writes value i.
        ''' </summary>
        Default Public MustOverride Property Value(idx As Integer) As Double
        Public MustOverride ReadOnly Property DateTime(idx As Integer) As Date

        ''' <summary>
        ''' The duration of the data
        ''' </summary>
        Public MustOverride ReadOnly Property Duration As TimeSpan

        ''' <summary>
        ''' Creates a new instance of a DiscreteTimeSeries
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Creates a new instance of a DiscreteTimeSeries
        ''' </summary>
        Public Sub New(variable As String, units As String)
            MyBase.New(variable, units)
        End Sub

    End Class

End Namespace
