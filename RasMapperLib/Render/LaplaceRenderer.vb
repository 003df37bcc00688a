' Maps 2D mesh Laplacian U and V values for one profile onto pixels, limited to pixels the depth
' renderer marks as wet. The constructor resolves the water surface, U and V dataset names and
' validates them against the results file. It also obtains a row cache and builds a depth
' renderer. Compute runs the depth renderer first, then reads the per-mesh rows for U, V and water
' surface. ComputeVelocity2D averages the face values onto facepoints and interpolates them to
' pixels through ComputeFromFacepointValues.
Imports H5Assist.Caching.VB
Imports Utility.Extensions
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Namespace Render
Public Class LaplaceRenderer : Inherits Renderer
    Private ReadOnly _lpUNames As Names
    Private ReadOnly _lpVNames As Names
    Private ReadOnly _wsNames As Names
    Private ReadOnly _rowCache As H5RowCache(Of Single)
    Private ReadOnly _depthRenderer As DepthRenderer

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)
        GetLPSurfaceDatasetNames(_wsNames, _lpUNames, _lpVNames) 'May throw exception if versions are too early
        _wsNames.Validate(_hdfFilename)
        _lpUNames.Validate(_hdfFilename)
        _lpVNames.Validate(_hdfFilename)
        'Assign other renderers
        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        ' The depth renderer shares the results and cache, and its pixel depths are used later to
        ' clip the Laplacian output.
        _depthRenderer = New DepthRenderer(res, cache, 0.0)

    End Sub

    ''' <summary>
    ''' Both U and V are always computed, and isLPU only chooses which array is returned.
    ''' </summary>
    Public Overloads Shared Sub Compute(res As RASResults, ByVal profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef laplacianValues As Single(), isLPU As Boolean, Optional cache As CacheCollection = Nothing)
        Dim rndr As New LaplaceRenderer(res, cache)
        Dim outLPU As Single() = Nothing
        Dim outLPV As Single() = Nothing
        rndr.Compute(profile, mps, terrain, outLPU, outLPV)
        If isLPU Then
            laplacianValues = outLPU
        Else
            laplacianValues = outLPV
        End If
    End Sub

    Public Overloads Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef outLPU As Single(), ByRef outLPV As Single())

        'assign outputs
        Utility.Buffers.ArraySetAllVB(outLPU, -9999.0F, mps.InputCount)
        Utility.Buffers.ArraySetAllVB(outLPV, -9999.0F, mps.InputCount)
        Dim dArr As Single() = Nothing
        'Clip the pixels based on depth threshold
        _depthRenderer.Compute(profile, mps, terrain, dArr, False)

        Dim wsDSs As List(Of String) = Nothing : Dim rowWS As Integer
        Dim lpUDSs As List(Of String) = Nothing : Dim rowLPU As Integer
        Dim lpVDSs As List(Of String) = Nothing : Dim rowLPV As Integer

        _lpUNames.Get2D(profile, lpUDSs, rowLPU)
        _lpVNames.Get2D(profile, lpVDSs, rowLPV)
        _wsNames.Get2D(profile, wsDSs, rowWS)
        ' If any of the three dataset lists is null or empty, both outputs stay all -9999.
        If Not lpUDSs.IsNullOrEmpty AndAlso Not lpVDSs.IsNullOrEmpty AndAlso Not wsDSs.IsNullOrEmpty Then
            If mps.HasMapped2DCells Then 'Only do this for 2D areas
                'The H5RowCache returns a shallow copy when you read from it so make sure to /not/ set any values)
                Dim laplaceUFace As Single()() = ReadMappedMeshProfile(lpUDSs, rowLPU, _rowCache, mps)
                Dim laplaceVFace As Single()() = ReadMappedMeshProfile(lpVDSs, rowLPV, _rowCache, mps)
                Dim meshCellWSs As Single()() = ReadMappedMeshProfile(wsDSs, rowWS, _rowCache, mps)
                ComputeVelocity2D(laplaceUFace, laplaceVFace, meshCellWSs, mps, dArr, outLPU, outLPV)
            End If
        End If

    End Sub

    Protected Sub ComputeVelocity2D(meshFaceLaplacianU As Single()(), meshFaceLaplacianV As Single()(), meshCellWS As Single()(), mps As RASGeometryMapPoints, clipPixelDepths As Single(), outLaplacianU As Single(), outLaplacianV As Single())
        ' Each entry pairs a mesh index with its face map and sloping map, and the sloping map
        ' carries the facepoints to evaluate.
        For Each kvp In mps.JoinedMappedMeshes
            Dim meshIdx = kvp.Key
            Dim faceMap = kvp.Value.Item1
            Dim slopingMap = kvp.Value.Item2
            Dim wses As Single() = meshCellWS(meshIdx)
            Dim laplacianU As Single() = meshFaceLaplacianU(meshIdx)
            Dim laplacianV As Single() = meshFaceLaplacianV(meshIdx)
            ' Face values are averaged onto only the facepoints this map uses, then interpolated
            ' to pixels together with the cell water surfaces and clip depths.
            Dim laplacianUFacePts = AverageFaceScalarsToFacepointValuesSA(_d2FlowArea.Meshes()(slopingMap.MeshIndex), laplacianU, slopingMap.UniqueFacePoints)
            Dim laplacianVFacePts = AverageFaceScalarsToFacepointValuesSA(_d2FlowArea.Meshes()(slopingMap.MeshIndex), laplacianV, slopingMap.UniqueFacePoints)

            ComputeFromFacepointValues(slopingMap, laplacianUFacePts, outLaplacianU, clipPixelDepths, wses)
            ComputeFromFacepointValues(slopingMap, laplacianVFacePts, outLaplacianV, clipPixelDepths, wses)
        Next

    End Sub


End Class
End Namespace
