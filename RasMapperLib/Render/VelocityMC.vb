Imports H5Assist.Caching.VB
Imports Utility.Buffers

Namespace Render
''' <summary>
''' Spread of the velocity magnitude of one profile across the Monte Carlo runs of a plan. A run
''' that leaves a point dry counts as still water there. Points wet in no run get -9999.
''' </summary>
Public Class VelocityMC
    Inherits MCRenderer

    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single,
                              ByRef values() As Single, Optional cache As CacheCollection = Nothing)
        Dim r As New VelocityMC(res, cache)
        r.ComputeVelocityRange(profile, mps, terrain, values)
    End Sub

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

    Public Sub ComputeVelocityRange(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef values() As Single)
        Dim n = mps.InputCount
        ArraySetAllVB(values, -9999.0F, n)
        If n <= 0 Then Return
        Dim maxV(n - 1), minV(n - 1) As Single
        ArraySetAllVB(maxV, Single.MinValue, n)
        ArraySetAllVB(minV, Single.MaxValue, n)
        Dim wetAny(n - 1) As Boolean

        For Each mc As MCRun In _mcRuns
            Dim vx(), vy(), vm() As Single
            VelocityRenderer.Compute(mc.Result, profile, mps, terrain, vx, vy, vm, New CacheCollection())
            For i = 0 To n - 1
                Dim v = vm(i)
                If v = -9999.0F Then
                    v = 0
                Else
                    v = Math.Abs(v)
                    wetAny(i) = True
                End If
                If v > maxV(i) Then maxV(i) = v
                If v < minV(i) Then minV(i) = v
            Next
        Next

        For i = 0 To n - 1
            If wetAny(i) Then values(i) = maxV(i) - minV(i)
        Next
    End Sub

End Class
End Namespace
