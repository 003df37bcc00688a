' Produces per-pixel flow values for a 1D results profile by blending the flows of the upstream
' and downstream cross sections around each mapped point. An instance holds the flow dataset names
' and a depth renderer. Compute first runs the depth renderer to find wet pixels, then loads the
' profile's per-section flows through the row cache and fills only the wet pixels, leaving all
' others at -9999. Read1DTimeSeries instead reads one section's flow across all profiles through a
' column cache on the post-process file.
Imports RasMapperLib.Mapping
Imports Utility.Parallel
Imports H5Assist.Caching.VB
Imports Utility.Buffers

Namespace Render
    Public Class FlowRenderer

        Inherits Renderer

        Private _flowNames As Names

        Private _depthRenderer As DepthRenderer

        Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints,
                                  terrain As Single(),
                                  ByRef outFlows As Single(),
                                  Optional cache As CacheCollection = Nothing)
            Dim fr As New FlowRenderer(res, cache)
            fr.Compute(profile, mps, terrain, outFlows)
        End Sub

        ''' <summary>
        ''' Dataset names are resolved and validated against the results file at construction; the
        ''' depth renderer is created with 0.0 and is used only to decide which pixels are wet.
        ''' </summary>
        Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
            MyBase.New(res, cache, True, False)
            GetFlowDatasetNames(_flowNames, Nothing)
            _flowNames.Validate(_hdfFilename)
            _depthRenderer = New DepthRenderer(res, cache, 0.0)
        End Sub

        Public Shared Function Read1DTimeSeries(res As RASResults, xsidx As Integer) As Single()
            Dim wer As New FlowRenderer(res)
            Return wer.Read1DTimeSeries(xsidx)
        End Function

        ''' <summary>
        ''' Column xsIdx of the chosen dataset holds one value per profile for that section.
        ''' </summary>
        Public Function Read1DTimeSeries(xsIdx As Integer) As Single()
            Dim depths(_result.ProfileCount - 1) As Single
            Dim icache = _cache.GetColumnCache(Of Single)(_postProcessFilename)

            Dim setName As String = Nothing, index As Integer = 0
            _flowNames.Get1D(0, setName, index) ' profile N has the same number of RCS pts as every other profile....
            Return icache.EnsureGetColumn(setName, xsIdx)
        End Function

        Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints,
                           terrain As Single(),
                           ByRef outFlows As Single())
            Dim clipPixelDepths As Single() = Nothing
            ' Depths must be computed first, because only pixels with depth above zero receive a
            ' flow.
            _depthRenderer.Compute1D(profile, mps, terrain, clipPixelDepths)
            Dim flowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
            ArraySetAllVB(outFlows, -9999, mps.InputCount) ' Reset output array for recompute.
            Dim setName As String = Nothing, setIndex As Integer = 0
            _flowNames.Get1D(profile, setName, setIndex)
            ' When there is no flow dataset for this profile, every output stays at -9999.
            If setName IsNot Nothing Then
                Dim perXsFlow() As Single = flowCache.EnsureGetRow(setName, setIndex)
                ComputeFlowInternal1D(perXsFlow, mps, outFlows, clipPixelDepths)
            End If
        End Sub

        ''' <summary>
        ''' Each interpolation surface lies between an upstream and a downstream cross section; the
        ''' surfaces run in parallel, and so do ranges of each surface's points.
        ''' </summary>
        Private Sub ComputeFlowInternal1D(perXSFlow As Single(), mps As RASGeometryMapPoints, outFlows As Single(), clipPixelDepths As Single())
            Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                                  Dim profIndex As Integer = interpSurface.ID
                                                  Dim upProfIdx = _XSIS.GetUpstreamXSID(profIndex)
                                                  Dim downProfIdx = _XSIS.GetDownstreamXSID(profIndex)

                                                  Dim upF = perXSFlow(upProfIdx)
                                                  Dim dnF = perXSFlow(downProfIdx)

                                                  Dim mpOut As List(Of XSISMapPoint) = interpSurface.MapPoints

                                                  SmartFor(mpOut.Count, Sub(rstart, rfinish)
                                                                            For j As Integer = rstart To rfinish
                                                                                Dim mpp = mpOut(j)

                                                                                If clipPixelDepths(mpp.Index) > 0 Then
                                                                                    ' Z weights the upstream flow: upstream 100,
                                                                                    ' downstream 60 and Z 0.25 give 100 * 0.25 + 60 *
                                                                                    ' 0.75 = 70.
                                                                                    outFlows(mpp.Index) = (upF * mpp.Z + dnF * (1.0F - mpp.Z))
                                                                                End If
                                                                            Next
                                                                        End Sub, 4000)
                                              End Sub)
        End Sub
    End Class
End Namespace
