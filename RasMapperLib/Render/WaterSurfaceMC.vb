Imports H5Assist.Caching.VB
Imports Utility.Buffers

Namespace Render
''' <summary>
''' Spread of the water surface of one profile across the Monte Carlo runs of a plan. A run that
''' leaves a point dry counts with the terrain there (depth 0), so the spread is also the spread of
''' depth. Points wet in no run, or without terrain, get -9999.
''' </summary>
Public Class WaterSurfaceMC
    Inherits MCRenderer

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    Public Sub ComputeWaterSurfaceRange(profile As Integer,
                                        mps As RASGeometryMapPoints,
                                        terrain() As Single,
                                        ByRef deltas() As Single)
        Dim n = mps.InputCount
        ArraySetAllVB(deltas, -9999.0F, n)
        If n <= 0 Then Return
        Dim maxWS(n - 1), minWS(n - 1) As Single
        ArraySetAllVB(maxWS, Single.MinValue, n)
        ArraySetAllVB(minWS, Single.MaxValue, n)
        Dim wetAny(n - 1) As Boolean

        For Each mc As MCRun In _mcRuns
            Dim ws As Single() = Nothing
            WaterSurfaceRenderer.Compute(mc.Result, profile, mps, ws, terrain, New CacheCollection())
            Dim runWS = ws
            System.Threading.Tasks.Parallel.For(0, n, Sub(i As Integer)
                                   If terrain(i) = -9999.0F Then Return
                                   Dim v = runWS(i)
                                   If v = -9999.0F Then
                                       v = terrain(i)
                                   Else
                                       wetAny(i) = True
                                   End If
                                   If v > maxWS(i) Then maxWS(i) = v
                                   If v < minWS(i) Then minWS(i) = v
                               End Sub)
        Next

        Dim output = deltas
        System.Threading.Tasks.Parallel.For(0, n, Sub(i As Integer)
                               If wetAny(i) Then output(i) = maxWS(i) - minWS(i)
                           End Sub)
    End Sub

End Class
End Namespace
