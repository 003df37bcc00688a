Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Geometry

    ''' <summary>
    ''' Ineffective flow areas laid onto a cross section of a geometry that CreateGeometry has just made.
    ''' </summary>
    Public Class CrossSectionIntersectionTests

        <Fact>
        Public Sub TwoAreasOnOneCrossSectionGiveOneBlockEach()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbxsi").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                SharedData.RasMapper = Nothing
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                ' A 100 m cross section along y = 0, crossed by one area over 10-20 m and one over 60-80 m.
                geom.XS.AddFeature(New Polyline(New PointMs({New PointM(0, 0), New PointM(100, 0)})))
                For Each span In {(10, 20), (60, 80)}
                    geom.IneffectiveFlowAreas.AddFeature(New Polygon(New PointMs({New PointM(span.Item1, -5), New PointM(span.Item2, -5),
                        New PointM(span.Item2, 5), New PointM(span.Item1, 5), New PointM(span.Item1, -5)})))
                Next
                geom.ComputeAllIneffectiveAreas(True)
                Dim blocks = geom.XS.GetIneffectives(0).OrderBy(Function(b) b.LeftStation).ToList()
                Assert.Equal(2, blocks.Count)
                Assert.Equal(10.0F, blocks(0).LeftStation, 0.01F)
                Assert.Equal(80.0F, blocks(1).RightStation, 0.01F)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub FlowDistributionDepthTimesVelocityUsesTheSubsectionsHydraulicDepth()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbxsi").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                SharedData.RasMapper = Nothing
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                ' A 20 m wide rectangular channel, one subsection from 0 to 20 m, tabled at water surfaces of 1 and 2 m.
                geom.XS.AddFeature(New Polyline(New PointMs({New PointM(0, 0), New PointM(20, 0)})))
                geom.XS.SetProfile(0, New Profile("m", "m", "0,5 0,0 20,0 20,5"))
                Dim p = IO.Path.Combine(dir, "g.p01.hdf")
                Const fd = "Geometry/Cross Sections/Flow Distribution/"
                Using hw As New H5Assist.VB.H5Writer(p)
                    hw.WriteArray(fd & "Info", New Integer(,) {{0, 2, 1}})
                    hw.WriteArray(fd & "Stations", New Single(,) {{0, 20}})
                    hw.WriteArray(fd & "Water Surface", {1.0F, 2.0F})
                    hw.WriteArray(fd & "Flow Normalized Velocity Factor", New Single(,) {{0.05F}, {0.025F}})
                    hw.WriteArray(fd & "Flow Normalized Shear Factor", New Single(,) {{0}, {0}})
                End Using
                Dim res As New RASResults() With {.SourceFilename = p, .Geometry = geom}
                Dim fdd As New Render.FlowDistributionData(res)
                ' 40 m3/s at 2 m: 1 m/s over a hydraulic depth of 40 m2 / 20 m = 2 m.
                Assert.Equal(2.0F, fdd.DepthTimesVelocity(0, fdd.ComputeWSInterpData(0, 2), 10, 40), 0.001F)
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
