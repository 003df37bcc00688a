' Builds a depth time series for each map point by subtracting that point's terrain from every
' time step of a WaterSurfaceTimeSeries. Compute shapes depths through TimeSeriesInitialize filled
' with NullValue, then writes it in parallel over points. depths(cID)(i) is point cID at time step
' i. Steps where the water surface or terrain is null, or where water sits below terrain plus
' MinWSPlotTolerance, stay null.
Imports System.Runtime.CompilerServices

Namespace Render
Public Class DepthTimeSeries
    Inherits Renderer

    Private _wsTS As WaterSurfaceTimeSeries

    Public Shared Sub Compute(res As RASResults,
                                  mps As RASGeometryMapPoints, terrain() As Single,
                                  ByRef depths()() As Single,
                                  Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)

        Dim dr As New DepthTimeSeries(res, cache)
        dr.Compute(mps, terrain, depths)

    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        MyBase.New(res, cache, False, True)
        ' Shares the same results and cache, so the water surface series comes from the same
        ' source.
        _wsTS = New WaterSurfaceTimeSeries(res, cache)
    End Sub

    Public Sub Compute(mps As RASGeometryMapPoints, terrain() As Single,
                       ByRef depths()() As Single)

        MyBase.TimeSeriesInitialize(mps, NullValue, depths)
        Dim wses()() As Single = Nothing
        _wsTS.Compute(mps, wses, Nothing)
        Dim wsData = wses
        Dim depthData = depths
        ' The step count is read from the first point, so every point is processed with that same
        ' length and at least one point is needed.
        Dim tCount = depths(0).Length
        Dim tDraws = terrain
        Utility.Parallel.SmartFor(depths.Length,
                          Sub(start, finish)
                              For cID = start To finish
                                  Dim col = wsData(cID)
                                  Dim ary = depthData(cID)
                                  For i = 0 To tCount - 1
                                      Dim ws = col(i)
                                      ' Terrain depends only on the point, so the same value is
                                      ' subtracted at every time step of that point.
                                      Dim t = tDraws(cID)
                                      If ws <> NullValue AndAlso t <> NullValue Then
                                          ' For example, ws 101 over terrain 100 gives depth 1
                                          ' when the tolerance is at most 1.
                                          If Not ws < t + MinWSPlotTolerance Then
                                              ary(i) = ws - t
                                          End If
                                      End If
                                  Next
                              Next
                          End Sub,
                          4000)
    End Sub

End Class
End Namespace
