Imports RasMapperLib
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Geometry

    ''' <summary>
    ''' Cross sections of a geometry that CreateGeometry has just made: ineffective flow areas laid onto
    ''' one, and the terrain drawn between two.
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
        Public Sub RecomputingOneAreaKeepsTheBlockOfAnAreaThatNewlyCrossesTheSection()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbxsi").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                SharedData.RasMapper = Nothing
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                ' The section holds the block of area 0 (10-20 m); area 1 (60-80 m) then crosses it too.
                geom.XS.AddFeature(New Polyline(New PointMs({New PointM(0, 0), New PointM(100, 0)})))
                Dim addArea = Sub(x1 As Double, x2 As Double) geom.IneffectiveFlowAreas.AddFeature(New Polygon(New PointMs({New PointM(x1, -5),
                    New PointM(x2, -5), New PointM(x2, 5), New PointM(x1, 5), New PointM(x1, -5)})))
                addArea(10, 20)
                geom.ComputeIneffectiveAreasUsingIAFID(0, True)
                addArea(60, 80)
                geom.ComputeIneffectiveAreasUsingIAFID(0, True)
                Dim blocks = geom.XS.GetIneffectives(0).OrderBy(Function(b) b.LeftStation).ToList()
                Assert.Equal(2, blocks.Count)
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

        <Fact>
        Public Sub TerrainNearTheUpstreamCrossSectionTakesMostlyItsHeight()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbxst").FullName
            Try
                Dim g = IO.Path.Combine(dir, "g.g01.hdf")
                SharedData.RasMapper = Nothing
                Command.ParseExecute({"CreateGeometry", "GeometryFilename=" & g, "Title=Demo", "UnitSystem=si"})
                Dim geom As New RASGeometry(g)
                ' A flat 110 m upstream section at y = 80 and a flat 100 m downstream one at y = 20,
                ' joined by one surface whose Z and M carry the x and y of each corner.
                For Each xs In {(80.0, 110.0F), (20.0, 100.0F)}
                    geom.XS.AddFeature(New Polyline(New PointMs({New PointM(100, xs.Item1), New PointM(0, xs.Item1)})))
                    Dim pf As New Profile()
                    pf.Add(0, xs.Item2)
                    pf.Add(100, xs.Item2)
                    geom.XS.SetProfile(geom.XS.FeatureCount - 1, pf)
                Next
                Dim tris(1) As TinHelpers.TriangleStruct
                tris(0).AssignPoints(0, 1, 2)
                tris(1).AssignPoints(0, 2, 3)
                geom.XSInterpolationSurface.AddFeature(New Tin(New PointMs({New PointM(0, 20, 0, 20), New PointM(100, 20, 100, 20),
                    New PointM(100, 80, 100, 80), New PointM(0, 80, 0, 80)}), tris))
                geom.XSInterpolationSurface.SetUpstreamXSID(0, 0)
                geom.XSInterpolationSurface.SetDownstreamXSID(0, 1)

                ' Cell centres at y = 74.5 lie 5.5 m from the upstream section and 54.5 m from the
                ' downstream one: 100 + 10 * 54.5 / 60.
                Dim cells As New RasterM(New PointM(40, 75), 1, 2, 1.0)
                Dim values(1) As Single
                geom.GenerateXSTerrain(cells, values, True, True)
                Assert.All(values, Sub(v) Assert.Equal(109.083F, v, 0.001F))
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
