' Builds a meshed geometry, a finished plan and a rasmap in a temporary folder. It then makes a
' second plan told to start from the first plan's water surface at an earlier output, runs
' CompleteEventConditions on it, and checks the initial water surface it writes. A second run on a
' file that does not exist must report that and write nothing.
Imports System.IO
Imports System.Text
Imports RasMapperLib.Scripting
Imports Utility.Progress
Imports Xunit

Namespace Commands

    ''' <summary>
    ''' CompleteEventConditions run from the command line the way RasProcess hands it to Command.ParseExecute.
    ''' </summary>
    Public Class CompleteEventConditionsTests

        <Fact>
        Public Sub StartsFromThePriorPlansWaterSurfaceAndRefusesAMissingPlan()
            ' The Finally deletes the folder even when an assert fails, so runs do not leave files
            ' behind.
            Dim dir = Directory.CreateTempSubdirectory("vbcec").FullName
            Try
                Dim g = MakeGeometry(dir)
                MakePlan(dir, g)
                MakeRasMap(dir)
                ' A plan not yet run, to start from the second output of g.p01.hdf (water at 101.5 m).
                Const ic = "Event Conditions/Unsteady/Initial Conditions"
                Dim p2 = Path.Combine(dir, "g.p02.hdf")
                ' The new plan starts as a copy of the geometry file so that it carries Area1's
                ' mesh. Only its plan identity and initial-condition settings are added afterward.
                File.Copy(g, p2)
                Using hw As New H5Assist.VB.H5Writer(p2)
                    hw.CreateGroup("Plan Data/Plan Information")
                    hw.WriteAttribute(Of String)("Plan Data/Plan Information", "Plan ShortID", "p02")
                    hw.CreateGroup(ic)
                    hw.WriteAttribute(Of String)(ic, "Startup Mode", "Prior WS")
                    hw.WriteAttribute(Of String)(ic, "Prior WS Filename", "g.p01.hdf")
                    ' The profile must match one of the Time Date Stamp values MakePlan wrote.
                    ' This one is the second of three, where every cell holds 100.5 + 1 = 101.5.
                    hw.WriteAttribute(Of String)(ic, "Prior WS Profile", "01JAN2020 01:00:00")
                End Using
                Dim sb As New StringBuilder
                ' BuildString sends the progress messages into sb, which the later asserts search.
                Command.ParseExecute({"CompleteEventConditions", "ResultFilename=" & p2}, ProgressReporter.BuildString(sb))
                Using hr As New H5Assist.VB.H5Reader(p2)
                    Assert.Equal("True", hr.ReadAttributeScalar(Of String)("Event Conditions", "Completed Successfully"))
                    Dim ws As Single() = Nothing
                    hr.ReadDataset(ic & "/2D Flow Areas/Area1/Water Surface", ws)
                    ' Only the first 16 values are Area1's cells, and each must take the prior
                    ' plan's water surface at that output.
                    Assert.All(ws.Take(16), Sub(z) Assert.Equal(101.5F, z))
                End Using

                ' Clearing sb means the asserts below see only the failing run's messages.
                sb.Clear()
                Command.ParseExecute({"CompleteEventConditions", "ResultFilename=" & Path.Combine(dir, "none.hdf")}, ProgressReporter.BuildString(sb))
                Assert.Contains("Result Filename does not exist", sb.ToString())
                ' The missing file must stop the command before it starts writing event
                ' conditions.
                Assert.DoesNotContain("Writing Event Conditions", sb.ToString())
            Finally
                Directory.Delete(dir, True)
            End Try
        End Sub

    End Class

End Namespace
