' Builds an initial-conditions snapshot for a target geometry by sampling a finished result at one
' profile index, then writes that snapshot into an HDF5 file through an H5Writer.
' ComputeFromExistingResult first runs the result's post-processing. Then, for each 2D mesh, each
' cross section and each storage area, it converts target-geometry points into the result
' geometry's pixel space with MapPixels and asks a water-surface renderer and a velocity renderer
' for values there. The sampled arrays go to the private constructor, so instances come only from
' that function. Save reads them back by mesh index, which must line up with the geometry's 2D
' flow area order.
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports RasMapperLib.Mesh
Imports RasMapperLib.Render
Imports RowColCurvilinear
Imports System.Drawing
Imports System.IO.Compression
Imports Geospatial.Features
Public Class InitialConditionState


  ''' <summary>
  ''' Target geometry; Save takes the mesh group names from its D2FlowArea feature names.
  ''' </summary>
  Public Geometry As RASGeometry

  Public CrossSectionWaterSurfaces() As Single
  Public CrossSectionFlows() As Single
  Public StorageAreaWaterSurfaces() As Single
  ''' <summary>
  ''' One array per 2D flow area, indexed by mesh number, each holding one water surface per cell in
  ''' cell order.
  ''' </summary>
  Public MeshCellWaterSurfaces()() As Single
  ''' <summary>
  ''' One array per 2D flow area, each holding one face-normal velocity per face; a face is 0 where
  ''' a velocity or normal component was -9999.
  ''' </summary>
  Public MeshFaceVelocities()() As Single


  ''' <summary>
  ''' Private, so instances come only from ComputeFromExistingResult; the arrays are stored as
  ''' passed.
  ''' </summary>
  Private Sub New(geo As RASGeometry, xsws() As Single,
                  xsf() As Single, saws() As Single, cellws()() As Single,
                 facevel()() As Single)
    Me.Geometry = geo
    Me.CrossSectionWaterSurfaces = xsws
    Me.CrossSectionFlows = xsf
    Me.StorageAreaWaterSurfaces = saws
    Me.MeshCellWaterSurfaces = cellws
    Me.MeshFaceVelocities = facevel
  End Sub


  ''' <summary>
  '''  This function will read the max water surfaces and velocities from the given plan,
  ''' and apply them to the given geometry, thereby creating an initial conditions state
  ''' </summary>
  Public Shared Function ComputeFromExistingResult(result As RASResults, pfIdx As Integer, forGeometry As RASGeometry) As InitialConditionState

    Try
      ' Post-processing runs before the renderers below are created, because they read from this
      ' result.
      result.GetPostProcessor().EnsurePostProcess(Nothing)
      Dim wsr As WaterSurfaceRenderer = New WaterSurfaceRenderer(result, Nothing, 0)
      Dim vr As VelocityRenderer = New VelocityRenderer(result, Nothing)

      ' Sized to the target's 2D flow area count; with no flow area the upper bound is -1, giving
      ' an empty array rather than Nothing, so Save sees Length 0 and writes no meshes.
      Dim meshWSECells()() As Single = New Single(If(forGeometry.D2FlowArea IsNot Nothing, forGeometry.D2FlowArea.FeatureCount, 0) - 1)() {}
      Dim meshVelFaces()() As Single = New Single(If(forGeometry.D2FlowArea IsNot Nothing, forGeometry.D2FlowArea.FeatureCount, 0) - 1)() {}

      If forGeometry.D2FlowArea IsNot Nothing AndAlso forGeometry.D2FlowArea.FeatureCount > 0 Then

        For meshIdx As Integer = 0 To forGeometry.D2FlowArea.FeatureCount - 1

          Dim m As Integer = meshIdx
          Dim mesh As MeshFV2D = forGeometry.D2FlowArea.Mesh(m)

          'For each cell, map the center into pixel space
          Dim cellPoints = New PointMs
          ' Cell centers are collected in cell index order, so the returned elevations line up
          ' with cell indices.
          For cellIdx = 0 To mesh.CellCount - 1
            Dim c = mesh.Cell(cellIdx)
            cellPoints.Add(c.Point.ToPointM)
          Next

          ' The points are in target-geometry coordinates; MapPixels moves them into the result
          ' geometry's pixel space, which the renderers sample.
          Dim cellMapPoints = result.Geometry.MapPixels(cellPoints)

          'Same for face centers
          Dim facePoints = New PointMs
          For faceIdx = 0 To mesh.FaceCount - 1
            ' Each face is the segment between its facepoints fpA and fpB, and its midpoint is the
            ' sampling location.
            Dim pt1 As Point2Double = mesh.FacePoints(mesh.Faces(faceIdx).fpA).Point
            Dim pt2 As Point2Double = mesh.FacePoints(mesh.Faces(faceIdx).fpB).Point

            ' For example, facepoints (0,0) and (10,4) give the midpoint (5,2).
            Dim midPoint As New PointM((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2)

            facePoints.Add(midPoint)
          Next
          Dim faceMapPoints = result.Geometry.MapPixels(facePoints)

          'At each face, retrieve the WSE and the terran height.
          'We need to retrieve the terrain height here, since the velocity is dependent on it.
          Dim elevations() As Single = Nothing
          Dim faceWSECells() As Single = Nothing
          ' Samples the water surface at the cell centers; elevations receives one value per cell
          ' and becomes this mesh's cell water-surface entry.
          wsr.Compute(pfIdx, cellMapPoints, elevations, Nothing, faceWSECells)

          ' Terrain is sampled at the unmapped face midpoints in the target geometry and passed to
          ' the velocity renderer with the mapped points.
          Dim terr = forGeometry.Terrain.ComputePointElevations(facePoints, True)

          Dim faceVelX() As Single = Nothing
          Dim faceVelY() As Single = Nothing
          Dim elevationsForVel() As Single = Nothing
          Dim faceDepth() As Single = Nothing
          Dim faceWSE() As Single = Nothing
          vr.Compute(pfIdx, faceMapPoints, terr, faceVelX, faceVelY, elevationsForVel, faceDepth)

          'Dot the velocity with the face normal to compute the normal velocity
          mesh.EnsureFaceNormals()
          ' One slot per returned velocity, so one per face; a slot the loop does not set stays 0.
          Dim velFaces(faceVelX.Count - 1) As Single
          For faceIdx = 0 To velFaces.Length - 1
            Dim normal = mesh.FaceNormal(faceIdx)
            ' The projection is taken only when no velocity or normal component equals -9999.
            If faceVelX(faceIdx) <> -9999 AndAlso faceVelY(faceIdx) <> -9999 AndAlso normal.X <> -9999 AndAlso normal.Y <> -9999 Then
              ' Projects the velocity onto the face normal; for example, velocity (3,4) with
              ' normal (0,1) gives 4.
              velFaces(faceIdx) = faceVelX(faceIdx) * normal.X + faceVelY(faceIdx) * normal.Y
            End If
          Next

          'Load the WSE and the velocities into container arrays
          meshWSECells(meshIdx) = elevations
          meshVelFaces(meshIdx) = velFaces


        Next
      End If

      'Compute cross sections
      Dim xsFlow() As Single = Nothing
      Dim xsWSE() As Single = Nothing
      ' Cross sections are sampled only when both a river and at least one cross section exist;
      ' otherwise xsWSE and xsFlow stay Nothing and Save writes no cross-section group.
      If forGeometry.River IsNot Nothing AndAlso forGeometry.XS IsNot Nothing AndAlso forGeometry.XS.FeatureCount > 0 Then
        Dim xsPoints = New PointMs
        For xIdx = 0 To forGeometry.XS.FeatureCount - 1
          ReDim xsFlow(forGeometry.XS.FeatureCount - 1)
          ' Intersects this cross-section polyline with the river, and every intersection point
          ' goes into one shared list. A cross section that crosses the river more than once
          ' therefore contributes more than one point.
          Dim sxs = forGeometry.River.SpatialIntersect(forGeometry.XS.GetPolyline(xIdx))
          For Each s In sxs
            xsPoints.Add(s.Point)

          Next

          Dim elevations As List(Of Single()) = Nothing

        Next

        Dim cellMapPoints = result.Geometry.MapPixels(xsPoints)
        Dim faceWSECells() As Single = Nothing
        ' xsWSE receives one water surface per collected intersection point, in the order the
        ' points were added.
        wsr.Compute(pfIdx, cellMapPoints, xsWSE, Nothing, faceWSECells)

      End If

      'Compute storage area
      'Compute WSEL in each storage area and then take the average
      Dim storageWSE As New List(Of Single)
      ' Each storage area adds exactly one entry to storageWSE, in feature order: either an
      ' average or -9999.
      If forGeometry.StorageArea IsNot Nothing AndAlso forGeometry.StorageArea.FeatureCount > 0 Then

        'Create points in each storage area to sample the water-surface
        Dim wseSizes() As Integer = {10000, 100000, 1000000}


        For saIdx = 0 To forGeometry.StorageArea.FeatureCount - 1


          Dim ext = forGeometry.StorageArea.Polygon(saIdx).GetExtent
          Dim computedValue As Boolean = False


          For sizeIdx = 0 To wseSizes.Length - 1

            Dim r = RasterM.ComputeRasterM(wseSizes(sizeIdx), ext)

            Dim samplePts = New PointMs()
            For cIdx = 0 To r.CellCount - 1
              Dim X, I As Integer
              r.Cell2DIndex(cIdx, X, I)
              Dim pt As PointM = r.CellCenter(X, I)

              ' The extent is a rectangle, so cell centers outside the actual polygon are dropped.
              If forGeometry.StorageArea.Polygon(saIdx).Contains(pt) Then
                samplePts.Add(pt)
              End If

            Next

            'Map the sampling points into RASresults pixel space
            Dim ptsMapped = result.Geometry.MapPixels(samplePts)

            Dim elevations() As Single = Nothing
            wsr.Compute(pfIdx, ptsMapped, elevations, Nothing, Nothing)

            'Average up the WSE over the storage area
            Dim t As Single = 0
            Dim c As Integer = 0
            ' A plain mean over the values not equal to -9999; for example, 101, -9999 and 103
            ' average to 102.
            For eleIdx = 0 To elevations.Length - 1
              If elevations(eleIdx) <> -9999 Then
                t += elevations(eleIdx)
                c += 1
              End If
            Next
            If c <> 0 Then
              Dim av As Single = t / c
              storageWSE.Add(av)
              computedValue = True
              ' Stops at the first size that yields at least one value, so later sizes are built
              ' only when needed.
              Exit For
            End If

          Next
          ' If every size failed, -9999 holds this storage area's slot so later indices still
          ' match their features.
          If computedValue = False Then storageWSE.Add(-9999)


        Next
      End If

      Return New InitialConditionState(forGeometry, xsWSE, xsFlow, storageWSE.ToArray, meshWSECells, meshVelFaces)

    Catch ex As Exception
      ' Any exception during sampling returns Nothing, so callers must check the result before
      ' calling Save.
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Writes each non-empty array under groupName; the default ends in a slash because subgroup
  ''' paths are appended directly to it.
  ''' </summary>
  Public Sub Save(h5w As H5Writer, Optional groupName As String = "Event Conditions/Unsteady/Initial Conditions/")

    If Me.MeshCellWaterSurfaces IsNot Nothing AndAlso Me.MeshCellWaterSurfaces.Length > 0 Then
      For meshIdx = 0 To Me.MeshCellWaterSurfaces.Length - 1
        ' Mesh index meshIdx is named after flow area feature meshIdx of Geometry, so the array
        ' order must match the feature order.
        Dim meshStr As String = $"{groupName}2D Flow Areas/{Me.Geometry.D2FlowArea.GetFeatureName(meshIdx).ToString}/"
        h5w.CreateGroup(meshStr)


        Dim meshVelStr As String = meshStr & "Face Velocity"
        ' Creates a one-dimensional dataset sized to the face count, then appends the velocities;
        ' cell water surfaces follow the same pattern.
        h5w.Create1dExtendibleDataset(Of Single)(meshVelStr, Me.MeshFaceVelocities(meshIdx).Length)
        h5w.AddElements(meshVelStr, Me.MeshFaceVelocities(meshIdx), Integer.MinValue)

        Dim meshWSStr = meshStr & "Water Surface"
        h5w.Create1dExtendibleDataset(Of Single)(meshWSStr, Me.MeshCellWaterSurfaces(meshIdx).Length)
        h5w.AddElements(meshWSStr, Me.MeshCellWaterSurfaces(meshIdx), Integer.MinValue)


      Next

    End If

    ' Only the flow array is checked here, yet the water-surface array is written in this block
    ' with its own length.
    If CrossSectionFlows IsNot Nothing AndAlso CrossSectionFlows.Length > 0 Then

      Dim xsstr = $"{groupName}Cross Sections/"
      h5w.CreateGroup(xsstr)

      Dim xsFlowStr = xsstr & "Flow"
      ' Each dataset is one row by N columns, filled with a single row, so each cross section
      ' occupies one column.
      h5w.Create2dExtendibleDataset(Of Single)(xsFlowStr, 1, Me.CrossSectionFlows.Length)
      h5w.AddRow(xsFlowStr, Me.CrossSectionFlows)

      Dim xsWSStr = xsstr & "Water Surface"
      h5w.Create2dExtendibleDataset(Of Single)(xsWSStr, 1, Me.CrossSectionWaterSurfaces.Length)
      h5w.AddRow(xsWSStr, Me.CrossSectionWaterSurfaces)


    End If

    If StorageAreaWaterSurfaces IsNot Nothing AndAlso StorageAreaWaterSurfaces.Length > 0 Then
      Dim saStr = $"{groupName}Storage Areas/"
      h5w.CreateGroup(saStr)

      Dim saWSStr = saStr & "Water Surface"
      ' Created as one row by Count columns, then filled by appending one single-value column per
      ' storage area in index order.
      h5w.Create2dExtendibleDataset(Of Single)(saWSStr, 1, Me.StorageAreaWaterSurfaces.Count)
      For i = 0 To Me.StorageAreaWaterSurfaces.Count - 1
        h5w.AddColumn(saWSStr, {Me.StorageAreaWaterSurfaces(i)})
      Next
    End If

  End Sub

End Class
