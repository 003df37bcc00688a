Imports RasMapperLib
Imports Xunit

Namespace Geometry

    Public Class ProfileTests

        <Fact>
        Public Sub HighestElevInSubsectionCountsEndPointsInRange()
            ' The range may run past the profile's ends, and only stations inside it count: 0 and
            ' 10 give 5, while 20 alone gives 3.
            Dim p As New Profile("ft", "ft", "0,5 10,1 20,3")
            Assert.Equal(5.0F, p.GetHighestElevInSubsection(-5, 15))
            Assert.Equal(3.0F, p.GetHighestElevInSubsection(15, 25))
        End Sub

        <Fact>
        Public Sub LowestElevInSubsectionCountsEndPointsInRange()
            ' The same rule applies to the lowest value: stations 0 and 10 give 1, and 20 alone
            ' gives 3.
            Dim p As New Profile("ft", "ft", "0,1 10,5 20,3")
            Assert.Equal(1.0F, p.GetLowestElevInSubsection(-5, 15))
            Assert.Equal(3.0F, p.GetLowestElevInSubsection(15, 25))
        End Sub

        <Fact>
        Public Sub MergeAddStepsUpFromTheUnsummedElevationBeforeTheFirstAddedStation()
            ' The step point lies just left of the other profile's first station, on this profile.
            Dim p As New Profile("ft", "ft", "0,10 10,20")
            Dim summed = p.MergeAdd(New Profile("ft", "ft", "5,1 8,1"))
            Assert.Equal(4.99F, summed(1).X, 3)
            Assert.Equal(14.99F, summed(1).Y, 3)
            ' With the added profile starting at 0.004, the step point falls at 0.002 instead,
            ' giving 10.002.
            summed = p.MergeAdd(New Profile("ft", "ft", "0.004,1 8,1"))
            Assert.Equal(0.002F, summed(1).X, 4)
            Assert.Equal(10.002F, summed(1).Y, 3)
        End Sub

        <Fact>
        Public Sub InjectPointsBetweenStationsKeepsPointsPastAnInteriorEndStation()
            ' Stations 100 to 500 give a length of 400, which here is an interior station.
            Dim p As New Profile("ft", "ft", "100,0 200,0 300,0 400,0 500,0")
            ' Points are placed 0.4 outside each end, at 249.6 and 400.4; the interior 300 is
            ' removed, while 100, 200, 400 and 500 stay.
            p.InjectPointsBetweenStations(250, 400, True)
            Assert.Equal({100.0F, 200.0F, 249.6F, 400.0F, 400.4F, 500.0F}, p.Select(Function(pt) pt.X).ToArray())
        End Sub

    End Class

End Namespace
