Imports H5Assist.Caching.VB

Namespace Render
''' <summary>
''' Maps read from the depth at every map point over the whole output series: when water first
''' arrives (depth above the threshold), when the depth is largest, when it last stands above the
''' threshold (recession), and for how long it does. Times are in days of simulation time (the
''' plan's ProfileSimulationTimes), or hours with useHours. Only outputs at or after startTime are
''' read; points never wet there keep -9999.
''' </summary>
Public Class ArrivalTimeRenderer

    ''' <summary>
    ''' First wet time after startTime, as time since startTime when asDelta, else as simulation time.
    ''' </summary>
    Public Shared Sub ComputeArrivalTime(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
                                         useHours As Boolean, asDelta As Boolean, startTime As Double, ByRef values() As Single,
                                         Optional cache As CacheCollection = Nothing)
        Dim offset = If(asDelta, startTime, 0.0)
        Compute(res, mps, terrain, depthThreshold, startTime, cache, values,
                Function(times, depths, first)
                    If first < 0 Then Return Double.NaN
                    Return times(first) - offset
                End Function, useHours)
    End Sub

    ''' <summary>
    ''' Time of the largest depth after startTime, as time since startTime.
    ''' </summary>
    Public Shared Sub ComputeArrivalTimeMax(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
                                            useHours As Boolean, startTime As Double, ByRef values() As Single,
                                            Optional cache As CacheCollection = Nothing)
        Compute(res, mps, terrain, depthThreshold, startTime, cache, values,
                Function(times, depths, first)
                    If first < 0 Then Return Double.NaN
                    Dim best = first
                    For t = first + 1 To depths.Length - 1
                        If depths(t) > depths(best) Then best = t
                    Next
                    Return times(best) - startTime
                End Function, useHours)
    End Sub

    ''' <summary>
    ''' Last time the depth stands above the threshold, as time since the point's arrival when asDelta,
    ''' else as simulation time.
    ''' </summary>
    Public Shared Sub ComputeRecessionGrid(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
                                           useHours As Boolean, asDelta As Boolean, ByRef values() As Single,
                                           Optional cache As CacheCollection = Nothing)
        Compute(res, mps, terrain, depthThreshold, Double.NegativeInfinity, cache, values,
                Function(times, depths, first)
                    If first < 0 Then Return Double.NaN
                    Dim last = first
                    For t = first + 1 To depths.Length - 1
                        If depths(t) > depthThreshold Then last = t
                    Next
                    Return times(last) - If(asDelta, times(first), 0.0)
                End Function, useHours)
    End Sub

    ''' <summary>
    ''' Total time after startTime during which the depth stands above the threshold: each wet output
    ''' counts until the next output.
    ''' </summary>
    Public Shared Sub ComputeDurationGrid(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
                                          useHours As Boolean, startTime As Double, ByRef values() As Single,
                                          Optional cache As CacheCollection = Nothing)
        Compute(res, mps, terrain, depthThreshold, startTime, cache, values,
                Function(times, depths, first)
                    If first < 0 Then Return Double.NaN
                    Dim total As Double = 0
                    For t = first To depths.Length - 2
                        If depths(t) > depthThreshold Then total += times(t + 1) - times(t)
                    Next
                    Return total
                End Function, useHours)
    End Sub

    ''' <summary>
    ''' Reads the depth series of every map point and writes value(times, depths, first wet index at or
    ''' after startTime, or -1) for each point; NaN leaves -9999.
    ''' </summary>
    Private Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
                               startTime As Double, cache As CacheCollection, ByRef values() As Single,
                               value As Func(Of Double(), Single(), Integer, Double), useHours As Boolean)
        Utility.Buffers.ArraySetAllVB(values, -9999.0F, mps.InputCount)
        If mps.InputCount <= 0 Then Return
        If Single.IsNaN(depthThreshold) Then depthThreshold = 0
        Dim depths()() As Single = Nothing
        DepthTimeSeries.Compute(res, mps, terrain, depths, cache)
        Dim times = res.ProfileSimulationTimes
        Dim scale = If(useHours, 24.0, 1.0)
        Dim output = values
        Dim thr = depthThreshold
        Utility.Parallel.SmartFor(output.Length,
            Sub(start, finish)
                For i = start To finish
                    Dim d = depths(i)
                    Dim first = -1
                    For t = 0 To Math.Min(d.Length, times.Length) - 1
                        If times(t) >= startTime AndAlso d(t) <> -9999.0F AndAlso d(t) > thr Then
                            first = t
                            Exit For
                        End If
                    Next
                    Dim v = value(times, d, first)
                    If Not Double.IsNaN(v) Then output(i) = CSng(v * scale)
                Next
            End Sub, 4000)
    End Sub

End Class
End Namespace
