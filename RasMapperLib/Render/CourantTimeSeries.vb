' Builds a full time series of Courant numbers for every mapped pixel, reading whole-run columns
' from the post-processed results file instead of one profile at a time. Compute fills every pixel
' and time slot with -9999 and computes a depth time series for the wet mask. It then runs the 1D
' cross-section branch and the 2D mesh branch as two concurrent tasks writing into one shared
' output, and waits for both. Only the velocity-based Courant formula is computed.
Imports H5Assist.Caching.VB
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports Utility.Extensions

Namespace Render

  Public Class CourantTimeSeries
    Inherits Renderer

    ''' <summary>
    ''' A new instance is built per call, so names are resolved, post-processed data ensured and
    ''' depths recomputed each time.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, ByRef outCourant()() As Single, Optional cache As CacheCollection = Nothing)
      Dim courantRenderer As New CourantTimeSeries(res, cache)
      courantRenderer.Compute(mps, terrain, outCourant)
    End Sub
    Private ReadOnly _flowNames As Names
    Private ReadOnly _velNames As Names
    Private ReadOnly _vel1DChanNames As Names
    Private ReadOnly _wsNames As Names
    Private _courantMethod As CourantRenderer.CourantMethod = CourantRenderer.CourantMethod.Courant
    Private ReadOnly _dts As DepthTimeSeries
    Private ReadOnly _colCache As H5ColumnCache(Of Single)
    ''' <summary>
    ''' The 1D profile dataset is ensured in the post-processed file first, because every name set
    ''' is validated against that file and all reads go through its column cache.
    ''' </summary>
    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
      MyBase.New(res, cache, True, True)
      Me.GetVelocityDatasetNames(Me._velNames, Me._flowNames, Me._wsNames)
      Me.GetVelocity1DDatasetNames(Me._vel1DChanNames, Nothing)

      MyBase._result.GetPostProcessor.EnsureExists(Me._vel1DChanNames.Profile1D, True)

      Me._velNames.Validate(MyBase._postProcessFilename)
      Me._flowNames.Validate(MyBase._postProcessFilename)
      Me._wsNames.Validate(MyBase._postProcessFilename)
      Me._vel1DChanNames.Validate(MyBase._postProcessFilename)

      ' Column cache: each read yields one element's values across all times.
      Me._colCache = Me._cache.GetColumnCache(Of Single)(MyBase._postProcessFilename)

      Me._dts = New DepthTimeSeries(Me._result, cache)
    End Sub
    Public Sub Compute(mps As RASGeometryMapPoints, terrain() As Single, ByRef outCourants()() As Single)

      ' The base class fills every map point's time slots with -9999, which dry or unreached slots
      ' keep.
      MyBase.TimeSeriesInitialize(mps, CSng(-9999), outCourants)

      Dim flow2DNames As List(Of String) = Nothing
      Dim vel2DNames As List(Of String) = Nothing
      Dim v1dn As String = ""

      ' Only the dataset names are used. The profile index is passed as 0 and any index returned
      ' is discarded, since whole time series are read.
      Me._velNames.Get2D(0, vel2DNames, 0)
      Me._wsNames.Get2D(0, flow2DNames, 0)
      Me._vel1DChanNames.Get1D(0, v1dn, 0)

      'Get Depth Time Series()()
      Dim clipDepths()() As Single = Nothing
      ' Depths per map point and time are computed before the tasks start, and the tasks only read
      ' them.
      Me._dts.Compute(mps, terrain, clipDepths)

      'Get timesteps
      Dim timeSteps() As Single = Me._result.BaseOutputTimes.ComputeTimeSteps

      Dim courantTasks As New List(Of Task)
      ' A local copy is needed because Visual Basic lambdas cannot use a ByRef parameter. It
      ' refers to the same arrays, so task writes land in the caller's output.
      Dim global_out_courants()() As Single = outCourants

      If Not String.IsNullOrEmpty(v1dn) AndAlso mps.MappedXSISs.Count > 0 Then

        ' Read on the calling thread before the task starts and keyed by cross-section ID.
        Dim xsChannelVelocities = Me.ReadMappedXSTimeseries(mps, v1dn, Me._colCache)

        courantTasks.Add(Task.Factory.StartNew(Sub()
                                                 Me.ComputeCourant1DChannelTimeSeries(mps, timeSteps, xsChannelVelocities, clipDepths, global_out_courants)
                                               End Sub))

      End If

      If Not vel2DNames.IsNullOrEmpty AndAlso
        Not flow2DNames.IsNullOrEmpty AndAlso
        mps.HasMapped2DCells Then

        Dim meshTimeSteps As New Dictionary(Of Integer, Single())
        For Each idx In mps.AllMappedMeshIndexes
          meshTimeSteps(idx) = Me._result.Geometry.D2FlowArea.GetMeshComputationTimestepSeconds(idx)
        Next

        Dim vels = Me.ReadMappedAndConnected2DFaceTimeseries(mps, vel2DNames, Me._colCache)
        ' Keyed by mesh index, then by face or cell index, each entry holding one value per time.
        Dim wss = Me.ReadMappedAndConnected2DCellTimeseries(mps, flow2DNames, Me._colCache)

        courantTasks.Add(Task.Factory.StartNew(Sub()
                                                 Me.ComputeCourantTimeSeries(vels, wss, meshTimeSteps, mps, clipDepths, global_out_courants)
                                               End Sub))

      End If

      ' Both tasks must finish before returning, or the caller could read a partly filled output.
      ' WaitAll also rethrows a task's failure as an AggregateException.
      Task.WaitAll(courantTasks.ToArray)

    End Sub
    ''' <summary>
    ''' Same per-surface formula as the single-profile renderer, repeated for each output time i.
    ''' Velocity and depth series are indexed by the same i, so each must have at least as many
    ''' entries as timesteps.
    ''' </summary>
    Private Sub ComputeCourant1DChannelTimeSeries(mps As RASGeometryMapPoints, timesteps As Single(), xsChannelVelocities As Dictionary(Of Integer, Single()), clipPixelDepths As Single()(), outCourants As Single()())

      Dim xsInterpSurface = Me._geometry.XSInterpolationSurface

      'Prime XS Table Features Collection
      Dim xstFeatures = Me._geometry.XS.FeatureTable

      'Pre-Load XS Lengths for Courant
      xsInterpSurface.EnsureLengthsForCourant()

      System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface As MappedXSIS)

                                                                 Dim xsisID = interpSurface.ID
                                                                 Dim xsIDUp = Me._XSIS.GetUpstreamXSID(xsisID)
                                                                 Dim xsIDDown = Me._XSIS.GetDownstreamXSID(xsisID)

                                                                 Dim len As Single = CSng(xsInterpSurface.GetLengthsForCourant(xsisID))
                                                                 Dim uvelsTS = xsChannelVelocities(xsIDUp)
                                                                 Dim dvelsTS = xsChannelVelocities(xsIDDown)

                                                                 For i = 0 To timesteps.Count - 1
                                                                   Dim xst = timesteps(i)
                                                                   Dim u = uvelsTS(i)
                                                                   Dim d = dvelsTS(i)
                                                                   Dim center As Single = (u + d) / 2.0F

                                                                   Dim xstCV As Single = xst * center / len

                                                                   For Each mp In interpSurface.MapPoints
                                                                     If clipPixelDepths(mp.Index)(i) <= 0 Then Continue For

                                                                     outCourants(mp.Index)(i) = xstCV
                                                                   Next
                                                                 Next

                                                               End Sub)


    End Sub

    ''' <summary>
    ''' For each mapped mesh, computation step and mapped cell, takes the largest |face velocity| ×
    ''' step / centre spacing over the cell's faces. The maximum starts at 0, so the result is never
    ''' negative. Example: faces giving 0.2, 0.7 and 0.4 yield 0.7 for each wet map point of that
    ''' cell at that step.
    ''' </summary>
    Protected Sub ComputeCourantTimeSeries(meshFaceVelocityTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())),
                                            meshCellWSELTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())),
                                            meshTimeSteps As Dictionary(Of Integer, Single()),
                                            mps As RASGeometryMapPoints, clipDepths As Single()(), outCourants()() As Single)

      For Each pair In mps.JoinedMappedMeshes()

        Dim meshIdx = pair.Key
        Dim joined = pair.Value
        Dim flatMap = joined.Item1
        Dim slopMap = joined.Item2
        Dim mesh = Me._d2FlowArea.Meshes(meshIdx)

        'Get mesh results for this timestep.
        Dim timeSteps = meshTimeSteps(meshIdx)
        Dim wsels = meshCellWSELTimeSeries(meshIdx)
        Dim faceVelocity = meshFaceVelocityTimeSeries(meshIdx)

        ' The loop runs over this mesh's computation steps and uses i for the velocity and depth
        ' series as well, so those must be at least as long.
        For i = 0 To timeSteps.Count - 1
          Dim timeSeconds = timeSteps(i)

          For Each cellmap In mps.AllMappedCells(meshIdx)
            Dim cellIdx = cellmap.Index
            Dim cell = mesh.Cell(cellIdx)

            Dim max As Single = 0.0F

            For Each faceIdx In cell.Faces
              Dim face = mesh.Faces(faceIdx)
              Dim wc = mesh.Cell(face.cellA)
              Dim lv = faceVelocity(faceIdx)(i)
              Dim dx As Single = wc.Point.DistanceTo(mesh.Cell(face.cellB).Point)
              max = System.Math.Max(Math.Abs(lv) * timeSeconds / dx, max)
            Next

            For Each mp In cellmap.MapPoints
              ' Dry slots are written with -9999 here, not just left as initialised.
              If clipDepths(mp)(i) > 0 Then
                outCourants(mp)(i) = max
              Else
                outCourants(mp)(i) = -9999
              End If

            Next

          Next
        Next

      Next

    End Sub

  End Class


End Namespace
