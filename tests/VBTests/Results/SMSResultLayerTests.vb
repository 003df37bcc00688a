Imports RasMapperLib
Imports VBTests.Commands
Imports Xunit

Namespace Results

    ''' <summary>
    ''' A plan's results saved onto an SMS mesh: the fort63.h5 file and its fort.63 text.
    ''' </summary>
    Public Class SMSResultLayerTests

        <Fact>
        Public Sub RunWithOneOutputTimeGivesTheWaterSurfaceTextFile()
            Dim dir = IO.Directory.CreateTempSubdirectory("vbsms").FullName
            Try
                Dim p = MakePlan(dir, MakeGeometry(dir))
                ' The plan keeps only its first output time.
                Const ts = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series"
                Using hw As New H5Assist.VB.H5Writer(p)
                    hw.Delete(ts & "/Time Date Stamp")
                    hw.Delete(ts & "/Time")
                    hw.WriteArray(ts & "/Time Date Stamp", {"01JAN2020 00:00:00"})
                    hw.WriteArray(ts & "/Time", {0.0})
                End Using
                ' One triangle inside Area1.
                Dim grd = IO.Path.Combine(dir, "mesh.grd")
                IO.File.WriteAllLines(grd, {"Mesh", "1 3", "1 5 5 0", "2 25 5 0", "3 5 25 0", "1 3 1 2 3"})
                Dim mesh As New SMSFeatureLayer("mesh", grd)
                SMSResultLayer.CreateWaterSurfaceLayer(mesh, New RASResults(p), 0, Guid.NewGuid().ToString())
                ' The counts line (one step, three nodes, no increment), then the step at 0 s with one line per node.
                Dim fort63 = IO.File.ReadAllLines(IO.Path.Combine(dir, "fort.63"))
                Assert.Equal(6, fort63.Length)
                Assert.Equal({"1", "3", "1800", "0", "1"}, fort63(1).Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries))
                Assert.Equal({"0", "0"}, fort63(2).Split(vbTab(0), StringSplitOptions.RemoveEmptyEntries))
            Finally
                IO.Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
