' Fixes the depth-and-velocity method to depth times velocity squared. The shared Compute builds a
' one-off renderer and fills the caller's array with one value per map point. Points where either
' input is null stay NullValue.
Namespace Render
Public Class DVSqRenderer
    Inherits DepthAndVelocityRenderer

    Public Overloads Shared Sub Compute(res As RASResults,
                                  profile As Integer,
                                  mps As RASGeometryMapPoints,
                                  terrain() As Single,
                                  ByRef outDepthTimesVelocitySquared() As Single,
                                  Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)

        Dim dr As New DVSqRenderer(res, cache)
        dr.Compute(profile, mps, terrain, outDepthTimesVelocitySquared)
    End Sub

    Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
        ' For example, depth 2 and velocity 1.5 give 2 * 1.5 * 1.5 = 4.5.
        MyBase.New(res, cache, DepthVelocityMethod.DepthTimesVelocitySquared)
    End Sub

End Class
End Namespace
