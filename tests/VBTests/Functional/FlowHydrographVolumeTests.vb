Imports RasMapperLib
Imports Xunit

Namespace Functional

    Public Class FlowHydrographVolumeTests

        ''' <summary>
        ''' This stub supplies only a fixed aggregated flow of 10, 20, -10 and a 60 s step; the
        ''' volume and net-flow methods tested below come from the library and build on these
        ''' members.
        ''' </summary>
        Private Class Hydrograph
            Implements IFlowHydrograph
            Public Function ReadSegmentedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single(,) Implements IFlowHydrograph.ReadSegmentedFlowHydrograph
                Return Nothing
            End Function
            Public Function ReadAggregatedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single() Implements IFlowHydrograph.ReadAggregatedFlowHydrograph
                Return {10, 20, -10}
            End Function
            Public Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single Implements IFlowHydrograph.GetOutputTimestepInSeconds
                Return 60
            End Function
        End Class

        <Fact>
        Public Sub VolumesPerTimestepAndNetFlowsIntegrateFlowOverTime()
            Dim lyr As New Hydrograph
            ' 10 to 20 cfs over 60 s is 900; 20 to -10 crosses zero at 40 s: 400 in, 100 out.
            Assert.Equal(New Single() {0, 900, 300}, lyr.ReadAggregatedVolumePerTimestepHydrograph(0))
            ' The accumulation is the running sum of the per-step volumes: 0, 900, then 900 + 300.
            Assert.Equal(New Single() {0, 900, 1200}, lyr.ReadAggregatedVolumeAccumulationHydrograph(0))
            Dim inflow, outflow As Double
            ' Inflow is 900 + 400 = 1300, and outflow is the 100 from the negative part of the
            ' second step, so the two are kept apart rather than netted.
            lyr.ComputeNetInflowOutflow(0, inflow, outflow)
            Assert.Equal(1300, inflow, 3)
            Assert.Equal(100, outflow, 3)
        End Sub

    End Class

End Namespace
