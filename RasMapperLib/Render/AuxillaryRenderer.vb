' Maps one results variable other than water surface from a RAS results HDF file onto map points,
' one time-step profile at a time. The constructor resolves the variable's dataset paths and
' parses the 2D layout once. ComputeVariable fills depths first, then writes values from 1D cross
' sections, then storage areas, then 2D meshes, so a later source overwrites an earlier one at a
' shared point. The 2D step branches on whether values sit at cells, faces, subcells or subfaces.
' Shared helpers read subgrid initial bed elevations and areas, and a time-series routine repeats
' the single-step computation for every profile.
Option Strict On
Option Explicit On

Imports H5Assist.VB
Imports RasMapperLib.Mapping
Imports Utility.Buffers
Imports Utility.Extensions

Namespace Render

    ''' <summary>
    ''' Each instance renders one auxiliary variable. Dataset paths and the 2D layout are fixed at
    ''' construction, while the profile and map points vary with each ComputeVariable call.
    ''' </summary>
    Public Class AuxillaryRenderer
        Inherits Renderer

        ''' <summary>
        ''' Water-surface dataset paths, read in the 2D branch alongside the variable's own values.
        ''' </summary>
        Private _wsNames As Names
        ''' <summary>
        ''' The variable's paths are one cross-section path, one storage-area path and one 2D path
        ''' per flow area. The subcell branch may rewrite the 2D entries in place.
        ''' </summary>
        Private _auxNames As Names
        ''' <summary>
        ''' Row cache over the results file, used for every dataset row read by this renderer.
        ''' </summary>
        Private _rowCache As H5Assist.Caching.VB.H5RowCache(Of Single)
        ''' <summary>
        ''' Supplies per-point depths. In the 1D and storage-area paths, points whose depth is not
        ''' above zero keep their earlier value.
        ''' </summary>
        Private _dr As DepthRenderer
        ''' <summary>
        ''' Layout of the 2D variable, parsed from the first flow area's dataset. It is Nothing when
        ''' there is no 2D path or parsing fails, and then ComputeVariable skips all 2D work.
        ''' </summary>
        Private _d2MapParams As Generic2DMapParameters
        ''' <summary>
        ''' Sticky flag. Once a Bed Elevation path has been rewritten to Bed Change, later calls
        ''' must still treat values as change, because the rewritten names no longer contain Bed
        ''' Elevation.
        ''' </summary>
        Private _subcellBedChange As Boolean

        ''' <summary>
        ''' This subroutine is the SINGLE STEP Renderer.  'Single step' meaning compute
        ''' one variable at one profile.  In the loop of computations, you must 
        ''' probably need to use the more basic constructor and build your own loop.
        ''' </summary>
        Public Shared Sub Compute(map As RASResultsMap,
                                  varName As String,
                                  profile As Integer,
                                  mps As RASGeometryMapPoints,
                                  terrain As Single(),
                                  ByRef values As Single(),
                                  Optional ByRef vx As Single() = Nothing,
                                  Optional ByRef vy As Single() = Nothing,
                                  Optional ByVal cache As H5Assist.Caching.VB.CacheCollection = Nothing)

            ' Construction opens the results file to parse the 2D parameters, so each call pays
            ' that setup cost again.
            Dim obj As New AuxillaryRenderer(map, varName, cache)
            obj.ComputeVariable(profile, mps, terrain, values, vx, vy)

        End Sub

        Public Sub New(ByVal map As RASResultsMap, varName As String, Optional ByVal cache As H5Assist.Caching.VB.CacheCollection = Nothing)
            MyBase.New(map.Results, cache, True, False)

            _wsNames = GetWaterSurfaceDatasetNames()
            'Throw new validation warning
            _wsNames.Validate(_hdfFilename)

            'Actual data names for the current variable/map
            _auxNames = New Names()
            ' Paths come from the output block for the results' hydraulic compute method, so one
            ' variable name can resolve to different datasets per method.
            _auxNames.Profile1D = map.OutputBlock.GetXSDatasetPath(map.Results.HydraulicComputeMethod, varName)
            _auxNames.ProfileSA = map.OutputBlock.GetSADatasetPath(map.Results.HydraulicComputeMethod, varName)
            Dim p2Drelative As New List(Of String)
            For i = 0 To _d2FlowAreaNames.Count - 1
                ' One path is added per flow area, kept in _d2FlowAreaNames order.
                p2Drelative.Add(map.OutputBlock.Get2DDatasetPath(map.Results.HydraulicComputeMethod, _d2FlowAreaNames(i), varName))
            Next
            _auxNames.Profile2D = p2Drelative
            'Throw new validation warning
            _auxNames.Validate(_hdfFilename)

            ' _cache comes from the base class, and the depth renderer below is given the same
            ' cache collection.
            _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
            _dr = New DepthRenderer(map.Results, cache, 0)

            Using h5 As New H5Reader(_hdfFilename)
                Try
                    ' Only the first flow area's dataset is parsed. Its location, orientation,
                    ' coverage and interpolation flag are then applied to every mesh.
                    If _auxNames.Profile2D.IsNullOrEmpty() OrElse Not Generic2DMapParameters.Parse(h5, _auxNames.Profile2D(0), _d2MapParams) Then _d2MapParams = Nothing
                Catch ex As Exception
                    ' Any read or parse failure here is reported with the map's name.
                    Throw New Exception("Error loading map: " & map.Name)
                End Try
            End Using


        End Sub

        ''' <summary>
        ''' Applies the same three gating tests as the 2D branch of ComputeVariable. It then reopens
        ''' the file and parses the parameters afresh rather than using _d2MapParams.
        ''' </summary>
        Public Function VariableUsesVXVY(ByVal mps As RASGeometryMapPoints) As Boolean
            If _auxNames.Profile2D.IsNullOrEmpty() = False AndAlso _wsNames.Profile2D.IsNullOrEmpty() = False AndAlso mps.HasMapped2DCells() Then
                Using h5 As New H5Reader(_hdfFilename)
                    Dim d2map As Generic2DMapParameters = Nothing
                    If Generic2DMapParameters.Parse(h5, _auxNames.Profile2D(0), d2map) Then
                        ' Only face-normal data returns True. Face scalars, cells, subcells and
                        ' subfaces return False.
                        Return (d2map.Location = Location.Face AndAlso d2map.Orientation = Orientation.Normal)
                    End If
                    Return False
                End Using
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Values are indexed by map-point input index. vx and vy are reallocated only in the face
        ''' branch and are otherwise left as passed.
        ''' </summary>
        Public Sub ComputeVariable(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef values As Single(), ByRef vx As Single(), ByRef vy As Single())
            ' These two sentinel profile indices stand for max and min profiles, which this
            ' renderer rejects.
            If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                Throw New ArgumentException("[EXPERIMENTAL VARIABLE] RAS only supports auxillary variables for time-series data, not max/min profiles.")
            End If
            ' Every point starts at -9999, which remains wherever no source below writes a value.
            ArraySetAllVB(values, -9999.0F, mps.InputCount)
            ' Depths come first because the 1D and storage-area writes are gated on them, and the
            ' 2D helpers receive them too.
            Dim depths As Single() = Nothing
            'norm vels MUST handle mult shear stresses ... so we need depths and 2D norm vels

            _dr.Compute(profile, mps, terrain, depths, False)

            ' Sources run in the order 1D, storage area, 2D. A point reached by more than one
            ' source keeps the last write.
            If String.IsNullOrEmpty(_auxNames.Profile1D) = False AndAlso mps.MappedXSISs.Count > 0 Then
                Me.ComputeVariableInternal1D(_auxNames.Profile1D, profile, mps, _rowCache, depths, values)
            End If
            If String.IsNullOrEmpty(_auxNames.ProfileSA) = False AndAlso mps.MappedSAs.Count > 0 Then
                Me.ComputeVariableInternalSA(_auxNames.ProfileSA, profile, mps, _rowCache, depths, values)
            End If

            ' 2D work needs both the variable's and the water surface's 2D paths, plus at least
            ' one mapped cell.
            If _auxNames.Profile2D.IsNullOrEmpty() = False AndAlso _wsNames.Profile2D.IsNullOrEmpty() = False AndAlso mps.HasMapped2DCells() Then
                Using h5 As New H5Reader(_hdfFilename)
                    ' Returning here leaves the 1D and storage-area results already in values.
                    If _d2MapParams Is Nothing Then Exit Sub
                    '################ Get the Water surface first
                    '#### We will need resampled cell values
                    Dim mappedMeshProfVals As Single()() = Me.ReadMappedMeshProfile(_wsNames.Profile2D, profile, _rowCache, mps)

                    ' Both reads are arranged per mesh, then per element. A mesh entry may be
                    ' Nothing, as the cell loop checks.
                    Dim mappedMeshProf As Single()() = Me.ReadMappedMeshProfile(_auxNames.Profile2D, profile, _rowCache, mps)

                    If _d2MapParams.Location = Location.Cell Then

                        For iMesh = 0 To mappedMeshProf.Length - 1
                            If mappedMeshProf(iMesh) IsNot Nothing Then
                                Dim mesh As MeshFV2D = _d2FlowArea.Mesh(iMesh)
                                For iCell = 0 To mappedMeshProf(iMesh).Length - 1

                                    Dim minElev As Single = mesh.Cell(iCell).MinimumElevation
                                    Dim WL As Single = mappedMeshProf(iMesh)(iCell)
                                    Dim depth As Single = WL - minElev

                                    ' Real cells keep the value as read; only virtual cells are
                                    ' overwritten below.
                                    If mesh.CellIsVirtual(iCell) = False Then
                                        Continue For
                                    End If

                                    ' A virtual cell takes the value of the cell across its first
                                    ' face. For example, if that face joins cells 57 and 12 and
                                    ' the virtual cell is 57, it copies cell 12's value.
                                    Dim faceIdx As Integer() = mesh.CellFaces(iCell)
                                    Dim mirrorCell As Integer
                                    If mesh.Faces(faceIdx(0)).cellA = iCell Then
                                        mirrorCell = mesh.Faces(faceIdx(0)).cellB
                                    Else
                                        mirrorCell = mesh.Faces(faceIdx(0)).cellA
                                    End If

                                    mappedMeshProf(iMesh)(iCell) = mappedMeshProf(iMesh)(mirrorCell)
                                Next
                            End If
                        Next

                        ' Coverage and CanInterpolate come from the parsed parameters; depths are
                        ' passed through to the helper.
                        ComputeFromCellValues(mps, mappedMeshProf, mappedMeshProfVals, values, _d2MapParams.Coverage, _d2MapParams.CanInterpolate, depths)
                    ElseIf _d2MapParams.Location = Location.Face Then

                        ' Fresh arrays sized to the point count are allocated for any face layout,
                        ' though only the Normal orientation hands them to a helper.
                        ReDim vx(values.Count - 1)
                        ReDim vy(values.Count - 1)

                        ' A face orientation other than Normal or Scalar writes nothing further.
                        If _d2MapParams.Orientation = Orientation.Normal Then
                            ComputeFromFaceNormalValues(mps, mappedMeshProf, mappedMeshProfVals, _d2MapParams.Coverage, depths, vx, vy, values)
                        ElseIf _d2MapParams.Orientation = Orientation.Scalar Then
                            ComputeFromFaceScalarValues(mps, mappedMeshProf, mappedMeshProfVals, _d2MapParams.Coverage, values, depths)
                        End If
                    ElseIf _d2MapParams.Location = Location.SubCell Then
                        'we need WS + Values in subcells and also variable at cell center ...
                        '   special case for bed change ... output from RAS is delta from initial bed
                        '   to get actual elev we must add initial bed elevation.
                        'Also ... for some sediment variables, output is only at sub areas where
                        '   bed is changing.  In RAS4x and Mapper, both of these produce '-9999' when
                        '   the area is not changing.  For display, these regions will show hyrdaulic
                        '   water depth.  This can confuse the user as sediment depth which is bed change
                        '   does not always match hydraulic depth.
                        Dim SubIterOutputMeshDatasets As List(Of String) = Nothing
                        Dim SedInPlanDatasetPath As String = Nothing

                        Dim initialBed As Single()()()
                        Dim subCellVals As Single()()()
                        Dim isBedChange As Boolean

                        ' The Hydraulic variant takes per-cell lengths from each mapped mesh's
                        ' volume-elevation info table. Other subcell data takes one uniform length
                        ' from the sediment run parameters. Exactly one of the two is set, which
                        ' is the pairing ReadSubcellElevations accepts.
                        If _d2MapParams.HDFDataset.Contains("Hydraulic") = True Then
                            SubIterOutputMeshDatasets = New List(Of String)
                            Dim tmpMeshIndexes As List(Of Integer)
                            If mps IsNot Nothing Then
                                tmpMeshIndexes = mps.AllMappedMeshIndexes.ToList()
                            Else
                                tmpMeshIndexes = Enumerable.Range(0, _d2FlowAreaNames.Count).ToList()
                            End If
                            For Each im In tmpMeshIndexes
                                Dim meshName As String = _result.Geometry.D2FlowArea.GetFeatureName(im)
                                ' The path is built from the feature name of the absolute mesh
                                ' index, so the list follows tmpMeshIndexes order.
                                Dim p2d As String = "Geometry/2D Flow Areas/" & meshName
                                SubIterOutputMeshDatasets.Add(p2d & "/Cells Volume Elevation Info")
                            Next
                        Else
                            SedInPlanDatasetPath = "Plan Data/Sediment/Sediment Run Parameters"
                        End If

                        '### storing the initial bed info
                        subCellVals = Nothing
                        initialBed = Nothing
                        ' Starts from the sticky flag, because an earlier call may already have
                        ' renamed the paths.
                        isBedChange = _subcellBedChange

                        For i = 0 To _auxNames.Profile2D.Count - 1
                            Dim ds2 = _auxNames.Profile2D(i)
                            Dim parts = ds2.Split("/"c)
                            ' Only the final path segment is tested and replaced. For example, a
                            ' path ending in "Subcell Bed Elevation" becomes one ending in
                            ' "Subcell Bed Change".
                            If parts.Last().Contains("Bed Elevation") Then
                                parts(parts.Length - 1) = parts.Last().Replace("Bed Elevation", "Bed Change")
                                ds2 = String.Join("/"c, parts)
                                ' The rewrite is stored in _auxNames, so it persists for every
                                ' later call on this instance.
                                _auxNames.Profile2D(i) = ds2
                                isBedChange = True
                                _subcellBedChange = True
                            End If
                        Next

                        ' True here and False in the subface branch select the two layouts.
                        ' initialBed and subCellVals are filled by reference.
                        ReadMappedMeshProfileSubValues(_auxNames.Profile2D, True, profile, _rowCache, initialBed, subCellVals, mps, SubIterOutputMeshDatasets, SedInPlanDatasetPath)

                        'passing 'initialBed' this is a 3 dim array.
                        '   if initialBed is Nothing (as it is for normal subcell WS) it will be used as output.
                        '   if initialBed is not nothing, it will not be used as output, but represents the 
                        '   initial surface of bed elevations.  So the bedchange can be readily converted to actual
                        '   bed elevation
                        ComputeFromSubCellValues(mps, terrain, initialBed, subCellVals, values, isBedChange)

                    ElseIf _d2MapParams.Location = Location.SubFace Then
                        'we need WS + Values in subfaces

                        Dim SubIterOutputMeshDatasets As List(Of String)
                        ' Subfaces always use per-face area-elevation info tables, never the
                        ' uniform-length attribute.
                        SubIterOutputMeshDatasets = New List(Of String)
                        Dim tmpMeshIndexes As List(Of Integer)
                        If mps IsNot Nothing Then
                            tmpMeshIndexes = mps.AllMappedMeshIndexes.ToList()
                        Else
                            tmpMeshIndexes = Enumerable.Range(0, _d2FlowAreaNames.Count).ToList()
                        End If
                        For Each im In tmpMeshIndexes
                            Dim meshName As String = _result.Geometry.D2FlowArea.GetFeatureName(im)
                            Dim p2d As String = "Geometry/2D Flow Areas/" & meshName
                            SubIterOutputMeshDatasets.Add(p2d & "/Faces Area Elevation Info")
                        Next

                        Dim sfVals As Single()()() = Nothing
                        Dim initialBed As Single()()() = Nothing
                        ' Passing Nothing for the sediment path keeps this call in the
                        ' info-list-only form.
                        ReadMappedMeshProfileSubValues(_auxNames.Profile2D, False, profile, _rowCache, initialBed, sfVals, mps, SubIterOutputMeshDatasets, Nothing)
                        ' The variable counts as a change when its dataset name contains "Change".
                        ' Unlike the subcell branch, no path is rewritten here.
                        ComputeFromSubFaceValues(mps, terrain, initialBed, sfVals, values, _d2MapParams.HDFDataset.Contains("Change"))
                    End If

                End Using
            End If

        End Sub

        ''' <summary>
        ''' Reads the profile's row, which holds one value per cross section, then interpolates
        ''' along each mapped interval between its upstream and downstream cross sections.
        ''' </summary>
        Private Sub ComputeVariableInternal1D(ByVal crossSectionDataset As String, readRow As Integer, ByVal mps As RASGeometryMapPoints, ByVal cache As H5Assist.Caching.VB.H5RowCache(Of Single), ByVal depths As Single(), ByVal values As Single())

            Dim allVals As Single() = cache.EnsureGetRow(crossSectionDataset, readRow)

            For Each centerlineNode In mps.MappedXSISs

                Dim nodeID As Integer = centerlineNode.ID

                Dim up As Integer = _XSIS.GetUpstreamXSID(nodeID)
                Dim down As Integer = _XSIS.GetDownstreamXSID(nodeID)

                Dim upVal As Single = allVals(up)
                Dim downVal As Single = allVals(down)

                For Each Point In centerlineNode.MapPoints
                    Dim depth As Single = depths(Point.Index)
                    If depth > 0 Then
                        ' Point.Z is the upstream weight. With up 10, down 6 and Z 0.25, the
                        ' result is 2.5 + 4.5 = 7.0.
                        values(Point.Index) = upVal * Point.Z + downVal * (1 - Point.Z)
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' Storage-area rows hold one value per area, indexed by area ID, and every wet point of an
        ''' area gets that same value.
        ''' </summary>
        Private Sub ComputeVariableInternalSA(ByVal storageAreaDataset As String, readRow As Integer, ByVal mps As RASGeometryMapPoints, ByVal cache As H5Assist.Caching.VB.H5RowCache(Of Single), ByVal depths As Single(), ByVal values As Single())

            Dim allVals As Single() = cache.EnsureGetRow(storageAreaDataset, readRow)

            For Each SA In mps.MappedSAs

                Dim nodeID As Integer = SA.ID

                Dim val As Single = allVals(nodeID)

                For Each idx In SA.MapPoints
                    Dim depth As Single = depths(idx)
                    If depth > 0 Then values(idx) = val
                Next
            Next

        End Sub

        ''' <summary>
        ''' The result holds one array per map point, each with one value per profile.
        ''' </summary>
        Public Shared Sub ComputeTimeSeries(ByVal res As RASResults,
                                            ByVal g2m As Generic2DMapType,
                                            ByVal mps As RASGeometryMapPoints,
                                            ByVal terrain As Single(),
                                            ByRef pointTimeSeries As Single()(),
                                            Optional ByVal cache As H5Assist.Caching.VB.CacheCollection = Nothing)

            ComputeTimeSeries_InternalInefficient(res, g2m, mps, terrain, pointTimeSeries, cache)

        End Sub

        ''' <summary>
        ''' Reads the initial bed elevations for subcell cell & face.
        ''' </summary>
        ''' <param name="meshInitialElevs">the outer level is subarrays for each mesh of the mesh subset </param>
        Public Shared Function ReadSubcellElevations(meshDatasetCount As Integer,
                                                     isSubcell As Boolean,
                                                     cellsIdxPerMesh As Integer()(),
                                                     result As RASResults,
                                                     infoDSetPerMesh As List(Of String),
                                                     lengthAttributeDataset As String,
                                                     mappedMeshProfVals As Single()(),
                                                     meshIndexes As List(Of Integer),
                                                     ByRef meshInitialElevs As Single()()(),
                                                     Optional outputChangeAsElevation As Boolean = False) As Single()()()

            ' Exactly one of the info list or the length-attribute path must be given. Both
            ' Nothing and both set are rejected.
            If (infoDSetPerMesh Is Nothing AndAlso lengthAttributeDataset Is Nothing) Then
                Throw New ArgumentException("Must pass in an info dataset or a length attribute, but not both")
            End If

            If (infoDSetPerMesh IsNot Nothing AndAlso lengthAttributeDataset IsNot Nothing) Then
                Throw New ArgumentException("Info dataset and length attribute should be mutually exclusive")
            End If


            ' Outer arrays are sized by meshDatasetCount and indexed by absolute mesh index, so
            ' every entry of meshIndexes must be below that count.
            Dim meshProfileValues As Single()()() = New Single(meshDatasetCount - 1)()() {}
            meshInitialElevs = New Single(meshDatasetCount - 1)()() {}
            ' -1 marks the info-table path; the later loop checks it to choose how each element's
            ' values are sliced.
            Dim uniformLength As Integer = -1
            Dim infosPerMesh As New List(Of Integer(,))
            ' Get the initial elevaions

            Using h5 As New H5Reader(result.SourceFilename)
                If infoDSetPerMesh Is Nothing Then

                    If h5.ExistsAsAttribute(lengthAttributeDataset, "Max Subgrid Regions") = False Then
                        Throw New ArgumentException("Provided length dataset does not exist")
                    Else
                        ' uses attribute uniformLength for all cells.
                        Dim attributeVar As String = ""
                        ' The attribute is read into a string and then parsed as an integer.
                        h5.ReadAttributeScalar(lengthAttributeDataset, "Max Subgrid Regions", attributeVar)
                        If Integer.TryParse(attributeVar, uniformLength) = False Then
                            Throw New ArgumentException("Pointed to length attribute is not an integer, or a string of an integer")
                        End If

                        ' Initial elevations are read for every mesh below meshDatasetCount, not
                        ' only those listed in meshIndexes.
                        For meshIdx = 0 To meshDatasetCount - 1

                            Dim areaCount As Integer
                            If isSubcell = True Then
                                areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).NonVirtualCellCount
                            Else
                                areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).FaceCount
                            End If
                            ' Sized by area count and indexed by cell or face index. Only
                            ' requested elements get arrays; the rest stay Nothing.
                            meshInitialElevs(meshIdx) = New Single(areaCount - 1)() {}

                            Dim meshInitElevDset As String = RasMapperLib.Names.ResultsDatasets.UnsteadySedimentBed.TimeSeriesOutput.FlowAreas.GetDataset(result.Geometry.D2FlowArea.GetFeatureName(meshIdx), "Subcell Initial Bed Elevation")
                            Dim allElevLengthInOne = cellsIdxPerMesh(meshIdx)
                            Dim profile0Values As Single() = Nothing
                            h5.ReadRow(meshInitElevDset, 0, profile0Values) ' Reads the first profile for the initial elevations
                            For lineIdx = 0 To allElevLengthInOne.Length - 1
                                Dim checkLength As List(Of Single) = New List(Of Single)
                                Dim cellIndex = allElevLengthInOne(lineIdx)
                                ' Each element owns uniformLength slots starting at index ×
                                ' uniformLength, and reading stops early at -Infinity. With
                                ' uniformLength 4, cell 3 uses slots 12 to 15; a -Infinity in slot
                                ' 14 keeps two values.
                                For i = cellIndex * uniformLength To (cellIndex * uniformLength) + uniformLength - 1
                                    If profile0Values(i) = Single.NegativeInfinity Then
                                        Exit For
                                    End If
                                    checkLength.Add(profile0Values(i))
                                Next
                                meshInitialElevs(meshIdx)(cellIndex) = checkLength.ToArray()
                            Next
                        Next
                    End If
                Else
                    ' Does not add a length check. Reads each cell's length from the RowLenInfo
                    For meshIdx = 0 To meshDatasetCount - 1

                        Dim areaCount As Integer
                        If isSubcell = True Then
                            areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).NonVirtualCellCount
                        Else
                            areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).FaceCount
                        End If

                        Dim infoDSet As String = infoDSetPerMesh(meshIdx)
                        Dim info As Integer(,) = New Integer(0, 0) {}
                        If h5.ExistsAsDataset(infoDSet) = False Then
                            Throw New ArgumentException("Provided info dataset does not exist")
                        Else
                            ' Each info row gives an element's start offset and value count within
                            ' the flattened profile row.
                            h5.ReadDataset(infoDSet, info)
                            ' Added in mesh order starting at 0, so infosPerMesh(meshIdx) lines up
                            ' with the mesh index used later.
                            infosPerMesh.Add(info)
                        End If

                        meshInitialElevs(meshIdx) = New Single(areaCount - 1)() {}

                        Dim meshVolumeTables As List(Of Point2DCollection) = Nothing
                        ' The table type is chosen from the info dataset name; any other name is
                        ' not supported.
                        If infoDSet.Contains("Cells Volume Elevation") Then
                            meshVolumeTables = result.Geometry.D2FlowArea.ReadCellVolumeTables(meshIdx, cellsIdxPerMesh(meshIdx))
                        Else
                            If infoDSet.Contains("Faces Area Elevation") Then
                                meshVolumeTables = result.Geometry.D2FlowArea.ReadFaceAreaTables(meshIdx, cellsIdxPerMesh(meshIdx))
                            Else
                                Throw New NotImplementedException
                            End If
                        End If
                        ' volIdx walks the returned tables in cellsIdxPerMesh order, so table k
                        ' belongs to the k-th requested element.
                        Dim volIdx = 0
                        For Each cellIdx In cellsIdxPerMesh(meshIdx)
                            ' The initial elevations are the table's Y values.
                            meshInitialElevs(meshIdx)(cellIdx) = meshVolumeTables(volIdx).Select(Function(volElev) volElev.Y).ToArray()
                            volIdx = volIdx + 1
                        Next
                    Next
                End If
            End Using ' H5Reader

            ' Profile values are built only for meshes in meshIndexes; other slots stay Nothing.
            For Each meshIdx In meshIndexes
                Dim areaCount As Integer
                If isSubcell = True Then
                    areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).NonVirtualCellCount
                Else
                    areaCount = result.Geometry.D2FlowArea.Mesh(meshIdx).FaceCount
                End If
                meshProfileValues(meshIdx) = New Single(areaCount - 1)() {}

                Dim mappedIdx = 0
                For Each cellIdx In cellsIdxPerMesh(meshIdx)
                    ' -1 means lengths come from infosPerMesh rather than a uniform slot count.
                    If uniformLength = -1 Then
                        Dim [info] = infosPerMesh(meshIdx)
                        Dim startIdx = [info](cellIdx, 0)
                        Dim length = [info](cellIdx, 1)
                        ' A zero length leaves the element Nothing.
                        If length > 0 Then
                            ' Read cell data from the table.
                            Dim readLength As Single() = New Single(length - 1) {}
                            ' BlockCopy offsets and counts are in bytes, hence × 4 for Single.
                            ' Start 10 with length 3 copies bytes 40 to 51.
                            Buffer.BlockCopy(mappedMeshProfVals(meshIdx), startIdx * 4, readLength, 0, readLength.Length * 4)
                            ' Change values become elevations by adding the initial elevation at
                            ' the same position. A change of 0.3 on 101.2 gives 101.5.
                            If outputChangeAsElevation = True Then
                                For i = 0 To readLength.Length - 1
                                    readLength(i) += meshInitialElevs(meshIdx)(cellIdx)(i)
                                Next
                            End If
                            meshProfileValues(meshIdx)(cellIdx) = readLength
                        End If
                    Else ' Calculating cells start idx by -INF. But reading cell data by lengths.
                        ' The uniform path reads up to uniformLength slots and stops at -Infinity,
                        ' the same slicing used for the initial elevations.
                        Dim readLength As List(Of Single) = New List(Of Single)()
                        For i = 0 To uniformLength - 1
                            Dim sampleVal = mappedMeshProfVals(meshIdx)(cellIdx * uniformLength + i)
                            If sampleVal = Single.NegativeInfinity Then
                                Exit For
                            End If
                            If outputChangeAsElevation = True Then
                                sampleVal += meshInitialElevs(meshIdx)(cellIdx)(i)
                            End If
                            readLength.Add(sampleVal)
                        Next
                        meshProfileValues(meshIdx)(cellIdx) = readLength.ToArray()
                    End If
                    mappedIdx += 1
                Next
            Next
            Return meshProfileValues
        End Function

        ''' <summary>
        ''' For each requested cell, returns band areas from its volume-elevation table, with the
        ''' cell's surface area as the last entry. Results are indexed by position in cellIdxs, not
        ''' by cell index.
        ''' </summary>
        Public Shared Function GetAreasForCellIdxUsingVolumeElev(result As RASResults, meshIdx As Integer, cellIdxs As Integer()) As Single()()
            Dim areasPerCell As Single()() = New Single(cellIdxs.Length - 1)() {}

            Using h5 As New H5Reader(result.SourceFilename)
                Dim meshVolumeTables = result.Geometry.D2FlowArea.ReadCellVolumeTables(meshIdx, cellIdxs)
                Dim theMeshSurfaceAreas = result.Geometry.D2FlowArea.ReadCellSurfaceArea(h5, result.Geometry.D2FlowArea.GetFeatureName(meshIdx), cellIdxs)

                For iTable = 0 To meshVolumeTables.Count - 1
                    Dim volTable = meshVolumeTables(iTable)
                    ' A Nothing table leaves that cell's entry Nothing.
                    If volTable IsNot Nothing Then
                        Dim areas As Single() = New Single(volTable.Count - 1) {}
                        ' Each entry is the X change over the Y change between consecutive table
                        ' points. For example, X rising from 100 to 160 across Y from 10.0 to 10.5
                        ' gives 120.
                        For iStep = 0 To areas.Length - 2
                            ' Dont do trapzoidal rule here, just cells means.
                            areas(iStep) = CSng((volTable(iStep + 1).X - volTable(iStep).X) / (volTable(iStep + 1).Y - volTable(iStep).Y))
                        Next

                        ' The final slot, past the last band, takes the cell's surface area read
                        ' from the file.
                        areas(areas.Length - 1) = theMeshSurfaceAreas(iTable)
                        areasPerCell(iTable) = areas
                    End If
                Next
            End Using 'H5REader

            Return areasPerCell
        End Function


        ''' <summary>
        ''' Reads subcell areas from the first row of the sediment output. It uses the same
        ''' uniform-length slicing, ended by -Infinity, as the initial bed elevations.
        ''' </summary>
        Public Shared Function GetAreaForCellIdxFromPropertyTable(result As RASResults, meshIdx As Integer, cellIdxs As Integer()) As Single()()
            Dim areasPerCell As Single()() = New Single(cellIdxs.Length - 1)() {}

            Dim subCellAreaX3Dset = RasMapperLib.Names.ResultsDatasets.UnsteadySedimentBed.TimeSeriesOutput.FlowAreas.GetDataset(result.Geometry.D2FlowArea.GetFeatureName(meshIdx), "Subcell Area")

            Dim slenDataset = "Plan Data/Sediment/Sediment Run Parameters"
            Dim uniformLength As Integer

            Dim attributeVar As String = ""

            Using h5 As New H5Reader(result.SourceFilename)
                h5.ReadAttributeScalar(slenDataset, "Max Subgrid Regions", attributeVar)
                ' If the attribute does not parse, uniformLength stays 0 and every entry is left
                ' Nothing.
                Integer.TryParse(attributeVar, uniformLength)
                If uniformLength > 0 Then
                    Dim theMeshSurfaceAreas As Single() = Nothing
                    h5.ReadRow(subCellAreaX3Dset, 0, theMeshSurfaceAreas)
                    For lineIdx = 0 To cellIdxs.Length - 1
                        Dim checkLength As List(Of Single) = New List(Of Single)
                        Dim cellIndex = cellIdxs(lineIdx)
                        For i = cellIndex * uniformLength To (cellIndex * uniformLength) + uniformLength - 1
                            If theMeshSurfaceAreas(i) = Single.NegativeInfinity Then
                                Exit For
                            End If
                            checkLength.Add(theMeshSurfaceAreas(i))
                        Next
                        ' Stored by position in cellIdxs, not by cell index.
                        areasPerCell(lineIdx) = checkLength.ToArray()
                    Next
                End If

            End Using 'H5REader

            Return areasPerCell
        End Function

        ''' <summary>
        ''' Builds a points × profiles table by running the single-step Compute once per profile and
        ''' transposing the results.
        ''' </summary>
        Private Shared Sub ComputeTimeSeries_InternalInefficient(ByVal res As RASResults,
                                                                 ByVal g2m As Generic2DMapType,
                                                                 ByVal mps As RASGeometryMapPoints,
                                                                 ByVal terrain As Single(),
                                                                 ByRef pointTimeSeries As Single()(),
                                                                 Optional cache As H5Assist.Caching.VB.CacheCollection = Nothing)


            Dim nRows As Integer = res.ProfileCount

            ' Each point gets an array of ProfileCount values, filled one column per profile.
            ReDim pointTimeSeries(mps.InputCount - 1)
            For i = 0 To mps.InputCount - 1
                Dim line(nRows - 1) As Single
                pointTimeSeries(i) = line
            Next

            ' One map is shared across all profiles, but Compute still builds a new renderer on
            ' each pass.
            Dim map As New RASResultsMap(res, g2m)

            For profile = 0 To nRows - 1
                Dim pValues As Single() = Nothing
                ' g2m.HDF5Dataset serves as the variable name, and the vector components are not
                ' kept.
                Compute(map, g2m.HDF5Dataset, profile, mps, terrain, pValues, Nothing, Nothing, cache)
                For i = 0 To pValues.Count - 1
                    pointTimeSeries(i)(profile) = pValues(i)
                Next
            Next

        End Sub

    End Class

End Namespace
