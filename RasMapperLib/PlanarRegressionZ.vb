''' <summary>
''' Least-squares plane through (x, y, value) samples, solved for the value at a base point: Geospatial's
''' PlanarRegression taking the mesh's Point2Double locations.
''' </summary>
Public Class PlanarRegressionZ
    Inherits Geospatial.Vectors.PlanarRegression

    Public Sub New(basePt As Point2Double)
        MyBase.New(basePt.X, basePt.Y)
    End Sub

    Public Overloads Sub Add(pt As Point2Double, value As Double)
        MyBase.Add(pt.X, pt.Y, value)
    End Sub

End Class
