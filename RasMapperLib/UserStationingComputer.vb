''' <summary>
''' User river stationing along one river: anchors of (distance along the river line, from the
''' top of the combined line down, and the user's river station there) from the river stationing
''' markers and any extra anchors given. Between anchors the station is interpolated linearly;
''' beyond the end anchors it runs on at the plain rate (river station falls by
''' SharedData.RSConversionFactor per unit length downstream). With no anchors it gives NaN.
''' </summary>
Public Class UserStationingComputer

    Private ReadOnly _anchors As List(Of Tuple(Of Double, Double))

    Public Sub New(anchors As IEnumerable(Of Tuple(Of Double, Double)))
        _anchors = anchors.Where(Function(a) Not Double.IsNaN(a.Item1) AndAlso Not Double.IsNaN(a.Item2)).OrderBy(Function(a) a.Item1).ToList()
    End Sub

    Public ReadOnly Property Anchors As IReadOnlyList(Of Tuple(Of Double, Double))
        Get
            Return _anchors
        End Get
    End Property

    ''' <summary>
    ''' The stationing of the named river: its stationing markers, placed by their distance along
    ''' their reach plus the length of the reaches above it, and the extra anchors.
    ''' </summary>
    Public Shared Function LoadRiverStationing(geometry As RASGeometry, riverName As String, extraAnchors As IEnumerable(Of Tuple(Of Double, Double)), rivMap As Mapping.RiverMap) As UserStationingComputer
        Dim anchors As New List(Of Tuple(Of Double, Double))
        If extraAnchors IsNot Nothing Then anchors.AddRange(extraAnchors)
        Dim river = rivMap?.Rivers.FirstOrDefault(Function(r) r.Name = riverName)
        Dim markers = geometry?.RiverStationing
        If river IsNot Nothing AndAlso markers IsNot Nothing Then
            Dim reachOffset As New Dictionary(Of String, Double)
            Dim offset = 0.0
            For Each reach In river.GetReachesUpstreamToDownstream()
                reachOffset(reach.Name) = offset
                offset += reach.Length
            Next
            For fid = 0 To markers.FeatureCount() - 1
                If markers.GetRiver(fid) <> riverName Then Continue For
                Dim top As Double
                If Not reachOffset.TryGetValue(If(markers.GetReach(fid), ""), top) Then Continue For
                anchors.Add(Tuple.Create(top + markers.GetDistanceAlongReach(fid), CDbl(markers.GetUserStation(fid))))
            Next
        End If
        Return New UserStationingComputer(anchors)
    End Function

    ''' <summary>
    ''' The user river station at the distance along the river line; NaN without anchors.
    ''' </summary>
    Public Function InterpolateUserStation(distanceAlong As Double) As Double
        If _anchors.Count = 0 OrElse Double.IsNaN(distanceAlong) Then Return Double.NaN
        Dim first = _anchors(0), last = _anchors(_anchors.Count - 1)
        If distanceAlong <= first.Item1 Then Return first.Item2 + (first.Item1 - distanceAlong) * SharedData.RSConversionFactor()
        If distanceAlong >= last.Item1 Then Return last.Item2 - (distanceAlong - last.Item1) * SharedData.RSConversionFactor()
        For i = 1 To _anchors.Count - 1
            Dim a = _anchors(i - 1), b = _anchors(i)
            If distanceAlong <= b.Item1 Then
                If b.Item1 = a.Item1 Then Return a.Item2
                Return a.Item2 + (b.Item2 - a.Item2) * (distanceAlong - a.Item1) / (b.Item1 - a.Item1)
            End If
        Next
        Return last.Item2
    End Function

End Class
