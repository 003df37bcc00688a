Namespace Mesh
    ''' <summary>
    ''' Face measures that need the mesh (kept apart from MeshElements until MeshFV2D compiles).
    ''' </summary>
    Partial Public Class Face

        ''' <summary>
        ''' Length of the face between its two facepoints.
        ''' </summary>
        Public Function GetLength(mesh As MeshFV2D) As Double
            Return mesh.FacePoints(fpA).Point.DistanceTo(mesh.FacePoints(fpB).Point)
        End Function

        ''' <summary>
        ''' Distance across the face: between the centres of the two cells it parts.
        ''' </summary>
        Public Function GetWidth(mesh As MeshFV2D) As Double
            Return mesh.Cell(cellA).Point.DistanceTo(mesh.Cell(cellB).Point)
        End Function

        ''' <summary>
        ''' Midpoint of the face between its two facepoints.
        ''' </summary>
        Public Function GetCenter(mesh As MeshFV2D) As PointM
            Dim a = mesh.FacePoints(fpA).Point
            Dim b = mesh.FacePoints(fpB).Point
            Return New PointM((a.X + b.X) / 2, (a.Y + b.Y) / 2)
        End Function
    End Class
End Namespace
