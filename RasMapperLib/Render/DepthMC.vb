' Produces a depth minimum/maximum over the plan extent by passing the same profile, map points,
' terrain and output array to WaterSurfaceMC.ComputeWaterSurfaceRange. DepthMC adds no arithmetic
' of its own, so depthDeltas holds whatever that call writes.
Imports RasMapperLib.Render

Namespace Render
Public Class DepthMC
    Inherits MCRenderer

    Private _wsMC As WaterSurfaceMC


    Public Shared Sub ComputeDepthRange(res As RASResults,
                                        profile As Integer,
                                        mps As RASGeometryMapPoints,
                                        terrain() As Single,
                                        ByRef depthDeltas() As Single,
                                        Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        ' One-off instance per call, which also builds a fresh WaterSurfaceMC.
        Dim dr As New DepthMC(res, cache)
        dr.ComputeDepthRange(profile, mps, terrain, depthDeltas)
    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        MyBase.New(res, cache)
        ' Built with the same results and cache handed to the base.
        _wsMC = New WaterSurfaceMC(res, cache)
    End Sub

    Public Sub ComputeDepthRange(profile As Integer,
                                 mps As RASGeometryMapPoints,
                                 terrain() As Single,
                                 ByRef depthDeltas() As Single)

        'Computing the min/max depth in the extent of the plan
        _wsMC.ComputeWaterSurfaceRange(profile, mps, terrain, depthDeltas)

    End Sub

End Class
End Namespace
