' Computes stream power at each map point as velocity times shear stress for one profile. Two
' helper renderers, made once in the constructor from the same results and cache, supply the two
' inputs. A point where either input is -9999 keeps -9999 in the output. The shared Compute builds
' a new renderer on every call, while the instance Compute lets a caller reuse one renderer and
' its output buffer.
Imports Utility
Imports RasMapperLib.Mapping
Imports Utility.Parallel
Imports Utility.Buffers
Imports Utility.BufferConversion
Imports H5Assist
Imports H5Assist.Caching.VB
Imports Geospatial.Core
Imports RasMapperLib.Mesh

Namespace Render
Public Class StreamPowerRenderer

    Inherits Renderer

    ''' <summary>
    ''' Both helper renderers are created once and reused by every Compute call on this instance.
    ''' </summary>
    Private _velR As VelocityRenderer
    Private _shearR As ShearRenderer

    ''' <summary>
    ''' Compute the stream power at each profile map point.
    ''' </summary>
    ''' <param name="outStreamPower">The stream power will be returned here.</param>
    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Integer,
                                                       ByVal mps As RASGeometryMapPoints,
                                                       ByVal terrain() As Single,
                                                       ByRef outStreamPower() As Single,
                                                       Optional ByVal cache As CacheCollection = Nothing
                              )

        ' A new renderer, with its two helpers, is built on each call; repeated work should go
        ' through an instance instead.
        Dim renderer As New StreamPowerRenderer(res, cache)

        renderer.Compute(profile, mps, terrain, outStreamPower)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)
        _velR = New VelocityRenderer(res, cache)
        _shearR = New ShearRenderer(res, cache)
    End Sub

    ''' <summary>
    ''' Compute function which allows an existing buffer to be re-used.  This also eliminates some allocations
    ''' </summary>
    Public Sub Compute(ByVal profile As Integer,
                       ByVal mps As RASGeometryMapPoints,
                       ByVal terrain() As Single,
                       ByRef outStreamPower() As Single)

        ' Presets -9999 over mps.InputCount entries, so any point skipped below is left as
        ' no-data.
        ArraySetAllVB(outStreamPower, -9999, mps.InputCount)

        Dim vel() As Single = Nothing
        Dim tau() As Single = Nothing
        _velR.Compute(profile, mps, terrain, Nothing, Nothing, vel, Nothing)
        _shearR.Compute(profile, mps, terrain, tau)

        ' This local copy is needed because the lambda cannot use the ByRef parameter.
        Dim streamPower() As Single = outStreamPower
        SmartFor(vel.Count, Sub(start, finish)
                                For i = start To finish
                                    ' For example, a velocity of 2.0 and a shear of 1.5 give 3.0;
                                    ' if either one is -9999, the preset stays.
                                    If vel(i) <> -9999 AndAlso tau(i) <> -9999 Then
                                        streamPower(i) = vel(i) * tau(i)
                                    End If
                                Next
                            End Sub, 4000)
    End Sub

End Class
End Namespace
