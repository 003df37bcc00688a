Imports RasMapperLib
Imports Xunit

Namespace Geometry

    Public Class PointMTests

        <Fact>
        Public Sub TryParseFillsMissingZAndMWithNaN()
            Dim pt As PointM = Nothing
            Assert.True(PointM.TryParse("1,2,,5", pt))
            Assert.Equal(1.0, pt.X)
            Assert.Equal(2.0, pt.Y)
            Assert.True(Double.IsNaN(pt.Z))
            Assert.Equal(5.0, pt.M)
            Assert.False(PointM.TryParse("1", pt))
        End Sub

    End Class

End Namespace
