' Holds a 2D mesh together with the extent where it is valid and a timestamp.
Partial Public Class PartialMesh
    Public Mesh As MeshFV2D
    Public Timestamp As Date
    Public ValidExtent As Extent

    Public Sub New(mesh As MeshFV2D, ext As Extent, time As Date)
        Me.Mesh = mesh
        ValidExtent = ext
        Timestamp = time
    End Sub
End Class
