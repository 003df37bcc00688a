Imports RasMapperLib
Imports Xunit

Namespace Geometry

    Public Class ProfileTests

        <Fact>
        Public Sub HighestElevInSubsectionCountsEndPointsInRange()
            Dim p As New Profile("ft", "ft", "0,5 10,1 20,3")
            Assert.Equal(5.0F, p.GetHighestElevInSubsection(-5, 15))
            Assert.Equal(3.0F, p.GetHighestElevInSubsection(15, 25))
        End Sub

        <Fact>
        Public Sub LowestElevInSubsectionCountsEndPointsInRange()
            Dim p As New Profile("ft", "ft", "0,1 10,5 20,3")
            Assert.Equal(1.0F, p.GetLowestElevInSubsection(-5, 15))
            Assert.Equal(3.0F, p.GetLowestElevInSubsection(15, 25))
        End Sub

    End Class

End Namespace
