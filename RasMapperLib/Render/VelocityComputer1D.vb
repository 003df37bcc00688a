Namespace Render
''' <summary>
''' Velocity and shear at the map points of one cross section interpolation surface, from the flow
''' and water surface at its two bounding cross sections and their flow distribution tables. Each
''' point's M is turned into a station on both sections, the value there is read from the table, and
''' the two are weighted by the point's Z (1 upstream, 0 downstream). Velocity points along the
''' stream direction of the point. Points with no depth (dry or -9999) are skipped.
''' </summary>
Public Class VelocityComputer1D

    Private ReadOnly _flowDistribution As FlowDistributionData
    Private ReadOnly _xs As RASXS
    Private ReadOnly _xsis As RASXSInterpolationSurface

    Private _usXS, _dsXS As Integer
    Private _usFlow, _dsFlow As Single
    Private _usWS, _dsWS As FlowDistributionData.WSInterpData
    Private _usStation, _dsStation As Func(Of Single, Single)

    Public Sub New(flowDistribution As FlowDistributionData, xs As RASXS, xsis As RASXSInterpolationSurface)
        _flowDistribution = flowDistribution
        _xs = xs
        _xsis = xsis
    End Sub

    ''' <summary>
    ''' Loads the bounding sections of interpolation surface xsisID, with their water surface and flow
    ''' read from the per-section arrays.
    ''' </summary>
    Public Sub UpdateXSIS(xsisID As Integer, xsWaterSurfaces As Single(), xsFlows As Single())
        _usXS = _xsis.GetUpstreamXSID(xsisID)
        _dsXS = _xsis.GetDownstreamXSID(xsisID)
        _usFlow = xsFlows(_usXS)
        _dsFlow = xsFlows(_dsXS)
        _usWS = _flowDistribution.ComputeWSInterpData(_usXS, xsWaterSurfaces(_usXS))
        _dsWS = _flowDistribution.ComputeWSInterpData(_dsXS, xsWaterSurfaces(_dsXS))
        _usStation = _xs.GetStationComputer(_usXS)
        _dsStation = _xs.GetStationComputer(_dsXS)
    End Sub

    Public Sub ComputeVelocity(mapPoints As List(Of XSISMapPoint), clipDepths As Single(), velMag As Single(), velX As Single(), velY As Single())
        For Each mpt In mapPoints
            If clipDepths(mpt.Index) <= 0 Then Continue For
            Dim us = _flowDistribution.Velocity(_usXS, _usWS, _usStation(mpt.M), _usFlow)
            Dim ds = _flowDistribution.Velocity(_dsXS, _dsWS, _dsStation(mpt.M), _dsFlow)
            Dim v = us * mpt.Z + ds * (1 - mpt.Z)
            velMag(mpt.Index) = v
            velX(mpt.Index) = v * mpt.StreamNX
            velY(mpt.Index) = v * mpt.StreamNY
        Next
    End Sub

    Public Sub ComputeShear(mapPoints As List(Of XSISMapPoint), clipDepths As Single(), values As Single())
        For Each mpt In mapPoints
            If clipDepths(mpt.Index) <= 0 Then Continue For
            Dim us = _flowDistribution.Shear(_usXS, _usWS, _usStation(mpt.M), _usFlow * _usFlow)
            Dim ds = _flowDistribution.Shear(_dsXS, _dsWS, _dsStation(mpt.M), _dsFlow * _dsFlow)
            values(mpt.Index) = us * mpt.Z + ds * (1 - mpt.Z)
        Next
    End Sub

End Class
End Namespace
