Imports H5Assist.Identifiers
Imports RasMapperLib.Structures
Imports Xunit

Namespace Structures

    ''' <summary>
    ''' These tests read and write the pier rows of a "Pier Attributes" compound dataset, grouped by
    ''' their "Structure ID" field, and compare structure identifiers.
    ''' </summary>
    Public Class StructureRowDataTests

        <Fact>
        Public Sub PierRowsGroupByStructureAndFollowTheirStructureWhenWrittenBack()
            Const group = "Geometry/Structures"
            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), $"piers_{Guid.NewGuid():N}.hdf")
            Try
                Using hw As New H5Assist.VB.H5Writer(file)
                    hw.CreateGroup(group)
                    Dim def As New CompoundTypeDefinition
                    def.AddField(Of Integer)("Structure ID")
                    def.AddField(Of Single)("Width")
                    hw.Create1DCompoundDataset(group & "/Pier Attributes", 10, def)
                    ' Structure 0's two rows are split by a row for structure 2, so grouping must
                    ' gather rows that are not next to each other and keep them in file order.
                    hw.AddCompoundElement(group & "/Pier Attributes", 0, 1.5F)
                    hw.AddCompoundElement(group & "/Pier Attributes", 2, 3.0F)
                    hw.AddCompoundElement(group & "/Pier Attributes", 0, 2.5F)
                End Using

                Dim piers As Dictionary(Of Integer, List(Of PierData))
                Using hr As New H5Assist.VB.H5Reader(file)
                    piers = PierData.ReadCollection(hr, group)
                    ' No bridge coefficient dataset was written, so its reader gives an empty
                    ' collection rather than failing.
                    Assert.Empty(BridgeCoefficientData.ReadCollection(hr, group))
                End Using
                ' The keys are sorted first, because Dictionary does not promise any enumeration
                ' order.
                Assert.Equal({0, 2}, piers.Keys.OrderBy(Function(k) k).ToArray())
                ' Values(1) is Width because Width was the second field added to the definition,
                ' after "Structure ID".
                Assert.Equal({1.5F, 2.5F}, piers(0).Select(Function(p) CSng(p.Values(1))).ToArray())

                ' Structure 0 was deleted: its piers are gone and structure 2 is now structure 1.
                Using hw As New H5Assist.VB.H5Writer(file)
                    ' The written Structure ID comes from the position in this list, not from the
                    ' value that was read. The Nothing at index 0 writes no rows, and the piers
                    ' read under key 2 are stored under 1.
                    PierData.WriteCollection(hw, group, {Nothing, piers(2)})
                End Using
                Using hr As New H5Assist.VB.H5Reader(file)
                    Dim back = PierData.ReadCollection(hr, group)
                    ' Exactly one group proves that the dataset was replaced rather than appended
                    ' to.
                    Dim only = Assert.Single(back)
                    Assert.Equal(1, only.Key)
                    Assert.Equal(3.0F, CSng(Assert.Single(only.Value).Values(1)))
                End Using
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub ConnectionIdentifierDoesNotEqualRiverIdentifier()
            ' A connection identifier, built from one name, must never equal a river, reach and
            ' station identifier, while a leading space in the station must not break equality.
            Dim connection = RasMapperLib.StructureIdentifier.NewConnectionID("Levee 1")
            Dim river As New RasMapperLib.StructureIdentifier("River", "Reach", "5.0")
            Assert.False(connection.Equals(river))
            Assert.True(New RasMapperLib.StructureIdentifier("River", "Reach", " 5.0").Equals(river))
        End Sub

    End Class

End Namespace
