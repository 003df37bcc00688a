' Fixes the depth-and-velocity method to depth times velocity. The shared Compute builds a one-off
' renderer and fills the caller's array with one value per map point. Points where depth or
' velocity is null stay NullValue.
Namespace Render
Public Class DVRenderer
    Inherits DepthAndVelocityRenderer

    Public Overloads Shared Sub Compute(res As RASResults,
                                  profile As Integer,
                                  mps As RASGeometryMapPoints,
                                  terrain() As Single,
                                  ByRef outDepthTimesVelocity() As Single,
                                  Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)

        Dim dr As New DVRenderer(res, cache)
        dr.Compute(profile, mps, terrain, outDepthTimesVelocity)
    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        ' Only the method choice differs from DVSqRenderer; the base constructor does all setup.
        MyBase.New(res, cache, DepthVelocityMethod.DepthTimesVelocity)
    End Sub

End Class
End Namespace
