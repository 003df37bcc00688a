' Builds a per-pixel Courant-number raster for one output profile of a RAS result. In
' residence-time mode, the 2D part instead gives the fraction of each mesh cell's water volume
' that leaves it in one computation step. Compute fills the output with -9999 and runs a
' DepthRenderer to get pixel depths. It then sets pixels under 1D cross-section interpolation
' surfaces from averaged channel velocities, and pixels in mapped 2D meshes from face velocities
' and cell water surfaces read through a shared row cache. The CourantMethod given at construction
' fixes which 2D formula runs.
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports H5Assist.Caching.VB
Imports Utility.Extensions

Namespace Render

  Public Class CourantRenderer
    Inherits Renderer
    ''' <summary>
    ''' Single-profile entry in Courant mode. A new renderer is built on each call, so the dataset
    ''' names are resolved and validated again and a new depth renderer is created.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef courantValues() As Single, Optional cache As CacheCollection = Nothing)
      Dim courantRenderer As New CourantRenderer(res, CourantRenderer.CourantMethod.Courant, cache)
      courantRenderer.Compute(profile, mps, terrain, courantValues)
    End Sub

    ''' <summary>
    ''' Same as Compute but in ResidenceTime mode. The mode only changes how 2D mesh pixels are
    ''' valued; 1D cross-section pixels still get the velocity-based ratio.
    ''' </summary>
    Public Shared Sub ComputeResidenceTime(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef courantValues() As Single, Optional cache As CacheCollection = Nothing)
      Dim courantRenderer As New CourantRenderer(res, CourantRenderer.CourantMethod.ResidenceTime, cache)
      courantRenderer.Compute(profile, mps, terrain, courantValues)
    End Sub

    ''' <summary>
    ''' Courant takes, per face, velocity times step over the spacing of the face's two cell
    ''' centres. ResidenceTime takes the volume leaving a cell in one step over the cell's volume.
    ''' </summary>
    Public Enum CourantMethod
      Courant
      ResidenceTime
    End Enum

    ''' <summary>
    ''' Name sets filled by the base class lookups in the constructor and validated against the
    ''' results HDF file. Each resolves a profile to 2D or 1D dataset names plus the profile index
    ''' to read from them.
    ''' </summary>
    Private ReadOnly _flowNames As Names
    Private ReadOnly _velNames As Names
    Private ReadOnly _vel1DChanNames As Names
    Private ReadOnly _wsNames As Names


    ''' <summary>
    ''' Row cache over the results HDF file; EnsureGetRow returns one dataset's values at one
    ''' profile.
    ''' </summary>
    Private ReadOnly _rowCache As H5RowCache(Of Single)

    ''' <summary>
    ''' Supplies the per-pixel depths that serve as the wet mask; it is built from the same result
    ''' and cache.
    ''' </summary>
    Private ReadOnly _depthRenderer As DepthRenderer
    Private _courantMethod As CourantMethod
    ''' <summary>
    ''' All names are resolved and validated here, before any read, so Compute can use them
    ''' directly. The 1D lookup passes Nothing for its second name set, so only channel velocities
    ''' feed the cross-section branch.
    ''' </summary>
    Public Sub New(res As RASResults, method As CourantMethod, Optional cache As CacheCollection = Nothing)
      MyBase.New(res, cache, True, False)
      Me._courantMethod = method
      GetVelocityDatasetNames(Me._velNames, Me._flowNames, Me._wsNames)
      GetVelocity1DDatasetNames(Me._vel1DChanNames, Nothing)

      Me._velNames.Validate(MyBase._hdfFilename)
      Me._wsNames.Validate(MyBase._hdfFilename)
      Me._flowNames.Validate(MyBase._hdfFilename)
      Me._vel1DChanNames.Validate(MyBase._hdfFilename)

      Me._rowCache = Me._cache.GetRowCache(Of Single)(MyBase._hdfFilename)

      Me._depthRenderer = New DepthRenderer(res, cache, 0)
    End Sub

    Public Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef outCourant() As Single)
      ' Every input map point starts at -9999, so dry pixels, pixels no branch reaches, and the
      ' early exit all read as no data.
      Utility.Buffers.ArraySetAllVB(outCourant, -9999, mps.InputCount)

      ' For Integer.MaxValue or Integer.MinValue no profile is read and the output stays all
      ' -9999.
      If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then Exit Sub

      Dim clipDepths() As Single = Nothing
      ' Depths are computed before either branch runs. The 1D branch skips pixels with depth <= 0,
      ' and the 2D helpers receive the same depths.
      Me._depthRenderer.Compute(profile, mps, terrain, clipDepths, False)

      'Get Depth and XS Velocity time series.
      Dim flow2DNames As List(Of String) = Nothing
      Dim vel2DNames As List(Of String) = Nothing
      Dim v1dn As String = ""
      Dim vel2DProfile, ws2DProfile, v1DProfile As Integer

      ' Get2D and Get1D return dataset names and the profile index to read. An empty name list or
      ' string leaves that branch skipped and its pixels at -9999.
      Me._velNames.Get2D(profile, vel2DNames, vel2DProfile)
      Me._wsNames.Get2D(profile, flow2DNames, ws2DProfile)
      Me._vel1DChanNames.Get1D(profile, v1dn, v1DProfile)

      If Not String.IsNullOrEmpty(v1dn) Then

        'Compute XS Wart series
        Dim timestep As Single = 0
        ' The 1D step is the output time step at this profile. If the array is missing or too
        ' short, or the step is zero, 1D pixels keep -9999.
        Dim timeSteps() As Single = _result.BaseOutputTimes.ComputeTimeSteps
        If timeSteps IsNot Nothing AndAlso timeSteps.Length > profile Then timestep = timeSteps(profile)

        If timestep <> 0 Then
          ' One row of channel velocities for the whole profile, indexed by cross-section ID
          ' inside ComputeCourant1DChannel.
          Dim xsChannelVelocities = Me._rowCache.EnsureGetRow(v1dn, v1DProfile)

          Me.ComputeCourant1DChannel(mps, timestep, xsChannelVelocities, clipDepths, outCourant)
        End If
      End If

      'Compute Mesh Warts
      If Not vel2DNames.IsNullOrEmpty AndAlso
        Not flow2DNames.IsNullOrEmpty AndAlso
        mps.HasMapped2DCells Then

        ' Each mesh has its own computation-step series, indexed by the same profile number as the
        ' output. A mesh whose series has no entry at that index is skipped below.
        Dim meshTimeSteps As New Dictionary(Of Integer, Single())
        For Each idx In mps.AllMappedMeshIndexes
          meshTimeSteps(idx) = Me._result.Geometry.D2FlowArea.GetMeshComputationTimestepSeconds(idx)
        Next

        Dim vels() = Me.ReadMappedMeshProfile(vel2DNames, vel2DProfile, Me._rowCache, mps)
        Dim wss() = Me.ReadMappedMeshProfile(flow2DNames, ws2DProfile, Me._rowCache, mps)
        ' Sized for every mesh, but only entries of mapped meshes are filled, and only in
        ' ResidenceTime mode; ComputeCourantByVolumeDelta picks its mesh's entry by index.
        Dim cellVolTables(Me._d2FlowArea.MeshCount - 1) As List(Of Point2DCollection)
        Dim faceAreaTables(Me._d2FlowArea.MeshCount - 1) As List(Of Point2DCollection)

        For Each meshIdx In mps.AllMappedMeshIndexes
          Dim meshName = Me._d2FlowAreaNames(meshIdx)
          Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

          Dim timeSteps = meshTimeSteps(meshIdx)
          If timeSteps Is Nothing OrElse timeSteps.Count <= profile Then Continue For
          Dim mestimeStep As Single = timeSteps(profile)

          If Me._courantMethod = CourantMethod.Courant Then
            Me.ComputeCourantByFaceValues(meshIdx, vels, wss, mestimeStep, mps, clipDepths, outCourant)
          ElseIf Me._courantMethod = CourantMethod.ResidenceTime Then
            ' Tables are read again for each mesh on every call, then InvertXY swaps each table's
            ' axes in place, since the later queries pass a water surface as the lookup value.
            ' Only the volume tables of non-virtual cells are swapped, the same cells that are
            ' later divided by their volume.
            Dim cellVolTable = Me._d2FlowArea.ReadCellVolumeTables(meshName, Nothing)
            cellVolTables(meshIdx) = cellVolTable
            Dim faceAreaTable = Me._d2FlowArea.ReadFaceAreaTables(meshName, Nothing)
            faceAreaTables(meshIdx) = faceAreaTable

            For i = 0 To mesh.NonVirtualCellCount - 1
              cellVolTable(i).InvertXY()
            Next
            For i = 0 To faceAreaTable.Count - 1
              faceAreaTable(i).InvertXY()
            Next

            Me.ComputeCourantByVolumeDelta(meshIdx, vels, wss, cellVolTables, faceAreaTables, mestimeStep, mps, clipDepths, outCourant)
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Gives every wet pixel of a mapped interpolation surface one value: step times the mean of
    ''' the upstream and downstream channel velocities, over the surface's Courant length. Example:
    ''' step 10 s and velocities 2 and 4 give a mean of 3; with length 60 the value is 10 × 3 / 60 =
    ''' 0.5.
    ''' </summary>
    Private Sub ComputeCourant1DChannel(mps As RASGeometryMapPoints, timestep As Single, xsChannelVelocities As Single(), clipPixelDepths As Single(), outCourants As Single())

      Dim xsInterpSurface = Me._geometry.XSInterpolationSurface

      'Prime XS Table Features Collection
      Dim xstFeatures = Me._geometry.XS.FeatureTable

      'Pre-Load XS Lengths for Courant
      xsInterpSurface.EnsureLengthsForCourant()

      ' The feature table and lengths are loaded on this thread before the parallel loop starts.
      ' Each worker writes only the output slots of its own surface's map points.
      System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface As MappedXSIS)

                                                                 Dim xsisID = interpSurface.ID
                                                                 Dim xsIDUp = Me._XSIS.GetUpstreamXSID(xsisID)
                                                                 Dim xsIDDown = Me._XSIS.GetDownstreamXSID(xsisID)
                                                                 Dim u As Single = xsChannelVelocities(xsIDUp)
                                                                 Dim d As Single = xsChannelVelocities(xsIDDown)
                                                                 Dim center As Single = (u + d) / 2.0F


                                                                 Dim len As Single = CSng(xsInterpSurface.GetLengthsForCourant(xsisID))

                                                                 Dim xstCV = timestep * center / len


                                                                 For Each mp In interpSurface.MapPoints
                                                                   ' Dry pixels (depth <= 0) keep the -9999 they were
                                                                   ' given.
                                                                   If clipPixelDepths(mp.Index) <= 0 Then Continue For

                                                                   outCourants(mp.Index) = xstCV
                                                                 Next
                                                               End Sub)


    End Sub

    ''' <summary>
    ''' Chooses the length by the map point's M value: M &lt;= -1 uses the upstream cross section's
    ''' left overbank length, M &gt;= 1 its right overbank length, and values in between use its
    ''' channel length. For example, M = -1.5 takes the left overbank value. All three share one
    ''' mean velocity, and no depth mask is applied here.
    ''' </summary>
    Private Sub ComputeCourant1DAveraged(mps As RASGeometryMapPoints, timestep As Single, xsTotalVelocities As Single(), clipPixelDepths As Single(), outCourants As Single())

      Dim xsInterpSurface = Me._geometry.XSInterpolationSurface

      Dim xss = Me._geometry.XS

      'Prime XS Table Features Collection
      Dim xstFeatures = xss.FeatureTable

      System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface As MappedXSIS)

                                                                 Dim xsisID = interpSurface.ID
                                                                 Dim xsIDUp = Me._XSIS.GetUpstreamXSID(xsisID)
                                                                 Dim xsIDDown = Me._XSIS.GetDownstreamXSID(xsisID)
                                                                 Dim u As Single = xsTotalVelocities(xsIDUp)
                                                                 Dim d As Single = xsTotalVelocities(xsIDDown)
                                                                 Dim center As Single = (u + d) / 2.0F


                                                                 Dim lenCh = xss.GetChannelLength(xsIDUp)
                                                                 Dim lenLOb = xss.GetLeftOverbankLength(xsIDUp)
                                                                 Dim lenROb = xss.GetRightOverbankLength(xsIDUp)

                                                                 Dim xstCVCh = timestep * center / lenCh
                                                                 Dim xstCVLOb = timestep * center / lenLOb
                                                                 Dim xstCVROb = timestep * center / lenROb

                                                                 For Each mp In interpSurface.MapPoints
                                                                   If mp.M <= -1 Then
                                                                     outCourants(mp.Index) = xstCVLOb
                                                                   ElseIf mp.M >= 1 Then
                                                                     outCourants(mp.Index) = xstCVROb
                                                                   Else
                                                                     outCourants(mp.Index) = xstCVCh
                                                                   End If
                                                                 Next
                                                               End Sub)


    End Sub

    ''' <summary>
    ''' Residence-time value per cell: the volume leaving the cell through its faces in one step,
    ''' divided by the cell's volume at its current water surface. Example: 50 m³ leaving a cell
    ''' holding 200 m³ gives 0.25.
    ''' </summary>
    Protected Sub ComputeCourantByVolumeDelta(meshIdx As Integer, meshFaceVelocities As Single()(), meshCellWS As Single()(), meshCellVolTables As List(Of Point2DCollection)(),
                                              meshFaceAreaTables As List(Of Point2DCollection)(), timestep As Single, mps As RASGeometryMapPoints, clipPixelDepths As Single(), outCourant() As Single)
      ' Item1 holds the flat-mapped cells and Item2 the sloping-mapped cells of this mesh.
      Dim joined = mps.JoinedMappedMeshes()(meshIdx)
      Dim flatMap = joined.Item1
      Dim slopMap = joined.Item2
      Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

      Dim faceWSs As FaceValues() = Nothing
      Dim faceVolumeTransfer() As Single

      'Get mesh results for this timestep.
      Dim wss = meshCellWS(meshIdx)
      Dim faceVelocities = meshFaceVelocities(meshIdx)
      Dim faceAreaTables = meshFaceAreaTables(meshIdx)
      Dim cellVolDepthTables = meshCellVolTables(meshIdx)


      ' Face surfaces are derived from the cell surfaces using the sloping map. Each face value
      ' carries a surface on both sides and a hydraulic connection type, which
      ' ComputeVolumeAcrossFaces reads.
      faceWSs = SlopingFactors.ComputeSlopingWSFaceFactors(Me._d2FlowArea, wss, slopMap)
      faceVolumeTransfer = Me.ComputeVolumeAcrossFaces(mesh, faceWSs, faceVelocities, faceAreaTables, timestep)
      Dim faceVolumeChange(mesh.CellCount - 1) As Single

      ' Both maps write into one array. A cell's slot is assigned its own sum, so a cell present
      ' in both maps ends up with the same value.
      Me.SumVolumeLeaving(faceVolumeTransfer, mesh, slopMap, faceVolumeChange)
      Me.SumVolumeLeaving(faceVolumeTransfer, mesh, flatMap, faceVolumeChange)

      ' Only non-virtual cells are divided by a volume; slots of virtual cells keep their raw
      ' volume.
      For i = 0 To mesh.NonVirtualCellCount - 1
        ' The volume table is queried at the cell's water surface, with the cell's plan area
        ' passed to the extrapolating query.
        faceVolumeChange(i) /= cellVolDepthTables(i).QueryWithLinearExtrapolation(wss(i), mesh.CellPolygonArea(i))
      Next

      Me.ComputeCellValuesFlat(slopMap, faceVolumeChange, outCourant, clipPixelDepths, wss)
      Me.ComputeCellValuesFlat(flatMap, faceVolumeChange, outCourant, clipPixelDepths, wss)

    End Sub

    ''' <summary>
    ''' Face value is |velocity| × step / distance between the face's two cell centres. Example:
    ''' velocity -1.5, step 2 s and spacing 6 give 0.5.
    ''' </summary>
    Protected Sub ComputeCourantByFaceValues(meshIdx As Integer, meshFaceVelocities As Single()(), meshCellWS As Single()(), timestep As Single, mps As RASGeometryMapPoints, clipPixelDepths As Single(), outCourant() As Single)
      Dim joined = mps.JoinedMappedMeshes()(meshIdx)
      Dim flatMap = joined.Item1
      Dim slopMap = joined.Item2
      Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

      Dim wss = meshCellWS(meshIdx)
      Dim faceVelocities = meshFaceVelocities(meshIdx)
      Dim faceValues(mesh.FaceCount - 1) As Single

      'Get the value for flow on each face.
      For f = 0 To mesh.FaceCount - 1
        Dim face = mesh.Faces(f)
        Dim wc = mesh.Cell(face.cellA)
        Dim dx As Single = wc.Point.DistanceTo(mesh.Cell(face.cellB).Point)
        faceValues(f) = Math.Abs(faceVelocities(f)) * timestep / dx
      Next

      Dim cellValues(mesh.NonVirtualCellCount - 1) As Single
      ' Both maps fill one shared cell array before any pixel is written.
      Me.MaximumABSFaceScalarsToCellValues(mesh, faceValues, cellValues, slopMap.UniqueCells)
      Me.MaximumABSFaceScalarsToCellValues(mesh, faceValues, cellValues, flatMap.UniqueCells)
      Me.ComputeCellValuesFlat(slopMap, cellValues, outCourant, clipPixelDepths, wss)
      Me.ComputeCellValuesFlat(flatMap, cellValues, outCourant, clipPixelDepths, wss)

    End Sub

    ''' <summary>
    ''' Sums outflow only. A face's volume counts as leaving this cell when it is positive and the
    ''' cell is the face's cellA, or negative and the cell is cellB; inflow adds nothing. Example: a
    ''' face with cellA = 5 and volume -3 adds 3 to its cellB and nothing to cell 5.
    ''' </summary>
    Private Sub SumVolumeLeaving(faceVolumeTransfer As Single(), mesh As MeshFV2D, meshmap As MeshMap, outCellVolSum() As Single)


      For Each cellIdx In meshmap.UniqueCells

        Dim cell = mesh.Cell(cellIdx)
        Dim netSum As Single = 0

        For Each faceIdx In cell.Faces
          Dim faceVolume = faceVolumeTransfer(faceIdx)
          Dim face = mesh.Faces(faceIdx)

          If face.cellA = cellIdx Then
            If faceVolume > 0 Then netSum += faceVolume
          Else
            If faceVolume < 0 Then netSum += -1 * faceVolume
          End If

        Next

        ' The slot is assigned rather than added to, so the second call needs no cleared array.
        outCellVolSum(cellIdx) = netSum
      Next

    End Sub

    ''' <summary>
    ''' Returns a signed volume per face: face area at the higher of the two face surfaces, times
    ''' step, times perpendicular velocity, so the sign follows the velocity. Example: area 4 m²,
    ''' step 5 s and velocity -0.5 m/s give -10 m³. Levee faces give 0.
    ''' </summary>
    Private Function ComputeVolumeAcrossFaces(mesh As MeshFV2D, faceWSs As FaceValues(), perpFaceVels As Single(),
                                              faceAreaTables As List(Of Point2DCollection), timestep As Single) As Single()

      Dim faceVolumes(faceWSs.Length - 1) As Single

      'Get the mass of water transferring across each face.
      For i = 0 To faceWSs.Length - 1

        'No hydraulic connection, no mass transfer
        Dim wsValue As FaceValues = faceWSs(i)
        ' Faces joined over a levee (weir flow) carry zero volume here.
        If wsValue.HydraulicConnection = HydraulicConnection.Levee Then
          faceVolumes(i) = 0
          Continue For
        End If

        'Get average face area for the duration of the timestep.
        Dim upWS = Math.Max(wsValue.ValueA, wsValue.ValueB)
        ' The face table is queried at that surface, with the face's simple length passed to the
        ' extrapolating query.
        Dim faceArea = faceAreaTables(i).QueryWithLinearExtrapolation(upWS, mesh.FaceSimpleLength(i))


        'Get accumulated face volume
        faceVolumes(i) = faceArea * timestep * perpFaceVels(i)

      Next

      Return faceVolumes

    End Function

    ''' <summary>
    ''' Per face, the volume crossing in the step over the smaller of the two adjacent cell volumes;
    ''' when cellB is virtual only cellA's volume is used. Levee faces give 0. Example: area 2,
    ''' velocity 1, 10 s and volumes 40 and 80 give 20 / 40 = 0.5.
    ''' </summary>
    Private Function ComputeCourantFactorAcrossFaces(mesh As MeshFV2D, faceWSs As FaceValues(), cellWaterSurface() As Single, perpFaceVels As Single(),
                                              faceAreaTables As List(Of Point2DCollection), cellVolTables As List(Of Point2DCollection), timeSecs As Double) As Single()


      Dim courants(faceWSs.Length - 1) As Single


      'Get the mass of water transferring across each face.
      For i = 0 To faceWSs.Length - 1

        'No hydraulic connection, no mass transfer
        Dim wsValue As FaceValues = faceWSs(i)
        If wsValue.HydraulicConnection = HydraulicConnection.Levee Then
          courants(i) = 0
          Continue For
        End If

        Dim upWS = Math.Max(wsValue.ValueA, wsValue.ValueB)
        Dim faceArea As Single = faceAreaTables(i).QueryWithLinearExtrapolation(upWS, mesh.FacePolylineLength(i))

        Dim face = mesh.Faces(i)
        Dim u_cell = face.cellA
        Dim v_cell = face.cellB
        Dim unvolume As Single = cellVolTables(u_cell).QueryWithLinearExtrapolation(cellWaterSurface(u_cell), mesh.CellPolygonArea(u_cell))
        If mesh.CellIsVirtual(v_cell) Then

          courants(i) = faceArea * perpFaceVels(i) * timeSecs / unvolume

        Else

          Dim vnvolume As Single = cellVolTables(v_cell).QueryWithLinearExtrapolation(cellWaterSurface(v_cell), mesh.CellPolygonArea(v_cell))
          courants(i) = faceArea * perpFaceVels(i) * timeSecs / Math.Min(unvolume, vnvolume)

        End If


      Next

      Return courants

    End Function



  End Class

End Namespace
