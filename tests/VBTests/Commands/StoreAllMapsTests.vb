Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' StoreAllMaps run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class StoreAllMapsTests

        <Fact>
        Public Sub StoresTheRasMapsMapsInThePlansOutputFolderAndRefusesAMissingRasMap()
            Dim dir = Directory.CreateTempSubdirectory("vbsam").FullName
            Try
                MakePlan(dir, MakeGeometry(dir))
                Dim rasmap = MakeRasMap(dir)
                Dim sb As New StringBuilder
                Command.ParseExecute({"StoreAllMaps", "RasMapFilename=" & rasmap}, ProgressReporter.BuildString(sb))
                Assert.Contains("2 Maps generated for 'g.p01.hdf'", sb.ToString())
                ' Water at 102.5 m over ground at 100 m + 0.1 x, flowing east at 1 m/s, in the folder named by the plan's short ID.
                Dim depth = Path.Combine(dir, "p01", "Depth (01JAN2020 02 00 00).dem.tif"), vel = Path.Combine(dir, "p01", "Velocity (01JAN2020 02 00 00).dem.tif")
                Assert.Equal(1.95F, TiffValue(depth, 5.5, 5.5), 0.001F)
                Assert.Equal(-9999.0F, TiffValue(depth, 30.5, 30.5))
                Assert.Equal(1.0F, TiffValue(vel, 5.5, 5.5), 0.001F)
                Assert.Equal(1.0F, TiffValue(vel, 24.5, 39.5), 0.001F)
                Assert.Equal(-9999.0F, TiffValue(vel, 30.5, 30.5))

                sb.Clear()
                Command.ParseExecute({"StoreAllMaps", "RasMapFilename=" & Path.Combine(dir, "none.rasmap")}, ProgressReporter.BuildString(sb))
                Assert.Contains("none.rasmap' does not exist", sb.ToString())
                Assert.Contains("Error executing: StoreAllMaps", sb.ToString())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
