' Converts water surface elevations from a WaterSurfaceRenderer into depths above terrain for each
' map point. Compute fills a caller-supplied array in one pass. GetComputer returns a function
' that overwrites the water-surface computer's output buffer in place, so buffers can be recycled
' through the callbacks. Compute1D applies the same subtraction to the 1D water surface. Unless
' negative depths are allowed, a point stays NullValue where either input is null or water is
' below terrain plus MinWSPlotTolerance.
Imports System.Runtime.CompilerServices

Namespace Render
Public Class DepthRenderer
    'Do not make these arrays - we want to be easily change them
    'from concrete storage to streaming storage
    Private _wsr As WaterSurfaceRenderer

    ''' <summary>
    ''' Copied from RASResults at construction; the minimum margin of water above terrain for a
    ''' depth to be mapped.
    ''' </summary>
    Private MinWSPlotTolerance As Single = RASResults.MinWSPlotTolerance

    Public Shared Sub Compute(res As RASResults,
                              profile As Integer,
                              mps As RASGeometryMapPoints,
                              terrain() As Single,
                              ByRef depths() As Single,
                              Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing,
                              Optional allowNegativeDepths As Boolean = False,
                              Optional wsDepthThreshold As Double = 0)
        ' wsDepthThreshold reaches only the WaterSurfaceRenderer; the depth loops never read it.
        Dim dr As New DepthRenderer(res, cache, wsDepthThreshold)
        dr.Compute(profile, mps, terrain, depths, allowNegativeDepths)
    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing,
                   Optional wsDepthThreshold As Double = 0)
        _wsr = New WaterSurfaceRenderer(res, cache, wsDepthThreshold)
    End Sub

    Public Shared Function GetComputer(res As RASResults,
                                   profile As Integer,
                                   cache As H5Assist.Caching.VB.CacheCollection,
                                   GetReusableBuffer As Func(Of Single()),
                                   ReturnReusableBuffer As Action(Of Single()),
                                   Optional AllowNegativeDepths As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())


        ' The shared factory takes no threshold, so it always uses the default of 0.
        Dim dr As New DepthRenderer(res, cache)
        Return dr.GetComputer(profile, GetReusableBuffer, ReturnReusableBuffer, AllowNegativeDepths)

    End Function

    Public Function GetComputer(profile As Integer,
                    GetReusableBuffer As Func(Of Single()),
                    ReturnReusableBuffer As Action(Of Single()),
                    Optional AllowNegativeDepths As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())

        ' AllowNegativeDepths also goes to the water-surface computer, so both stages use the same
        ' setting.
        Dim wsComputer = _wsr.GetComputer(profile, AllowNegativeDepths, GetReusableBuffer, ReturnReusableBuffer)

        If AllowNegativeDepths Then
            Return Function(mps As RASGeometryMapPoints, terrain() As Single) As Single()
                       ' The depths overwrite this water-surface buffer in place; the array
                       ' returned is the one wsComputer produced, not a new one.
                       Dim wsOut = wsComputer(mps, terrain)
                       Utility.Parallel.SmartFor(wsOut.Length,
                                Sub(start, fin)
                                    For i = start To fin
                                        Dim wsi = wsOut(i)
                                        Dim ti = terrain(i)
                                        ' Every slot is assigned because the buffer still holds
                                        ' elevations, so null results must be written explicitly;
                                        ' for example, ws 99.5 over terrain 100 gives -0.5.
                                        If wsi <> NullValue AndAlso ti <> NullValue Then
                                            wsOut(i) = wsi - ti
                                        Else
                                            wsOut(i) = NullValue
                                        End If
                                    Next
                                End Sub)

                       Return wsOut
                   End Function
        Else
            Return Function(mps As RASGeometryMapPoints, terrain() As Single) As Single()
                       Dim wsOut = wsComputer(mps, terrain)
                       Utility.Parallel.SmartFor(wsOut.Length,
                                Sub(start, fin)
                                    For i = start To fin
                                        Dim wsi = wsOut(i)
                                        Dim ti = terrain(i)
                                        If wsi <> NullValue Then
                                            ' For example, ws 100.2 over terrain 100 maps to 0.2
                                            ' only when the tolerance is at most 0.2; otherwise
                                            ' the elevation is replaced by NullValue.
                                            If wsi < ti + MinWSPlotTolerance OrElse ti = NullValue Then

                                                'Don't map depths when WS is at or below the terrain
                                                'Making this -9999 to avoid NaN
                                                wsOut(i) = NullValue
                                            Else
                                                wsOut(i) = wsi - ti
                                            End If
                                        End If
                                    Next
                                End Sub)
                       Return wsOut
                   End Function
        End If

    End Function

    Public Function Compute(profile As Integer,
                            mps As RASGeometryMapPoints,
                            terrain() As Single,
                            Optional allowNegativeDepths As Boolean = False) As Single()
        ' Starts as Nothing so the ByRef overload allocates or sizes the array.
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
        ' Resets depths to mps.InputCount entries of NullValue; the loops below only write points
        ' that pass their checks.
        Call Utility.Buffers.ArraySetAllVB(depths, SharedData.NullValue, mps.InputCount)
        Dim depthValues = depths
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
                                ' Keeps points with ws >= terrain + MinWSPlotTolerance, which
                                ' matches the rejection rule in GetComputer.
                                If wsi <> NullValue AndAlso Not wsi < ti + MinWSPlotTolerance AndAlso ti <> NullValue Then
                                    depthValues(i) = wsi - ti
                                End If
                            Next
                        End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Uses threshold 0 and offers no negative-depth option, so the tolerance rule always applies.
    ''' </summary>
    Public Shared Sub Compute1D(res As RASResults,
                                profile As Integer,
                                mps As RASGeometryMapPoints,
                           terrain() As Single,
                           ByRef depths() As Single,
                           Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)

        Dim dr As New DepthRenderer(res, cache, 0)
        dr.Compute1D(profile, mps, terrain, depths)
    End Sub

    Public Sub Compute1D(profile As Integer,
                       mps As RASGeometryMapPoints,
                       terrain() As Single,
                       ByRef depths() As Single)

        Dim wsEL() As Single = Nothing
        ' The argument order here is map points first, then profile, which differs from
        ' _wsr.Compute.
        _wsr.ComputeWaterSurface1D(mps, profile, wsEL)
        Call Utility.Buffers.ArraySetAllVB(depths, SharedData.NullValue, mps.InputCount)
        Dim depthValues = depths
        Utility.Parallel.SmartFor(wsEL.Length,
                    Sub(start, finish)
                        For i = start To finish
                            Dim wsi = wsEL(i)
                            Dim ti = terrain(i)
                            If wsi <> NullValue AndAlso Not wsi < ti + MinWSPlotTolerance AndAlso ti <> NullValue Then
                                depthValues(i) = wsi - ti
                            End If
                        Next
                    End Sub)

    End Sub

End Class
End Namespace
