' Enumerates extremum kinds and slope directions, including an indeterminate slope case.
Namespace ArrivalTime
    Public Enum ExtremaType
        Minima
        Maxima
    End Enum

    <Runtime.InteropServices.ComVisible(False)>
    Public Enum Slope
        Increasing
        Decreasing
        Indeterminate
    End Enum

End Namespace
