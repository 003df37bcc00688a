Imports Utility.Extensions

Namespace Functional
    ''' <summary>
    ''' Hidden from COM; all list behaviour comes from the List(Of TimeSeries) base.
    ''' </summary>
    <Runtime.InteropServices.ComVisible(False)>
    Public Class TimeSeriesCollection
        Inherits List(Of TimeSeries)

        ''' <summary>
        ''' Member variable names, comma-separated, in parentheses.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' String.Join writes a Nothing Variable as empty text, so an unnamed series leaves an
            ' empty slot between commas.
            Return String.Join(",", Me.Select(Function(ts) ts.Variable)).InParentheses
        End Function
    End Class
End Namespace
