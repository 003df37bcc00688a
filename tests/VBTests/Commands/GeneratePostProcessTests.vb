' Runs GeneratePostProcess on the plan from MakePlan and reads the PostProcessing.hdf it writes
' into the p01 folder. It checks that the water-surface time series is copied and that the
' increasing-region values are written. A missing result file must produce both the missing-file
' and execution-error messages.
Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' GeneratePostProcess run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class GeneratePostProcessTests

        <Fact>
        Public Sub WritesTheTimeSeriesAndRisingRegionsAndRefusesAMissingResult()
            Dim dir = Directory.CreateTempSubdirectory("vbgpp").FullName
            Try
                ' MakePlan writes water surfaces of 100.5, 101.5 and 102.5 m at its three outputs
                ' for every cell.
                Dim p = MakePlan(dir, MakeGeometry(dir))
                Dim sb As New StringBuilder
                Command.ParseExecute({"GeneratePostProcess", "ResultFilename=" & p}, ProgressReporter.BuildString(sb))
                Const area = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas/Area1/"
                ' The output goes into a folder named by the plan's short ID, p01.
                Using hr As New H5Assist.VB.H5Reader(Path.Combine(dir, "p01", "PostProcessing.hdf"))
                    Dim ws As Single(,) = Nothing, rising As Integer() = Nothing
                    hr.ReadDataset(area & "Water Surface", ws)
                    ' Every cell holds the same series, so checking cell 7 is representative.
                    Assert.Equal({100.5F, 101.5F, 102.5F}, {ws(0, 7), ws(1, 7), ws(2, 7)})
                    ' Every cell rises from the first output (0) to the last (2).
                    hr.ReadDataset(area & "Water Surface Increasing Regions Values", rising)
                    ' The 64 values are 32 pairs of (0, 2), one pair for each of the 32
                    ' water-surface entries MakePlan wrote per output.
                    Assert.Equal(Enumerable.Range(0, 64).Select(Function(i) If(i Mod 2 = 0, 0, 2)), rising)
                End Using

                sb.Clear()
                Command.ParseExecute({"GeneratePostProcess", "ResultFilename=" & Path.Combine(dir, "none.hdf")}, ProgressReporter.BuildString(sb))
                Assert.Contains("none.hdf"" does not exist", sb.ToString())
                ' The missing file surfaces here as an execution error as well as the missing-file
                ' message.
                Assert.Contains("Error executing: GeneratePostProcess", sb.ToString())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
