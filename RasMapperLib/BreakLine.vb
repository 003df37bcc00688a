''' <summary>
''' Measures of a point against a break line (a cut line).
''' </summary>
Public Module BreakLine

    ''' <summary>Distance from pt to the nearest point of line.</summary>
    Public Function Offset(line As Polyline, pt As PointM) As Double
        Dim dist As Double
        line.NearestPointOnPolyline(pt, dist)
        Return dist
    End Function

End Module
