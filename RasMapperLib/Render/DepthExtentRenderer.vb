' Computes water depth per map point as water surface elevation minus terrain, using a
' WaterSurfaceRenderer built with a zero threshold. The shared Compute and the function overload
' both route to the ByRef Compute. That method resets the output to NullValue and writes depths in
' parallel chunks. Unless negative depths are allowed, points where water stands less than
' MinWSPlotTolerance above terrain stay null.
Namespace Render
Public Class DepthExtentRenderer
    'Do not make these arrays - we want to be easily change them
    'from concrete storage to streaming storage
    Private _wsr As WaterSurfaceRenderer

    ''' <summary>
    ''' Copied from RASResults when the instance is created and used as the minimum
    ''' water-above-terrain margin for a mapped depth.
    ''' </summary>
    Private MinWSPlotTolerance As Single = RASResults.MinWSPlotTolerance
    ''' <summary>
    ''' Uses caches.. requires a file only
    ''' </summary>
    Public Shared Sub Compute(res As RASResults,
                              profile As Integer,
                              mps As RASGeometryMapPoints,
                              terrain() As Single,
                              ByRef depths() As Single,
                              Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing,
                              Optional allowNegativeDepths As Boolean = False)
        Dim dr As New DepthExtentRenderer(res, cache)
        dr.Compute(profile, mps, terrain, depths, allowNegativeDepths)
    End Sub


    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        ' The zero passed here is the threshold that DepthRenderer otherwise takes from its
        ' caller.
        _wsr = New WaterSurfaceRenderer(res, cache, 0)
    End Sub

    Public Function Compute(profile As Integer,
                            mps As RASGeometryMapPoints,
                            terrain() As Single,
                            Optional allowNegativeDepths As Boolean = False) As Single()

        ' Starts as Nothing so the ByRef Compute allocates or sizes the array.
        Dim depths() As Single = Nothing
        Compute(profile, mps, terrain, depths, allowNegativeDepths)
        Return depths
    End Function
    Public Sub Compute(profile As Integer,
                       mps As RASGeometryMapPoints,
                       terrain() As Single,
                       ByRef depths() As Single,
                       Optional allowNegativeDepths As Boolean = False)

        Dim wsEL() As Single = Nothing
        _wsr.Compute(profile, mps, wsEL, Nothing, Nothing)
        ' Resets depths to mps.InputCount entries of NullValue; only points that pass the checks
        ' below are overwritten.
        Call Utility.Buffers.ArraySetAllVB(depths, SharedData.NullValue, mps.InputCount)
        Dim depthValues = depths
        ' With negative depths allowed, water below the ground still maps; for example, ws 99.5
        ' over terrain 100 gives -0.5.
        If allowNegativeDepths Then
            Utility.Parallel.SmartFor(wsEL.Length,
                        Sub(start, finish)
                            For i = start To finish
                                Dim wsi = wsEL(i)
                                Dim ti = terrain(i)
                                If wsi <> NullValue AndAlso ti <> NullValue Then
                                    depthValues(i) = wsi - ti
                                End If
                            Next
                        End Sub)
        Else
            Utility.Parallel.SmartFor(wsEL.Length,
                        Sub(start, finish)
                            For i = start To finish
                                Dim wsi = wsEL(i)
                                Dim ti = terrain(i)
                                ' Keeps points with ws >= terrain + MinWSPlotTolerance; ws exactly
                                ' at terrain + tolerance is kept, because only a strict less-than
                                ' rejects a point.
                                If wsi <> NullValue AndAlso Not wsi < ti + MinWSPlotTolerance AndAlso ti <> NullValue Then
                                    depthValues(i) = wsi - ti
                                End If
                            Next
                        End Sub)
        End If
    End Sub

End Class
End Namespace
