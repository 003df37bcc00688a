Imports System.Runtime.CompilerServices

Namespace ArrivalTime
    Public Module ArrivalTimeExtensions
        ''' <summary>
        ''' The other kind of extremum: extrema alternate along a series.
        ''' </summary>
        <Extension>
        Public Function SwapType(type As ExtremaType) As ExtremaType
            Return If(type = ExtremaType.Minima, ExtremaType.Maxima, ExtremaType.Minima)
        End Function
    End Module
End Namespace
