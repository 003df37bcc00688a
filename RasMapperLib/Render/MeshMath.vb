' Holds one mesh's cells, faces and facepoints. The constructor passes itself to the mesh's
' LoadTo, and each Set method replaces the stored collection with the given reference.
Imports RasMapperLib.Render
Imports RasMapperLib.Mesh

Namespace Render

    ''' <summary>
    ''' Contains the al-gebra
    ''' 
    ''' </summary>
    Public Class MeshMath

        Private _mesh As MeshFV2D
        Private _facePoints As New List(Of FacePoint)
        Private _faces As New List(Of Face)

        Private _cells() As Cell
        Public Sub New(mesh As MeshFV2D)
            mesh.LoadTo(Me)
        End Sub

        Public Sub SetCells(c As Cell())
            _cells = c
        End Sub

        Public Sub SetFacepoints(fp As List(Of FacePoint))
            _facePoints = fp
        End Sub

        Public Sub SetFaces(f As List(Of Face))
            _faces = f
        End Sub

    End Class

End Namespace
