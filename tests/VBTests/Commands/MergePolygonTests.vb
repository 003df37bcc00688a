Imports System.IO
Imports RasMapperLib.Scripting
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' MergePolygon run from a command file the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class MergePolygonTests

        <Fact>
        Public Sub TwoOverlappingSquaresMergeIntoOneRing()
            Dim dir = Path.Combine(Path.GetTempPath(), $"mp_{Guid.NewGuid():N}")
            Directory.CreateDirectory(dir)
            Try
                Dim xy = Path.Combine(dir, "rings.xy")
                Using bw As New BinaryWriter(File.Create(xy))
                    ' Two 10 by 10 squares, the second shifted by 5 in x and y, so they overlap in
                    ' the square from 5 to 10.
                    For Each ring In {New Long() {0, 0, 10, 0, 10, 10, 0, 10}, New Long() {5, 5, 15, 5, 15, 15, 5, 15}}
                        ' Each ring is written as an Int32 vertex count followed by Int64 x, y
                        ' pairs, with no closing point; the integer division gives 8 \ 2 = 4.
                        bw.Write(ring.Length \ 2)
                        For Each v In ring
                            bw.Write(v)
                        Next
                    Next
                End Using
                Dim cmdFile = Path.Combine(dir, "cmd.xml")
                Call New MergePolygonCommand(xy).XMLSave().Save(cmdFile)

                ' The ArgCommandFile prefix hands over the command file path as RasProcess does,
                ' with no progress reporter.
                Command.ParseExecute({Command.ArgCommandFile & cmdFile})

                Dim pts As New List(Of (Long, Long))
                ' The result is read from the input path plus ".out", in the same layout.
                Using br As New BinaryReader(File.OpenRead(xy & ".out"))
                    Dim n = br.ReadInt32()
                    For i = 1 To n
                        pts.Add((br.ReadInt64(), br.ReadInt64()))
                    Next
                    ' Ending exactly at the stream's end proves that only one ring was written.
                    Assert.Equal(br.BaseStream.Length, br.BaseStream.Position)
                End Using
                ' Sorting removes any dependence on start vertex or winding; the outline has six
                ' square corners plus (5, 10) and (10, 5), where the edges cross.
                pts.Sort()
                Assert.Equal({(0L, 0L), (0L, 10L), (5L, 10L), (5L, 15L), (10L, 0L), (10L, 5L), (15L, 5L), (15L, 15L)}, pts)
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
