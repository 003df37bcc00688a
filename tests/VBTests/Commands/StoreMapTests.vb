Imports System.IO
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' StoreMap run from a command file the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class StoreMapTests

        <Fact>
        Public Sub StoresTheDepthOfAnOutputTimeAndRefusesAnUnknownResult()
            ' CreateTempSubdirectory gives a new, uniquely named folder with this prefix for each
            ' run.
            Dim dir = Directory.CreateTempSubdirectory("vbsm").FullName
            Try
                Dim p = MakePlan(dir, MakeGeometry(dir))
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                ' The output base path has no extension; the command writes depth.dem.tif and
                ' depth.vrt beside it, and both are checked below.
                StoreMapCommand.Depth(p, "01JAN2020 02:00:00", Path.Combine(dir, "depth")).XMLSave().Save(cmdFile)
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})
                ' Water at 102.5 m over ground at 100 m + 0.1 x: 1.95 m deep at x = 5.5, dry from x = 25.
                Dim tif = Path.Combine(dir, "depth.dem.tif")
                Assert.True(File.Exists(Path.Combine(dir, "depth.vrt")))
                ' At x = 5.5 the ground is 100 + 0.55, so the depth is 102.5 - 100.55 = 1.95; at x
                ' = 20.5 it is 102.5 - 102.05 = 0.45; at x = 30.5 the ground of 103.05 is above
                ' the water, giving the -9999 no-data value.
                Assert.Equal(1.95F, TiffValue(tif, 5.5, 5.5), 0.001F)
                Assert.Equal(0.45F, TiffValue(tif, 20.5, 30.5), 0.001F)
                Assert.Equal(-9999.0F, TiffValue(tif, 30.5, 30.5))

                ' The command file is overwritten with a plan path that does not exist; unlike a
                ' command-line error, this failure is thrown.
                StoreMapCommand.Depth(Path.Combine(dir, "none.hdf"), "01JAN2020 02:00:00").XMLSave().Save(cmdFile)
                ' Assert.Throws(Of Exception) requires the exact type Exception, not a subclass.
                Dim ex = Assert.Throws(Of Exception)(Sub() Command.ParseExecute({Command.ArgCommandFile & cmdFile}))
                Assert.Contains("Result could not be identified", ex.Message)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub StoresTheEnergyDepthAndEnergyElevationOfAnOutputTime()
            Dim dir = Directory.CreateTempSubdirectory("vbsm").FullName
            Try
                Dim p = MakePlan(dir, MakeGeometry(dir))
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                ' The expected value is built from SharedData.Gravity, so it follows whatever
                ' gravity constant the library holds.
                StoreMapCommand.ProfileMap(p, RasMapperLib.Mapping.MapTypes.EnergyDepth, "01JAN2020 02:00:00", Path.Combine(dir, "energy")).XMLSave().Save(cmdFile)
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})
                ' 1.95 m deep at 1 m/s: the velocity head 1 / (2 g) is added to the depth, and to the water surface of 102.5 m.
                Assert.Equal(1.95F + 1 / (2 * RasMapperLib.SharedData.Gravity), TiffValue(Path.Combine(dir, "energy.dem.tif"), 5.5, 5.5), 0.001F)
                ' Energy elevation adds the same velocity head to the water surface rather than to
                ' the depth.
                StoreMapCommand.ProfileMap(p, RasMapperLib.Mapping.MapTypes.EnergyElevation, "01JAN2020 02:00:00", Path.Combine(dir, "energyel")).XMLSave().Save(cmdFile)
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})
                Assert.Equal(102.5F + 1 / (2 * RasMapperLib.SharedData.Gravity), TiffValue(Path.Combine(dir, "energyel.dem.tif"), 5.5, 5.5), 0.001F)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub ArrivalTimeRangeIsTheSpreadOfTheMonteCarloRunsArrivals()
            Dim dir = Directory.CreateTempSubdirectory("vbsm").FullName
            Try
                Dim p = MakePlan(dir, MakeGeometry(dir))
                ' Run 1 is the plan; run 2 stands 1 m higher, so water reaches every point one output (an hour) sooner.
                For Each run In {1, 2}
                    ' Each run gets its own numbered folder, run\1 or run\2, holding a copy of the
                    ' plan named run1.p01.hdf or run2.p01.hdf.
                    Dim rf = Path.Combine(dir, "run", run.ToString(), $"run{run}.p01.hdf")
                    Directory.CreateDirectory(Path.GetDirectoryName(rf))
                    File.Copy(p, rf)
                    If run = 2 Then
                        Const ws = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/Area1/Water Surface"
                        ' VB array bounds are inclusive, so this is 3 output times by 32 cells,
                        ' filled with 101.5, 102.5 and 103.5.
                        Dim higher(2, 31) As Single
                        For t = 0 To 2 : For c = 0 To 31 : higher(t, c) = 101.5F + t : Next : Next
                        Using hw As New H5Assist.VB.H5Writer(rf)
                            ' The existing dataset is deleted before the new one is written at the
                            ' same path.
                            hw.Delete(ws)
                            hw.WriteArray(ws, higher)
                        End Using
                    End If
                Next
                Dim res As New RasMapperLib.RASResults(p)
                Dim mps = res.Geometry.MapPixels(New RasMapperLib.PointMs({New RasMapperLib.PointM(5.5, 5.5), New RasMapperLib.PointM(15.5, 5.5)}))
                Dim deltas As Single() = Nothing
                ' The two thresholds are the ground heights at x = 5.5 and x = 15.5 (100 + 0.1 x).
                ' At 100.55, run 2 (101.5 at the first output) is wet one output before the plan,
                ' which reaches 101.5 an hour later; at 101.55 the same one-hour gap holds.
                RasMapperLib.Render.ArrivalTimeMC.ComputeArrivalTimeRange(res, mps, {100.55F, 101.55F}, 0, True, res.ProfileNames(0), deltas)
                ' Rounding to 3 decimals absorbs floating-point noise in the hour differences.
                Assert.Equal({1.0F, 1.0F}, deltas.Select(Function(d) CSng(Math.Round(d, 3))))
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
