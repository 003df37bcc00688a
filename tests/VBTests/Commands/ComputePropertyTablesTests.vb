' Builds a meshed geometry, saves a ComputePropertyTablesCommand to an XML command file, and runs
' it through Command.ArgCommandFile as a command file would be handed over. It then reads the cell
' tables the command wrote. It also checks that validation alone rejects a missing geometry. A
' second test shows that freshly computed tables count as current until a filter tolerance is
' changed.
Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' ComputePropertyTables run from a command file the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class ComputePropertyTablesTests

        <Fact>
        Public Sub WritesCellTablesFromTheTerrainAndRefusesAMissingGeometry()
            Dim dir = Directory.CreateTempSubdirectory("vbcpt").FullName
            Try
                Dim g = MakeGeometry(dir)
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                ' The command is saved to XML and run from that file, so the save and load of its
                ' arguments are exercised along with its execution.
                Call New ComputePropertyTablesCommand(g).XMLSave().Save(cmdFile)
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})
                ' The terrain rises 0.1 m a metre eastward from 100 m at x = 0: each column of four 10 m cells is 1 m higher.
                Using hr As New H5Assist.VB.H5Reader(g)
                    Dim zMin As Single() = Nothing, area As Single() = Nothing
                    hr.ReadDataset("Geometry/2D Flow Areas/Area1/Cells Minimum Elevation", zMin)
                    hr.ReadDataset("Geometry/2D Flow Areas/Area1/Cells Surface Area", area)
                    ' The 16 cells form four columns of four, and the elevations are sorted so the
                    ' check ignores cell order. Rounding absorbs small differences from the
                    ' terrain sampling.
                    Assert.Equal({100, 100, 100, 100, 101, 101, 101, 101, 102, 102, 102, 102, 103, 103, 103, 103}, zMin.Take(16).Select(Function(z) CInt(Math.Round(z))).OrderBy(Function(z) z))
                    ' Each cell is 10 m by 10 m, so its surface area is 100 m² within 0.01.
                    Assert.All(area.Take(16), Sub(a) Assert.Equal(100.0F, a, 0.01F))
                End Using

                Dim sb As New StringBuilder
                Call New ComputePropertyTablesCommand(Path.Combine(dir, "none.hdf")).XMLSave().Save(cmdFile)
                ' ValidateArguments returns False without running the command. Its message quotes
                ' the path in single quotes, unlike the double quotes seen from other commands.
                Assert.False(Command.XMLLoad(cmdFile).ValidateArguments(ProgressReporter.BuildString(sb)))
                Assert.Contains("none.hdf' does not exist", sb.ToString())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub TablesJustComputedAreCurrentUntilAToleranceChanges()
            Dim dir = Directory.CreateTempSubdirectory("vbcpt").FullName
            Try
                Dim g = MakeGeometry(dir)
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                Call New ComputePropertyTablesCommand(g).XMLSave().Save(cmdFile)
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})
                ' A new RASGeometry reads the tables and tolerances back from the file the command
                ' wrote.
                Dim flowAreas = New RasMapperLib.RASGeometry(g).D2FlowArea
                ' The tables were just built on the terrain as it is, with the tolerances that still hold.
                Assert.Equal(RasMapperLib.TablesStatus.Good, flowAreas.ContainsCurrentTables(0).Status)
                ' Raising the cell volume tolerance by 0.01 is enough to make the stored tables
                ' out of date. The status message must then name that tolerance.
                flowAreas.SetFilterTolCellVol(0, flowAreas.GetFilterTolCellVol(0) + 0.01F)
                Dim state = flowAreas.ContainsCurrentTables(0)
                Assert.Equal(RasMapperLib.TablesStatus.OutOfDate, state.Status)
                Assert.Contains(RasMapperLib.RASD2FlowArea.sCellVolumeTol & " changed", state.Message)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
