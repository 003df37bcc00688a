Imports H5Assist.Caching.VB
Imports Utility.Buffers

Namespace Render
''' <summary>
''' Water surface at every map point for every output time: wses(point)(time), -9999 where a point is
''' dry or unmapped. Each time is rendered as the water surface profile of that index.
''' </summary>
Public Class WaterSurfaceTimeSeries
    Inherits WaterSurfaceRenderer

    Public Overloads Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, ByRef wses()() As Single,
                                        Optional cache As CacheCollection = Nothing, Optional clipTerrain As Single() = Nothing)
        Dim ts As New WaterSurfaceTimeSeries(res, cache)
        ts.Compute(mps, wses, clipTerrain)
    End Sub

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    Public Overloads Sub Compute(mps As RASGeometryMapPoints, ByRef wses()() As Single, Optional clipTerrain As Single() = Nothing)
        TimeSeriesInitialize(mps, -9999.0F, wses)
        If mps.InputCount <= 0 Then Return
        Dim tCount = wses(0).Length
        Dim ws As Single() = Nothing
        Dim output = wses
        For t = 0 To tCount - 1
            MyBase.Compute(t, mps, ws, clipTerrain)
            Dim profileValues = ws
            Dim tIdx = t
            Utility.Parallel.SmartFor(output.Length, Sub(start, finish)
                                                         For i = start To finish
                                                             output(i)(tIdx) = profileValues(i)
                                                         Next
                                                     End Sub, 4000)
        Next
    End Sub

    ''' <summary>
    ''' The water surface series of the given cells of one mesh, keyed by cell index.
    ''' </summary>
    Public Function Read2DCellTimeseries(meshIdx As Integer, cellIdxs As IEnumerable(Of Integer)) As Dictionary(Of Integer, Single())
        Dim datasets As List(Of String) = Nothing
        _names.Get2D(0, datasets, 0)
        Dim series As New Dictionary(Of Integer, Single())
        If datasets Is Nothing OrElse meshIdx >= datasets.Count OrElse String.IsNullOrEmpty(datasets(meshIdx)) Then Return series
        Dim colCache = _cache.GetColumnCache(Of Single)(_hdfFilename)
        For Each c In cellIdxs
            If Not series.ContainsKey(c) Then series(c) = colCache.EnsureGetColumn(datasets(meshIdx), c)
        Next
        Return series
    End Function

End Class
End Namespace
