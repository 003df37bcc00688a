' Derives per-map-point hydraulic quantities from depth and velocity: depth times velocity, depth
' times velocity squared, Froude number, energy depth and energy elevation. The constructor stores
' the chosen method and creates a VelocityRenderer. Compute asks that renderer for velocity and
' depth arrays for one profile, then combines them in parallel chunks, leaving NullValue wherever
' either input is null. GetDVComputer instead returns a reusable function. For the
' Integer.MinValue and Integer.MaxValue profile markers it builds one computer per profile and
' folds their outputs into a minimum or a maximum. It takes and returns arrays through buffer
' callbacks supplied by the caller.
Imports System.Runtime.CompilerServices
Imports H5Assist.Caching.VB
Imports Utility.Buffers

Namespace Render
Public Class DepthAndVelocityRenderer
    Inherits Renderer
    'Do not make these arrays - we want to be easily change them
    'from concrete storage to streaming storage
    Private _velRenderer As VelocityRenderer

    ''' <summary>
    ''' Selects the formula used in Compute and the method handed to the per-profile computers in
    ''' GetDVComputer; it is fixed at construction.
    ''' </summary>
    Private _dvMethod As DepthVelocityMethod
    Private _resRowCache As H5RowCache(Of Single)

    ''' <summary>
    ''' One-shot entry point: each call builds a new renderer, and with it a new VelocityRenderer,
    ''' then fills outputDVValues for one profile.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults,
                              profile As Integer,
                              mps As RASGeometryMapPoints,
                              terrain() As Single,
                              ByRef outputDVValues() As Single,
                              dvMethod As DepthVelocityMethod,
                              Optional cache As CacheCollection = Nothing)
        Dim dr As New DepthAndVelocityRenderer(res, cache, dvMethod)
        dr.Compute(profile, mps, terrain, outputDVValues)
    End Sub

    ''' <summary>
    ''' Protected, so outside code reaches it only through the shared Compute and GetComputer or
    ''' through subclasses that fix dvMethod.
    ''' </summary>
    Protected Sub New(res As RASResults, cache As CacheCollection, dvMethod As DepthVelocityMethod)
        MyBase.New(res, cache, True, False)

        _dvMethod = dvMethod

        _resRowCache = _cache.GetRowCache(Of Single)(_hdfFilename)

        ' Receives the cache argument as passed, which may be Nothing, rather than _cache.
        _velRenderer = New VelocityRenderer(_result, cache)
    End Sub

    Protected Sub Compute(profile As Integer,
                          mps As RASGeometryMapPoints,
                          terrain() As Single,
                          ByRef output() As Single)

        ' Sizes or resets output to mps.InputCount entries of NullValue. Points skipped by the
        ' null checks below keep that value, and so does every point when profile is a min or max
        ' marker.
        Call ArraySetAllVB(output, NullValue, mps.InputCount)
        Dim vel() As Single = Nothing
        Dim depth() As Single = Nothing
        Dim outValues = output
        ' Integer.MaxValue and Integer.MinValue are the across-profile markers, which this method
        ' does not compute; output is then left all NullValue. GetDVComputer handles those
        ' markers.
        If profile <> Integer.MaxValue AndAlso profile <> Integer.MinValue Then
            'Get the velocity values for this profile using the configured method
            Call _velRenderer.Compute(profile, mps, terrain, Nothing, Nothing, vel, depth)

            ' vel and depth come back ByRef from VelocityRenderer.Compute. Every loop runs over
            ' depth.Length, so vel, and terrain for EnergyElevation, are indexed over that same
            ' range.
            If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                'Units will be metersSquared/sec

                Utility.Parallel.SmartFor(depth.Length,
                    Sub(start, fin)
                        For i = start To fin
                            Dim d = depth(i)
                            Dim v = vel(i)
                            ' A point is written only when both inputs are non-null; for example,
                            ' depth 2 and velocity 1.5 give 3.0.
                            If d <> NullValue AndAlso v <> NullValue Then
                                outValues(i) = d * v
                            End If
                        Next
                    End Sub)

            ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                'Units will be metersCubed/sec/sec

                Utility.Parallel.SmartFor(depth.Length,
                    Sub(start, fin)
                        For i = start To fin
                            Dim d = depth(i)
                            Dim v = vel(i)
                            ' Same null rule as above; for example, depth 2 and velocity 1.5 give
                            ' 4.5.
                            If d <> NullValue AndAlso v <> NullValue Then
                                outValues(i) = d * v * v
                            End If
                        Next
                    End Sub)

            ElseIf _dvMethod = DepthVelocityMethod.Froude Then
                ' Froude number v / sqrt(g * d); for example, g = 9.81, d = 1 and v = 3.13 give
                ' about 1.0.
                Dim g = SharedData.Gravity
                Utility.Parallel.SmartFor(depth.Length,
                    Sub(start, fin)
                        For i = start To fin
                            Dim d = depth(i)
                            Dim v = vel(i)
                            If d <> NullValue AndAlso v <> NullValue Then
                                ' Math.Sqrt returns Double, so the ratio is narrowed back to
                                ' Single for the output array.
                                outValues(i) = CSng(v / Math.Sqrt(g * d))
                            End If
                        Next
                    End Sub)

            ElseIf _dvMethod = DepthVelocityMethod.EnergyDepth Then
                'Units are meters
                Dim g = SharedData.Gravity
                Utility.Parallel.SmartFor(depth.Length,
                    Sub(start, fin)
                        For i = start To fin
                            Dim d = depth(i)
                            Dim v = vel(i)
                            ' Energy depth d + v² / (2g); for example, d = 1, v = 2 and g = 9.81
                            ' give 1 + 4 / 19.62 ≈ 1.204.
                            If d <> NullValue AndAlso v <> NullValue Then
                                outValues(i) = d + (v * v) / (2 * g)
                            End If
                        Next
                    End Sub)

            ElseIf _dvMethod = DepthVelocityMethod.EnergyElevation Then
                'Units are meters
                Dim g = SharedData.Gravity
                Utility.Parallel.SmartFor(depth.Length,
                    Sub(start, fin)
                        For i = start To fin
                            Dim d = depth(i)
                            Dim v = vel(i)
                            ' Adds the terrain elevation to the energy depth; for example, t =
                            ' 100, d = 1 and v = 2 give about 101.204.
                            Dim t = terrain(i)
                            If d <> NullValue AndAlso v <> NullValue Then
                                outValues(i) = t + d + (v * v) / (2 * g)
                            End If
                        Next
                    End Sub)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a renderer for the method and returns its per-profile or across-profile computer; the
    ''' buffer callbacks are passed through unchanged.
    ''' </summary>
    Public Shared Function GetComputer(res As RASResults,
                                       profile As Integer,
                                       dvMethod As DepthVelocityMethod,
                                       cache As CacheCollection,
                                       GetReusableBuffer As Func(Of Single()),
                                       ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        Dim dvr As New DepthAndVelocityRenderer(res, cache, dvMethod)
        Return dvr.GetDVComputer(profile, GetReusableBuffer, ReturnReusableBuffer)

    End Function
    Public Function GetDVComputer(profile As Integer,
                                  GetReusableBuffer As Func(Of Single()),
                                  ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        Dim velMCComputer As Func(Of RASGeometryMapPoints, Single(), Single())
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            'This is a unsteady special case

            'We want MAX across all profiles
            'This will (effectively) take the MIN of the profile MIN values (the lowest low)
            'and we'll take the MAX of them for the lowest high.
            'We need a collection of computers - each ran might need a different Vel.Depth Calculator

            _velRenderer.ForceLoadProfileDatasets()
            ' Loads the velocity profile datasets first, then builds one computer for each profile
            ' index from 0 to ProfileCount - 1, all using the same method.
            Dim velComputers As New List(Of Func(Of RASGeometryMapPoints, Single(), Single()))
            For i = 0 To _result.ProfileCount - 1
                velComputers.Add(VelocityRenderer.GetDVProfileComputer(_result, i, _dvMethod,
                                                                       _cache, GetReusableBuffer, ReturnReusableBuffer))
            Next

            ' MinValue folds with Math.Min; any other marker reaching here, which is MaxValue,
            ' folds with Math.Max.
            If profile = Integer.MinValue Then

                'Return the MIN across the profiles
                velMCComputer = Function(mps As RASGeometryMapPoints, terrain() As Single) As Single()
                                    Dim outV = GetReusableBuffer()
                                    ' The buffer is reused, so it is reset to NullValue for this
                                    ' call's points before any profile is folded in.
                                    Call ArraySetAllVB(outV, NullValue, mps.InputCount)
                                    For i = 0 To velComputers.Count - 1
                                        Dim t = velComputers(i)(mps, terrain)
                                        For j = 0 To t.Count - 1
                                            Dim existing = outV(j)
                                            Dim tv = t(j)
                                            ' The first non-null value seeds a slot and later
                                            ' non-null values are compared against it. For
                                            ' example, profiles giving 2.0, null and 1.5 yield
                                            ' 1.5, and a slot that is null in every profile stays
                                            ' null.
                                            If existing = NullValue Then
                                                outV(j) = tv
                                            ElseIf tv <> NullValue Then
                                                outV(j) = Math.Min(existing, tv)
                                            End If
                                        Next
                                        ' Each profile's array goes back to the pool right after
                                        ' it is folded, so this function holds at most one
                                        ' per-profile buffer beside outV.
                                        ReturnReusableBuffer(t)
                                    Next
                                    Return outV
                                End Function
            Else

                'Return the MAX across the profiles
                velMCComputer = Function(mps As RASGeometryMapPoints, terrain() As Single) As Single()
                                    Dim outV = GetReusableBuffer()
                                    Call ArraySetAllVB(outV, NullValue, mps.InputCount)
                                    For i = 0 To velComputers.Count - 1
                                        Dim t = velComputers(i)(mps, terrain)
                                        For j = 0 To t.Count - 1
                                            Dim existing = outV(j)
                                            Dim tv = t(j)
                                            ' Same seeding rule as the minimum fold; for example,
                                            ' 2.0, null and 1.5 yield 2.0.
                                            If existing = NullValue Then
                                                outV(j) = tv
                                            ElseIf tv <> NullValue Then
                                                outV(j) = Math.Max(existing, tv)
                                            End If
                                        Next
                                        ReturnReusableBuffer(t)
                                    Next
                                    Return outV
                                End Function
            End If

        Else
            ' A single profile needs no folding, so that profile's computer is returned directly.
            velMCComputer = VelocityRenderer.GetDVProfileComputer(_result, profile, _dvMethod,
                                                                  _cache, GetReusableBuffer, ReturnReusableBuffer)
        End If
        Return velMCComputer
    End Function

End Class
End Namespace
