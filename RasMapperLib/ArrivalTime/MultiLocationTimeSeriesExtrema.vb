' Merges the extrema sequences of several locations into one series of time windows. Each segment
' between consecutive extrema in every location widens a per-step low/high value band and votes on
' a per-step slope. Runs of steps with a common slope then become windows carrying the band's
' overall low and high over that run.
Imports RasMapperLib.ArrivalTime

Namespace ArrivalTime
<System.Runtime.InteropServices.ComVisible(False)>
Public Class MultiLocationTimeSeriesExtrema
    Inherits List(Of TimeSeriesExtrema)

    Public Function Combine() As WindowSeries
        ' No locations gives Nothing, and a single location uses its own window conversion with no
        ' merging.
        If Me.Count = 0 Then Return Nothing
        If Me.Count = 1 Then Return Me.Item(0).ToWindowSeries
        Validate()
        ' The first location's last extremum time sets the array sizes, so every other location
        ' must end at or before that time.
        Dim mxStopTime As Integer = Me(0).Last.LocalExtrema.Time
        Dim w0(mxStopTime) As Single
        Dim w1(mxStopTime) As Single
        ' Slopes are kept per interval between steps, one fewer than the steps, while the value
        ' bands are kept per step so that a window's inclusive end step stays in range.
        Dim lastX(mxStopTime - 1) As Slope
        For i As Integer = 0 To mxStopTime
            w0(i) = Single.MaxValue
            w1(i) = Single.MinValue
        Next
        For i As Integer = 0 To Count - 1
            For j As Integer = 0 To Item(i).Count - 2
                Dim LevX As LocalExtremaValue = Item(i).Item(j)
                Dim LevXp1 As LocalExtremaValue = Item(i).Item(j + 1)
                ' Every step from this extremum up to, but not including, the next one is widened
                ' by both endpoint values. For example, values 1 then 5 over times 0 to 4 set
                ' steps 0 to 3 to at most 1 low and at least 5 high.
                For k As Integer = LevX.LocalExtrema.Time To LevXp1.LocalExtrema.Time - 1
                    Dim xk As Slope = lastX(k)
                    w0(k) = Math.Min(w0(k), LevX.Value)
                    w1(k) = Math.Max(w1(k), LevX.Value)
                    w0(k) = Math.Min(w0(k), LevXp1.Value)
                    w1(k) = Math.Max(w1(k), LevXp1.Value)
                    ' A segment that starts at a minimum rises. The first location sets the slope,
                    ' and each later location keeps it only if it agrees. For example, location 0
                    ' rising and location 1 falling over the same steps gives Indeterminate.
                    If LevX.LocalExtrema.Extrema = ExtremaType.Minima Then
                        If i = 0 OrElse xk = Slope.Increasing Then
                            lastX(k) = Slope.Increasing
                        Else
                            lastX(k) = Slope.Indeterminate
                        End If
                    Else
                        If i = 0 OrElse xk = Slope.Decreasing Then
                            lastX(k) = Slope.Decreasing
                        Else
                            lastX(k) = Slope.Indeterminate
                        End If
                    End If
                Next
            Next
        Next
        ' Each call keeps the streaks matching one slope, and only streaks whose StreakType is
        ' true become windows.
        Dim increasing = lastX.MutuallyExclusiveStreaks({Function(sl As Slope) sl = Slope.Increasing})
        Dim decreasing = lastX.MutuallyExclusiveStreaks({Function(sl As Slope) sl = Slope.Decreasing})
        Dim idtr = lastX.MutuallyExclusiveStreaks({Function(sl As Slope) sl = Slope.Indeterminate})
        ' Gives the lowest minimum over an inclusive step range, which becomes the window's level.
        Dim waterLevelFunc As Func(Of Integer, Integer, Single) =
            Function(startTime As Integer, stopTime As Integer)
                Dim wLow As Single = Single.MaxValue
                For t As Integer = startTime To stopTime
                    wLow = Math.Min(wLow, w0(t))
                Next
                Return wLow
            End Function
        ' Gives the highest maximum over an inclusive step range, which becomes the window's
        ' ceiling.
        Dim waterCeilingFunc As Func(Of Integer, Integer, Single) =
            Function(startTime As Integer, stopTime As Integer)
                Dim wHigh As Single = Single.MinValue
                For t As Integer = startTime To stopTime
                    wHigh = Math.Max(wHigh, w1(t))
                Next
                Return wHigh
            End Function
        Dim ws As New WindowSeries
        For Each x In increasing
            Dim tstart As Integer = x.StartIndex
            ' The stop is moved one step on, so the window reaches the step where the next
            ' extremum lies.
            Dim tstop As Integer = x.StopIndex + 1
            If x.StreakType Then
                Dim wLevel As Single = waterLevelFunc.Invoke(tstart, tstop)
                Dim wCeiling As Single = waterCeilingFunc.Invoke(tstart, tstop)
                ws.Add(New Window(tstart, tstop, wLevel, wCeiling, Slope.Increasing))
            End If
        Next
        For Each x In decreasing
            Dim tstart As Integer = x.StartIndex
            Dim tstop As Integer = x.StopIndex + 1
            If x.StreakType Then
                Dim wLevel As Single = waterLevelFunc.Invoke(tstart, tstop)
                Dim wCeiling As Single = waterCeilingFunc.Invoke(tstart, tstop)
                ws.Add(New Window(tstart, tstop, wLevel, wCeiling, Slope.Decreasing))
            End If
        Next
        For Each x In idtr
            Dim tstart As Integer = x.StartIndex
            Dim tstop As Integer = x.StopIndex + 1
            If x.StreakType Then
                Dim wLevel As Single = waterLevelFunc.Invoke(tstart, tstop)
                Dim wCeiling As Single = waterCeilingFunc.Invoke(tstart, tstop)
                ws.Add(New Window(tstart, tstop, wLevel, wCeiling, Slope.Indeterminate))
            End If
        Next
        ' Windows are added grouped by slope, so sorting is needed to order them.
        ws.Sort()
        Return ws
    End Function

    Private Sub Validate()
    End Sub

End Class

End Namespace
