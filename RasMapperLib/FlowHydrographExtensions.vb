' Turns an aggregated flow hydrograph, with one flow value per output timestep, into volumes. Each
' method reads the flow series and the timestep length for the same output block. The accumulation
' method integrates trapezoids itself. The other two build a time-versus-flow function at times 0,
' dt, 2dt… and let ComputeForShape hand each area shape to a callback, which classifies the shape
' by the sign of its center of mass.
Imports System.Runtime.CompilerServices
Imports Utility
Imports Utility.Extensions
Imports Geospatial.PairedData

Public Module FlowHydrographExtensions
    ''' <summary>
    ''' Computes the net volume inflow and net volume outflow as a function of time.
    ''' </summary>
    ''' <returns>An array of floats, or Nothing if no flow hydrograph is available.</returns>
    <Extension()>
    Public Function ReadAggregatedVolumeAccumulationHydrograph(lyr As IFlowHydrograph, fid As Integer, Optional outputBlockName As String = "") As Single()
        Dim flow() As Single = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        ' A null or empty series yields Nothing rather than an empty array.
        If IListExtensions.IsNullOrEmpty(flow) Then Return Nothing

        ' Entry i is the running volume up to timestep i, and entry 0 is zero.
        Dim volume(flow.Length - 1) As Single
        volume(0) = 0
        Dim secondsPerTimestep = lyr.GetOutputTimestepInSeconds(outputBlockName)
        For i = 1 To volume.Length - 1
            Dim val1 = flow(i - 1), val2 = flow(i)
            Dim lw As Single, hi As Single
            If val1 > val2 Then lw = val2 : hi = val1 Else lw = val1 : hi = val2
            ' This is the rectangle under the lower flow plus the triangle up to the higher one,
            ' which is the trapezoid area dt*(a+b)/2. For example, flows 10 and 20 with dt 60 give
            ' 600 + 300 = 900. Flows -10 and 10 give -600 + 600 = 0, so reversed flow subtracts.
            volume(i) = volume(i - 1) + CSng(lw * secondsPerTimestep + 0.5 * secondsPerTimestep * (hi - lw))
        Next

        Return volume
    End Function

    ''' <summary>
    ''' Computes the net volume inflow or net volume outflow as a function of time.
    ''' </summary>
    ''' <returns>An array of floats, or Nothing if no flow hydrograph is available.</returns>
    <Extension()>
    Public Function ReadAggregatedVolumePerTimestepHydrograph(lyr As IFlowHydrograph, fid As Integer, Optional outputBlockName As String = "") As Single()
        Dim flow() As Single = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        If IListExtensions.IsNullOrEmpty(flow) Then Return Nothing

        Dim volume(flow.Length - 1) As Single
        Dim secondsPerTimestep = lyr.GetOutputTimestepInSeconds(outputBlockName)

        Dim time(flow.Length - 1) As Single
        For i = 0 To time.Length - 1
            time(i) = i * secondsPerTimestep
        Next

        Dim fdp As New Geospatial.PairedData.FunctionalPairedDataF(time, flow)

        Dim cmputFunc = New System.Action(Of FunctionalPairedDataF.Shape)(
            Sub(shape)
                ' Each shape's area is added to the slot of the point that ends it, multiplied by
                ' the sign of its centroid's flow. A centroid exactly at zero therefore
                ' contributes nothing.
                volume(shape.NextPointIdx) += shape.Area * Math.Sign(shape.CenterOfMass.Y)
            End Sub)

        fdp.ComputeForShape(cmputFunc)

        Return volume
    End Function

    <Extension()>
    Public Sub ComputeNetInflowOutflow(lyr As IFlowHydrograph, fid As Integer, ByRef inflow As Double, ByRef outflow As Double, Optional outputBlockName As String = "")
        Dim flow() As Single = lyr.ReadAggregatedFlowHydrograph(fid, outputBlockName)
        ' On a missing hydrograph the method returns early, so inflow and outflow keep whatever
        ' values the caller passed in.
        If IListExtensions.IsNullOrEmpty(flow) Then Return
        Dim secondsPerTimestep = lyr.GetOutputTimestepInSeconds(outputBlockName)

        Dim time(flow.Length - 1) As Single
        For i = 0 To time.Length - 1
            time(i) = i * secondsPerTimestep
        Next

        Dim fdp As New Geospatial.PairedData.FunctionalPairedDataF(time, flow)
        ' The totals are kept in locals because a VB lambda cannot capture ByRef parameters. They
        ' are copied out after the pass.
        Dim tInflow As Double = 0, tOutflow As Double = 0
        Dim cmputFunc = New System.Action(Of FunctionalPairedDataF.Shape)(
            Sub(shape)
                ' A shape whose centroid is at zero flow is counted as outflow.
                If shape.CenterOfMass.Y > 0 Then
                    tInflow += shape.Area
                Else
                    tOutflow += shape.Area
                End If
            End Sub)

        fdp.ComputeForShape(cmputFunc)

        inflow = tInflow
        outflow = tOutflow
    End Sub

End Module
