' Computes, for each map point, how far the flood arrival time spreads across a set of Monte Carlo
' runs. The instance method runs every run's arrival-time computation in turn and keeps a
' per-point running maximum and minimum of the valid times. A second pass turns those extremes
' into max-minus-min deltas. The shared method builds a renderer over the results and cache and
' calls the instance method.
Imports H5Assist
Imports H5Assist.Caching
Imports Utility.Buffers

Namespace Render

	Public Class ArrivalTimeMC
		Inherits MCRenderer

		''' <summary>
		''' Static convenience entry point; the computed spread is returned through
		''' arrivalTimeDeltas.
		''' </summary>
		Public Shared Sub ComputeArrivalTimeRange(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single,
																											depthThreshold As Single, useHours As Boolean,
																											startProfile As String,
																											ByRef arrivalTimeDeltas() As Single,
																											Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
			Dim renderer As New ArrivalTimeMC(res, cache)
			renderer.ComputeArrivalTimeRange(mps, terrain, depthThreshold, useHours, startProfile, arrivalTimeDeltas)
		End Sub

		Public Sub New(res As RASResults, Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)
			MyBase.New(res, cache)
		End Sub

		''' <summary>
		''' Cells with no valid arrival in any run, or with -9999 terrain, keep -9999. For example,
		''' runs giving 2.5, 4.0 and -9999 at one point yield max 4.0, min 2.5 and a delta of 1.5.
		''' </summary>
		Public Sub ComputeArrivalTimeRange(mps As RASGeometryMapPoints, terrain() As Single, depthThreshold As Single,
																		 useHours As Boolean, startProfile As String, ByRef arrivalTimeDeltas() As Single)
			Dim arrivalTimeProfileRaw(), arrivalMax(), arrivalMin() As Single

			' Each array is set up with mps.InputCount entries. The max and min arrays start at
			' opposite extremes so the first valid value replaces both.
			ArraySetAllVB(arrivalTimeDeltas, -9999, mps.InputCount)
			ArraySetAllVB(arrivalMax, Single.MinValue, mps.InputCount)
			ArraySetAllVB(arrivalMin, Single.MaxValue, mps.InputCount)

			' These refer to the same arrays as arrivalMax and arrivalMin, not copies, so the
			' lambda updates are seen by the final pass.
			Dim arrivalMaximum() As Single = arrivalMax
			Dim arrivalMinimum() As Single = arrivalMin

			' ------- Monte Carlo runs -------
			For Each mc As MCRun In _mcRuns
				' Generate this mc file
				_postProcessor.EnsureChildPostProcess(mc.OutputFile)

				Dim localCache As New H5Assist.Caching.VB.CacheCollection()
				' If startProfile is not found in this run, the arrival-time origin falls back to
				' 0.
				Dim startIdx As Integer = mc.Result.ProfileIndex(startProfile)
				ArrivalTimeRenderer.ComputeArrivalTime(mc.Result, mps, terrain, depthThreshold, useHours, False,
													   If(startIdx >= 0 AndAlso startIdx < mc.Result.ProfileCount, mc.Result.ProfileSimulationTimes(startIdx), 0.0),
													   arrivalTimeProfileRaw, localCache)

				Dim epStart As Integer = 0
				Dim epEnd As Integer = arrivalTimeProfileRaw.Count

				' Each index is touched by exactly one iteration, so the per-point max/min updates
				' do not contend.
				Parallel.For(epStart, epEnd,
					   Sub(n As Integer)
						   Dim value As Single = arrivalTimeProfileRaw(n)
						   If value <> -9999 Then
							   arrivalMaximum(n) = Math.Max(arrivalMaximum(n), value)
							   arrivalMinimum(n) = Math.Min(arrivalMinimum(n), value)
						   End If
					   End Sub)
			Next

			' arrivalTimeDeltas is ByRef and cannot be captured by a lambda, so a local reference
			' to the same array is used instead.
			Dim deltas() As Single = arrivalTimeDeltas

			' Compute the time differences between the maximum and minimum arrival times
			Parallel.For(0,
					   deltas.Count,
					   Sub(n As Integer)
						   ' arrivalMax still at Single.MinValue means no run produced a valid
						   ' time here.
						   If (arrivalMax(n) <> Single.MinValue) AndAlso (terrain(n) <> -9999) Then
							   ' Only process if Profile wasn't NODATA in the first place
							   deltas(n) = arrivalMax(n) - arrivalMin(n)
						   End If
					   End Sub)

		End Sub
	End Class
End Namespace
