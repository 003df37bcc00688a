Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' RemoveResults run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class RemoveResultsTests

        <Fact>
        Public Sub CopiesAllButResultsAndRebasesTerrain()
            Dim dir = Path.Combine(Path.GetTempPath(), $"rr_{Guid.NewGuid():N}")
            ' The destination sits one folder deeper, so a relative terrain name must be rewritten
            ' to still reach the file beside the source.
            Directory.CreateDirectory(Path.Combine(dir, "sub"))
            Try
                Dim src = Path.Combine(dir, "p.p01.hdf")
                Dim dst = Path.Combine(dir, "sub", "p.p01.hdf")
                ' The source holds a root attribute, a Geometry group with a relative terrain name
                ' and a small dataset, and a Results group that should be dropped.
                Using hw As New H5Assist.VB.H5Writer(src)
                    hw.WriteAttribute(Of String)("/", "File Type", "Plan")
                    hw.CreateGroup("Geometry")
                    hw.WriteAttribute(Of String)("Geometry", "Terrain Filename", "terrain.hdf")
                    hw.WriteArray("Geometry/Values", New Double() {1.5, 2.5})
                    hw.CreateGroup("Results")
                    hw.WriteArray("Results/Depth", New Double() {3.0})
                End Using

                Command.ParseExecute({"RemoveResults", "Source=" & src, "Destination=" & dst})

                Using hr As New H5Assist.VB.H5Reader(dst)
                    ' Only the Results group may be missing; the attribute and the Geometry data
                    ' below must arrive unchanged.
                    Assert.False(hr.ExistsAsGroup("Results"))
                    Assert.Equal("Plan", hr.ReadAttributeScalar(Of String)("/", "File Type"))
                    Dim values As Double() = Nothing
                    hr.ReadDataset("Geometry/Values", values)
                    Assert.Equal({1.5, 2.5}, values)
                    Dim terrain = hr.ReadAttributeScalar(Of String)("Geometry", "Terrain Filename")
                    ' The stored name is resolved from the destination folder, so either a
                    ' relative form such as ..\terrain.hdf or an absolute path passes.
                    Assert.Equal(Path.Combine(dir, "terrain.hdf"), Path.GetFullPath(Path.Combine(dir, "sub", terrain)))
                End Using
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

        <Fact>
        Public Sub MissingSourceIsReportedAndNothingWritten()
            ' The source is never created, and the GUID name makes sure no such file exists.
            Dim src = Path.Combine(Path.GetTempPath(), $"rr_{Guid.NewGuid():N}.hdf")
            Dim dst = Path.ChangeExtension(src, ".copy.hdf")
            Dim sb As New StringBuilder
            ' The failure is reported as text through the progress reporter rather than thrown, so
            ' the test reads sb instead of expecting an exception.
            Command.ParseExecute({"RemoveResults", "Source=" & src, "Destination=" & dst}, ProgressReporter.BuildString(sb))
            Assert.Contains("Error executing: RemoveResults", sb.ToString())
            ' A missing source must leave no destination file behind.
            Assert.False(File.Exists(dst))
        End Sub

    End Class

End Namespace
