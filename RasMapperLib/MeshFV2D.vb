' Holds a two-dimensional finite-volume mesh as cells, faces and face points, and builds it in one
' of four ways: reading an HDF5 mesh group, generating it from a perimeter polygon and cell-centre
' points, taking ready-made arrays, or reading a binary stream written by Stream. The HDF5 path
' reads datasets in a fixed order: cell centres, per-cell face lists, optional cell minimum
' elevations, faces, face interior points, face-point coordinates and per-face-point face lists.
' The generating path runs triangulation, connectivity, face points, breaklines, face collapsing
' and validation in sequence, and returns early when a step reports failure. Each constructor
' records its outcome in _meshCompletionState and _statusMessage. The minimum face length ratio,
' the polygon-contains-cell switch and the plot option lists are shared by every instance.
Imports System.Runtime.InteropServices
Imports H5Assist.VB
Imports Garnemex.Dss
Imports Ras.Mapper
Imports System.Drawing
Imports System.IO
Imports RasMapperLib.Mesh
Imports System.Linq
Imports Geospatial.GDALAssist
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports Utility.SystemTools

<ComVisible(False)>
Partial Public Class MeshFV2D
    Inherits Feature
    Public Const VERSION As String = "1.0"
    Private Const sVersion As String = "Version"
    Private Const sDataDate As String = "Data Date"

    ''' <summary>
    ''' Display names for the plot options built in the shared constructor.
    ''' </summary>
    Private Const sDisableEdgeLines As String = "Disable Mesh Edges"
    Private Const sCellNumbers As String = "Mesh Cell Numbers"
    Private Const sFaceNumbers As String = "Mesh Face Numbers"
    Private Const sFaceMinimumElevation As String = "Mesh Face Minimum Elevation"
    Private Const sFacePointNumbers As String = "Mesh Face Point Numbers"
    Private Const sFaceMidpoints As String = "Mesh Face Midpoints"
    Private Const sRasterizeTin As String = "Rasterize Mesh as TIN"
    Private Const sGraphConnectivity As String = "Mesh Graph (Connectivity)"

    Private Const sCellCount As String = "Cell Count"
    Public Const sCellSurfaceArea As String = "Cells Surface Area"
    Public Const sCellVolumeElevation As String = "Cells Volume Elevation"
    Public Const sFacesAreaElevation As String = "Faces Area Elevation"
    Private Shared ReadOnly _poDisableMeshEdges As PlotOption
    Private Shared ReadOnly _poCellNumbers As PlotOption
    Private Shared ReadOnly _poFaceNumbers As PlotOption
    Private Shared ReadOnly _poFaceMinElev As PlotOption
    Private Shared ReadOnly _poFacePointNumbers As PlotOption
    Private Shared ReadOnly _poRasterizeTIN As PlotOption
    Private Shared ReadOnly _poGraphConnectivity As PlotOption
    Private Shared ReadOnly _poFaceMidpoints As PlotOption

    Public Const DefaultMinFaceLengthRatio As Double = 0.05
    ''' <summary>
    ''' Shared across all meshes, so changing it affects every later mesh in the process;
    ''' TrySetMinFaceLengthRatio and ResetMinFaceLengthRatio are the guarded ways to change it.
    ''' </summary>
    Public Shared ActualMinFaceLengthRatio As Double = DefaultMinFaceLengthRatio
    ''' <summary>
    ''' Accepts only values strictly between 0 and 1. For example, 0.1 is stored and returns True,
    ''' while 0, 1 or a negative value return False and leave the current ratio unchanged.
    ''' </summary>
    Public Shared Function TrySetMinFaceLengthRatio(v As Double) As Boolean
        If v > 0 AndAlso v < 1 Then
            ActualMinFaceLengthRatio = v
            Return True
        End If
        Return False
    End Function

    Public Shared Sub ResetMinFaceLengthRatio()
        ActualMinFaceLengthRatio = DefaultMinFaceLengthRatio
    End Sub

    ''' <summary>
    ''' Read by the generating constructor to choose between ComputeCellStatistics_WithPgonCheck
    ''' followed by ValidatePointInCell, and plain ComputeCellStatistics.
    ''' </summary>
    Public Const DefaultValidatePolygonContainsCell As Boolean = False
    Public Shared ActualValidatePolygonContainsCell As Boolean = DefaultValidatePolygonContainsCell

    ''' <summary>
    ''' The computation of the midpoint face elevation for sloped culverts can be done dynamically
    ''' or can be cached in the FaceMidside class after the initially computation.
    ''' This option allows the cached midpoint elevations to be computed and cached when the hdf file is initially read.
    ''' This is never recomputed when the mesh face flow geometries are changed. It is then only saved to the hdf file and not recomputed
    ''' on the next hdf file load. 
    ''' </summary>
    Public Shared USE_FACE_MIDSIDE_CACHING As Boolean = False

    Private Const EXTERNAL_FACE_SPLITTING As Boolean = True

    Public Const DefaultMannN As Single = 0.06
    ''' <summary>
    ''' Unit-dependent lengths returned by MinAllowedFaceLength; MinFaceLenUS is also the starting
    ''' value of _filterToleranceTIN.
    ''' </summary>
    Public Const MinFaceLenSI As Double = 0.003
    Public Const MinFaceLenUS As Double = 0.01

    Public FacePoints As New List(Of FacePoint)
    Public Faces As New List(Of Face)
    ''' <summary>
    ''' Left unset by the field declaration; each constructor either sizes it with ReDim or assigns
    ''' it.
    ''' </summary>
    Private _cells As Cell()
    Private _extent As Extent
    Private _perimeter As Polygon
    Private _statusMessage As String
    Private _badIndexes As New List(Of Integer)
    Private _meshCompletionState As MeshStatus
    Public FatalPerimeterError As Boolean = False
    Private _cellMaximumAreaIndex As Integer
    Private _cellMinimumAreaIndex As Integer
    Private _cellMaximumArea As Single
    Private _cellMinimumArea As Single
    Private _cellAverageArea As Single
    Private _cellsTotalArea As Double
    ''' <summary>
    ''' Becomes True only when the HDF5 cell minimum elevation dataset exists and is read.
    ''' </summary>
    Private _cellMinimumElevationSet As Boolean = False
    Public SquareCells As BitArray
    ''' <summary>
    ''' Although ReadOnly, it can be reassigned inside constructors. The generating and import
    ''' constructors replace it with GetFilterTolerance, while the HDF5 and stream paths keep
    ''' MinFaceLenUS.
    ''' </summary>
    Private ReadOnly _filterToleranceTIN As Double = MinFaceLenUS
    Public Const DefaultPixelRenderingCutoff As Integer = 5
    Public Shared PixelRenderingCutoff As Integer = DefaultPixelRenderingCutoff
    ''' <summary>
    ''' The generating constructor sends its timing and buffer-failure messages here, not to its
    ''' reporter argument. ConstructFromHDF5 declares a local with the same name, which hides this
    ''' field.
    ''' </summary>
    Private _progressReporter As ProgressReporter = ProgressReporter.DebugPrint
    Public Const COLLAPSE_PERIMETER_FACES As Boolean = True
    Public Const MAX_ALLOWED_FACE_COUNT_PER_CELL As Integer = 8
    Public Const MAX_ALLOWED_FACE_COUNT_PER_FACEPOINT As Integer = 8
    Private _virtCellCt As Integer = -1
    Private _faceNormal As Vector2D() = Nothing
    Public FaceInvLengths As Single()
    Public Shared TEST_INCLUDE_CANDIDATE_FACE_VELS As Boolean = True
    Private Const siGamma As Single = 9810.0F
    Private Const uscGamma As Single = 62.4F
    Private _faceMidside As FaceMidside() = Nothing
    Private _faceCentroidStation As Single()
    Private prevPts As List(Of PointM)
    Private prevPolys As List(Of Polygon)
    Private prevICSln As Single()
    Private prevApprFactor As Single = -1
    Private prevIterCt As Integer = -1

    Private Shared ReadOnly _debugPlotOptions As List(Of PlotOption)
    Private Shared ReadOnly _plotOptions As List(Of PlotOption)
    ''' <summary>
    ''' Builds the eight options once per process. The debug list holds all eight, and the regular
    ''' list is filtered from it by IsDebugOption, so both keep the same relative order.
    ''' </summary>
    Shared Sub New()
        _poDisableMeshEdges = New PlotOption(sDisableEdgeLines, "", False)
        _poCellNumbers = New PlotOption(sCellNumbers, "", False)
        _poFaceNumbers = New PlotOption(sFaceNumbers, "", False)
        _poFaceMinElev = New PlotOption(sFaceMinimumElevation, "", False)
        _poFacePointNumbers = New PlotOption(sFacePointNumbers, "", False)
        _poRasterizeTIN = New PlotOption(sRasterizeTin, "", True)
        _poGraphConnectivity = New PlotOption(sGraphConnectivity, "", True)
        _poFaceMidpoints = New PlotOption(sFaceMidpoints, "", True)

        _debugPlotOptions = New List(Of PlotOption)
        _plotOptions = New List(Of PlotOption)
        _debugPlotOptions.Add(_poDisableMeshEdges)
        _debugPlotOptions.Add(_poCellNumbers)
        _debugPlotOptions.Add(_poFaceNumbers)
        _debugPlotOptions.Add(_poFaceMinElev)
        _debugPlotOptions.Add(_poFacePointNumbers)
        _debugPlotOptions.Add(_poFaceMidpoints)
        _debugPlotOptions.Add(_poRasterizeTIN)
        _debugPlotOptions.Add(_poGraphConnectivity)

        _plotOptions.AddRange(_debugPlotOptions.Where(Function(po) Not po.IsDebugOption))
    End Sub

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return GetAvailablePlotOptions(debugMode)
    End Function

    ''' <summary>
    ''' Returns the shared list instances themselves, so any change a caller makes to a returned
    ''' list is seen by every mesh.
    ''' </summary>
    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        If debugMode Then
            Return _debugPlotOptions
        Else
            Return _plotOptions
        End If
    End Function

    Private Function MinAllowedFaceLength() As Single
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            Return MinFaceLenSI
        Else
            Return MinFaceLenUS
        End If
    End Function

    ''' <summary>
    ''' The result comes from the private constructor, so it has empty collections and an
    ''' UnknownError state, and IsComplete returns False.
    ''' </summary>
    Public Shared Function NullMesh() As MeshFV2D
        Return New MeshFV2D
    End Function

    ''' <summary>
    ''' Gives every collection an empty value and the perimeter and extent their null objects, so
    ''' code reading a placeholder mesh finds no Nothing references in these fields.
    ''' </summary>
    Private Sub New()
        'Null constructor.  Don't use a null mesh
        _cells = New Cell() {}
        Faces = New List(Of Face)
        FacePoints = New List(Of FacePoint)
        _perimeter = Polygon.NullPolygon
        _extent = Extent.NullExtent
        _meshCompletionState = MeshStatus.UnknownError
        _statusMessage = "Mesh not created"
    End Sub


    ''' <summary>
    ''' Owns the reader and disposes it after reading. Unlike the H5Reader overload, this path does
    ''' not register the mesh in the shared cache.
    ''' </summary>
    Public Sub New(filename As String, meshname As String, Optional reporter As ProgressReporter = Nothing)
        Using hr As New H5Reader(filename)
            ConstructFromHDF5(hr, meshname, reporter)
        End Using
    End Sub

    Public Sub New(hr As H5Reader, meshname As String, Optional reporter As ProgressReporter = Nothing)
        ConstructFromHDF5(hr, meshname, reporter)
        ' Registers this instance under the file name and mesh name whatever the read outcome, so
        ' the cache can also hold a mesh whose state is UnknownError.
        SharedData.SetCachedMesh(hr.Filename, meshname, Me)
    End Sub
    Private Sub ConstructFromHDF5(hr As H5Reader, meshname As String, Optional reporter As ProgressReporter = Nothing)
        ' This local hides the instance field of the same name. Progress goes to the caller's
        ' reporter, or to ProgressReporter.None when none was given.
        Dim _progressReporter As ProgressReporter = reporter
        If reporter Is Nothing Then _progressReporter = ProgressReporter.None
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim group As String = MakeMeshGroupName(meshname)
        ' A missing mesh group is not an exception. It sets the error state and returns, leaving
        ' cells, faces and face points at their initial values.
        If Not hr.ExistsAsGroup(group) Then
            Dim msg As String = "Mesh error for " & meshname.InSingleQuotes & " in " & hr.Filename.InSingleQuotes & ". Edit and recompute this mesh."
            _statusMessage = msg
            _meshCompletionState = MeshStatus.UnknownError
            Return
        End If
        Try
            Dim attributes As List(Of String) = hr.GetAttributeNames(group)
            Dim _Extents(0) As Double
            If attributes.Contains("Extents") Then
                hr.ReadAttribute(Of Double)(group, "Extents", _Extents)
                _extent = New Extent(_Extents)
            Else
                ' Without the attribute the extent is Nothing, not Extent.NullExtent as in the
                ' private constructor, so later readers of _extent must allow for Nothing.
                _extent = Nothing
            End If
            ' Statistics missing from the file default to -1 for the index and 0 for the sizes,
            ' and are not recomputed here.
            If attributes.Contains("Cell Maximum Index") Then
                hr.ReadAttributeScalar(Of Integer)(group, "Cell Maximum Index", _cellMaximumAreaIndex)
            Else : _cellMaximumAreaIndex = -1
            End If
            If attributes.Contains("Cell Maximum Size") Then
                hr.ReadAttributeScalar(Of Single)(group, "Cell Maximum Size", _cellMaximumArea)
            Else : _cellMaximumArea = 0
            End If
            If attributes.Contains("Cell Minimum Size") Then
                hr.ReadAttributeScalar(Of Single)(group, "Cell Minimum Size", _cellMinimumArea)
            Else : _cellMinimumArea = 0
            End If
            If attributes.Contains("Cell Average Size") Then
                hr.ReadAttributeScalar(Of Single)(group, "Cell Average Size", _cellAverageArea)
            Else : _cellAverageArea = 0
            End If
            ' The perimeter is optional. When it is absent, _perimeter keeps its uninitialized
            ' value.
            If hr.ExistsAsDataset(group & "/Perimeter") Then
                Using hbrPerimeter As New HDFBufferedReader(Of Double)(hr, group & "/Perimeter")
                    Dim ptsM As New PointMs
                    ptsM.Capacity = hbrPerimeter.Rows
                    Dim x As Double, y As Double
                    For i = 0 To hbrPerimeter.Rows - 1
                        hbrPerimeter.ReadRow(x, y)
                        ptsM.Add(x, y)
                    Next
                    _perimeter = New Polygon(ptsM)
                End Using
            End If
            ' Cell centres are required. Without them the method returns with the error state
            ' before any other dataset is opened.
            If Not hr.ExistsAsDataset(group & "/Cells Center Coordinate") Then
                Dim msg As String = "Mesh error for " & meshname.InSingleQuotes & " in " & hr.Filename.InSingleQuotes & ". Edit and recompute this mesh."
                _statusMessage = msg
                _meshCompletionState = MeshStatus.UnknownError
                Return
            End If
            Using hbrCellCenters As New HDFBufferedReader(Of Double)(hr, group & "/Cells Center Coordinate")
                ' The row count of the centre dataset sets the number of cells, and every later
                ' per-cell loop iterates over this count.
                ReDim _cells(hbrCellCenters.Rows - 1)
                Dim _x As Double, _y As Double
                For _r = 0 To hbrCellCenters.Rows - 1
                    hbrCellCenters.ReadRow(_x, _y)
                    _cells(_r) = New Cell(_x, _y)
                Next
            End Using
            _progressReporter.ReportProgress(5)
            ' The start index from each Info row is read but not used. The Values dataset is
            ' consumed strictly in sequence, so each cell's rows must be stored contiguously and
            ' in cell order. The orientation value is discarded.
            Using hbrCpfValues As New HDFBufferedReader(Of Integer)(hr, group & "/Cells Face and Orientation Info")
                Using hbr As New HDFBufferedReader(Of Integer)(hr, group & "/Cells Face and Orientation Values")
                    For _r = 0 To _cells.Count - 1
                        Dim _cell As Cell = _cells(_r)
                        Dim _startIndex As Integer, _nFaces As Integer
                        hbrCpfValues.ReadRow(_startIndex, _nFaces)
                        Dim _faceInfo(_nFaces - 1) As Integer
                        _cell.Faces = _faceInfo
                        For _j = 0 To _nFaces - 1
                            Dim val As Integer, orientation As Integer
                            hbr.ReadRow(val, orientation)
                            _faceInfo(_j) = val
                        Next
                        ' Writing the local back into the array keeps the face list whether Cell
                        ' is a value type or a reference type.
                        _cells(_r) = _cell
                    Next
                End Using
            End Using
            _progressReporter.ReportProgress(30)
            ' A minimum-elevation row is consumed only for cells with more than one face. For
            ' example, with face counts 4, 1 and 3, the first row goes to cell 0 and the second
            ' row goes to cell 2, so the dataset must omit rows for the skipped cells.
            If hr.ExistsAsDataset(CellMinimumDatset(group)) Then
                Using hbrCellMins As New HDFBufferedReader(Of Single)(hr, CellMinimumDatset(group))
                    For _r = 0 To _cells.Count - 1
                        Dim _cell As Cell = _cells(_r)
                        If _cell.Faces.Count > 1 Then
                            hbrCellMins.ReadRow(_cell.MinimumElevation)
                            _cells(_r) = _cell
                        End If
                    Next
                End Using
                _cellMinimumElevationSet = True
            End If

            ' The two face datasets are read in lockstep, row i of each giving face i's two
            ' face-point indexes and two cell indexes, so both must have at least as many rows as
            ' the first.
            Using hbrFaces As New HDFBufferedReader(Of Integer)(hr, group & "/Faces FacePoint Indexes")
                Using hbrFaceCellIndexes As New HDFBufferedReader(Of Integer)(hr, group & "/Faces Cell Indexes")
                    Faces.Capacity = hbrFaces.Rows
                    For i = 0 To hbrFaces.Rows - 1
                        Dim newFace As New Face
                        hbrFaces.ReadRow(newFace.fpA, newFace.fpB)
                        hbrFaceCellIndexes.ReadRow(newFace.cellA, newFace.cellB)
                        Faces.Add(newFace)
                    Next
                End Using
            End Using
            _progressReporter.ReportProgress(55)
            ' As with cells, the start index is ignored and the Values dataset is read
            ' sequentially. Faces with a zero point count consume no rows and keep InternalPoints
            ' unset.
            Using hbrFacePerimIndex As New HDFBufferedReader(Of Integer)(hr, group & "/Faces Perimeter Info")
                Using hbrFacePerimValue As New HDFBufferedReader(Of Double)(hr, group & "/Faces Perimeter Values")
                    For _r = 0 To Faces.Count - 1
                        Dim fc As Face = Faces(_r)
                        Dim _startIndex As Integer, _nPoints As Integer
                        hbrFacePerimIndex.ReadRow(_startIndex, _nPoints)
                        If _nPoints > 0 Then
                            Dim _pntsM As New PointMs
                            For _j = 0 To _nPoints - 1
                                Dim x As Double, y As Double
                                hbrFacePerimValue.ReadRow(x, y)
                                _pntsM.Add(x, y)
                            Next
                            fc.InternalPoints = _pntsM
                        End If
                    Next
                End Using
            End Using
            _progressReporter.ReportProgress(63)
            If hr.ExistsAsDataset(group & "/Faces Minimum Elevation") Then
                Using hbrFaceMinCellElevation As New HDFBufferedReader(Of Single)(hr, group & "/Faces Minimum Elevation")
                    ' Face minimum elevations are applied only when the row count equals the face
                    ' count. On a mismatch the dataset is skipped without any message.
                    If hbrFaceMinCellElevation.Rows = Faces.Count Then
                        For i = 0 To Faces.Count - 1
                            hbrFaceMinCellElevation.ReadRow(Faces(i).MinimumElevation)
                        Next
                    End If
                End Using
            End If

            Using hbrFpCoords As New HDFBufferedReader(Of Double)(hr, group & "/FacePoints Coordinate")
                FacePoints.Capacity = hbrFpCoords.Rows
                For i = 0 To hbrFpCoords.Rows - 1
                    Dim x As Double, y As Double
                    hbrFpCoords.ReadRow(x, y)
                    Dim fp As New FacePoint(New PointM(x, y))
                    FacePoints.Add(fp)
                Next
            End Using
            _progressReporter.ReportProgress(80)
            ' For each face point, the first value of every row goes into its Faces array and the
            ' second is discarded. A zero count gives an empty array, not Nothing.
            Using hbrFacePointIndex As New HDFBufferedReader(Of Integer)(hr, group & "/FacePoints Face and Orientation Info")
                Using hbrFacePointValues As New HDFBufferedReader(Of Integer)(hr, group & "/FacePoints Face and Orientation Values")
                    For _r = 0 To FacePoints.Count - 1
                        Dim _fp As FacePoint = FacePoints(_r)
                        Dim _startIndex As Integer, _count As Integer
                        hbrFacePointIndex.ReadRow(_startIndex, _count)
                        _fp.Faces = New Integer(_count - 1) {}
                        If _count > 0 Then
                            For _j = 0 To _count - 1
                                Dim cellIndex As Integer, orientation As Integer
                                hbrFacePointValues.ReadRow(cellIndex, orientation)
                                _fp.Faces(_j) = cellIndex
                            Next
                        End If
                        FacePoints(_r) = _fp
                    Next
                End Using
            End Using
            _progressReporter.ReportProgress(100)
            sw.Stop()
            ' Elapsed milliseconds are divided by 1000, so for example 2500 ms is reported as 2.5
            ' seconds.
            _statusMessage = "Success: Existing mesh read from hdf file in " & (sw.ElapsedMilliseconds / 1000).ToString & " seconds."
            _meshCompletionState = MeshStatus.Complete
        Catch ex As Exception
            Dim msg As String = "Unknown error reading mesh from '" & hr.Filename & "'. Recompute this geometry."
            _statusMessage = msg
            _meshCompletionState = MeshStatus.UnknownError
        End Try
    End Sub
    Public Sub New(perimeter As Polygon, cellCenters As IPoints, Optional breakline As Polyline = Nothing, Optional reporter As ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = ProgressReporter.None
        Dim sw As Stopwatch = Stopwatch.StartNew
        Try
            reporter.ReportMessage("Validating input data...")
            ' The perimeter is normalised to counter-clockwise before validation, and every later
            ' step, including the extent and tolerance, uses this normalised polygon.
            _perimeter = GetCCWPerimeter(perimeter)
            If Not ValidateInput(_perimeter, cellCenters) Then Exit Sub
            _extent = New Extent(_perimeter)

            _filterToleranceTIN = GetFilterTolerance(_perimeter)
            Dim perimTin As DevelopmentTin = GetPerimeterTin(_perimeter)
            If Not ValidatePointsInsidePerim(cellCenters, perimTin) Then Exit Sub
            reporter.ReportProgress(2)
            Dim swBuf As Stopwatch = Stopwatch.StartNew
            ' The perimeter is shrunk inward by one tenth of the filter tolerance. For example, a
            ' tolerance of 0.01 gives an inward buffer of 0.001.
            Dim bufferPoly As Polygon = GeoProcessing.BufferPolygon(_perimeter, -1 * _filterToleranceTIN / 10, 1000)
            swBuf.Stop()
            _progressReporter.ReportMessage("Buffering Polygon took " & swBuf.ElapsedMilliseconds.ToString & " ms")
            Dim perimBufferTin As DevelopmentTin = Nothing
            ' If buffering returns Nothing, the unbuffered perimeter TIN serves as the buffer TIN,
            ' and construction goes on.
            If bufferPoly IsNot Nothing Then
                perimBufferTin = GetPerimeterTin(bufferPoly)
            Else
                perimBufferTin = perimTin
                _progressReporter.ReportMessage("Error buffering polygon in mesh constructor")
            End If
            reporter.ReportMessage("Creating the Mesh TIN...")
            Dim meshTin As DevelopmentTin = Nothing
            ' The same modified reporter is reused later for SetCellsAndFaces, so both stages
            ' report through one scaled progress range.
            Dim reporterTIN As ProgressReporter = reporter.WithProgressModifier(2, 0.6F)
            If Not GetValidateMeshTIN(cellCenters, meshTin, _extent, reporterTIN) Then Exit Sub
            reporter.ReportProgress(62)
            ' The array length is the TIN point count less DelaunayTINFactory.SUPER_POINT_COUNT,
            ' so that many TIN points get no cell.
            ReDim _cells(meshTin.Points.Count - 1 - DelaunayTINFactory.SUPER_POINT_COUNT)
            ' Initial capacity is the largest power of two not above the cell count. For example,
            ' 1500 cells give 1024, and zero cells give a capacity of 0 because 2 raised to
            ' negative infinity is 0.
            FacePoints = New List(Of FacePoint)(CInt(2 ^ Math.Floor(Math.Log(_cells.Count, 2))))
            reporter.ReportMessage("Setting Cell/Face connectivity...")
            ' Built once and passed to both SetCellsAndFaces and SetFacepoints, so both use the
            ' same index of the perimeter.
            Dim perimeterSpatialIndex As DistinctSpatialIndex = ComputePerimeterSpatialIndex()
            SetCellsAndFaces(meshTin, perimTin, perimBufferTin, perimeterSpatialIndex, reporterTIN)
            reporter.ReportProgress(89)
            ' Drops the reference to the triangulation once connectivity is set, so it can be
            ' collected before the later steps run.
            meshTin = Nothing
            reporter.ReportMessage("Generating Facepoints...")
            If Not SetFacepoints(perimeterSpatialIndex, perimTin) Then Exit Sub
            reporter.ReportProgress(95)

            perimTin = Nothing

            ' Unlike the neighbouring steps, this call returns no success flag, so construction
            ' always moves on to ValidateDCSubgraphs.
            InternalFacepointInsertions()
            reporter.ReportMessage("Validating Mesh connectivity...")

            If Not ValidateDCSubgraphs() Then Exit Sub
            reporter.ReportMessage("Applying Breaklines...")

            If Not ApplyBreaklinesOld(breakline) Then Exit Sub

            reporter.ReportProgress(98)

            'collapse faces
            Dim stillLooking As Boolean = True
            Dim iters As Integer = 0
            Dim totalCollapseFaces As Integer = 0
            Dim collapseSW As Stopwatch = Stopwatch.StartNew
            While stillLooking AndAlso iters < 8
                Dim lookFaces As List(Of Integer) = GetAllCollapsibleFaces(stillLooking, 1)
                totalCollapseFaces += lookFaces.Count
                If lookFaces.Count = 0 Then Exit While
                If Not CollapseFaces(lookFaces) Then Exit Sub
                iters += 1
            End While
            collapseSW.Stop()
            _progressReporter.ReportMessage("Collapsed " & totalCollapseFaces.ToString & " faces in " & iters.ToString & " passes and " & collapseSW.ElapsedMilliseconds.ToString & " ms")

            reporter.ReportMessage("Computing Cell statistics...")
            ' When the switch is off, cells are not checked for lying inside their polygons, and
            ' ValidatePointInCell is skipped.
            If ActualValidatePolygonContainsCell Then 'this is a fairly expensive step and is not crucial
                Dim emptyIndexes As List(Of Integer) = ComputeCellStatistics_WithPgonCheck()
                If Not ValidatePointInCell(emptyIndexes) Then Exit Sub
            Else
                ComputeCellStatistics()
            End If
            reporter.ReportProgress(100)
            reporter.ReportMessage("Validating Facepoints and Cells...")

            ' Virtual cells are added after the area check and before the face-point, face-length
            ' and face-count checks, so those later checks see the virtual cells.
            If Not ValidateAreaCheck() Then Exit Sub
            AddVirtualCells()
            If Not ValidateAllFacepointsSet() Then Exit Sub
            If Not ValidateMinFaceLength() Then Exit Sub
            If Not ValidateNumFacesPerCell() Then Exit Sub
            If Not ValidateNumFacesPerFacepoint() Then Exit Sub
        Catch ex As Exception
            _badIndexes = New List(Of Integer)
            _meshCompletionState = MeshStatus.UnknownError
            _statusMessage = "Unknown Error: " & ex.Message
            Exit Sub
        End Try
        ' Reached only when no step returned early, so only a fully validated mesh is marked
        ' Complete here.
        sw.Stop()
        _meshCompletionState = MeshStatus.Complete
        _statusMessage = "Success: Created in " & Utilities.Form.ElapsedTimeToString(sw)
    End Sub

    ''' <summary>
    ''' The cells array is stored as given, so the caller and the mesh share it, while faces and
    ''' face points are copied into new lists. No validation runs before the mesh is marked
    ''' Complete.
    ''' </summary>
    Public Sub New(perimeter As Polygon, cells As Cell(), faces As Face(), facePoints As FacePoint())
        'Constructor for imported data
        _perimeter = GetCCWPerimeter(perimeter)
        _extent = New Extent(_perimeter)

        _filterToleranceTIN = GetFilterTolerance(_perimeter)
        _cells = cells
        Me.Faces = faces.ToList
        Me.FacePoints = facePoints.ToList
        AddVirtualCells()
        _meshCompletionState = MeshStatus.Complete
        _statusMessage = "Success: Mesh created from import data"
    End Sub

    ''' <summary>
    ''' Returns the smaller of a unit floor and one ten-thousandth of the perimeter's extent
    ''' DeltaXY. In SI units, a DeltaXY of 100 gives 0.01, 1000 gives 0.1 capped to 0.03, and NaN or
    ''' 0 gives 0.03.
    ''' </summary>
    Private Shared Function GetFilterTolerance(perim As Polygon) As Double
        Dim minTolerance As Double
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            minTolerance = 0.03
        Else
            minTolerance = 0.1
        End If
        Dim deltaXY As Double = perim.ComputeExtent.DeltaXY
        If Double.IsNaN(deltaXY) OrElse deltaXY = 0 Then
            Return minTolerance
        Else
            Return Math.Min(minTolerance, deltaXY * 0.0001)
        End If
    End Function

    ''' <summary>
    ''' Exports the triangles of a development TIN as a polygon layer under the given name.
    ''' </summary>
    Private Sub RMExport(layerName As String, tin As DevelopmentTin)
        RMExport(layerName, tin.DebugExportTrisAsPolygonLayer(layerName))
    End Sub
    ''' <summary>
    ''' Only Polygon, Polyline and MultiPoint lists produce a layer. Any other feature type makes
    ''' the call do nothing.
    ''' </summary>
    Private Sub RMExport(Of T As Feature)(layerName As String, fts As List(Of T), Optional clr As Color? = Nothing, Optional size As Integer = 1, Optional alpha As Byte = &HFF)
        If clr Is Nothing Then clr = Color.Black
        Dim layer As FeatureLayer = Nothing
        If GetType(T) Is GetType(Polygon) Then
            layer = New PolygonFeatureLayer(layerName)
        ElseIf GetType(T) Is GetType(Polyline) Then
            layer = New PolylineFeatureLayer(layerName)
        ElseIf GetType(T) Is GetType(MultiPoint) Then
            layer = New MultiPointFeatureLayer(layerName)
        Else
            Exit Sub
        End If

        For Each f In fts
            layer.AddFeature(f)
        Next
        RMExport(layerName, layer)
    End Sub
    Private Sub RMExport(layerName As String, nodeLayer As FeatureLayer)
        ' The layer is only marked Checked, and only when a shared RasMapper instance exists;
        ' otherwise nothing happens.
        If SharedData.RasMapper IsNot Nothing Then nodeLayer.Checked = True
    End Sub
    Public Function IsComplete() As Boolean
        Return MeshCompletionState = MeshStatus.Complete
    End Function

    ''' <summary>
    ''' Writes perimeter, cells, faces and face points in that order, and the shared Stream reader
    ''' must read them back in the same order.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        _perimeter.Stream(bw)
        Mesh.Cell.Stream(bw, _cells)
        Face.Stream(bw, Me.Faces)
        FacePoint.Stream(bw, Me.FacePoints)
    End Sub

    ''' <summary>
    ''' Starts from the private constructor and replaces its empty values. The extent is recomputed
    ''' from the perimeter, but cell statistics, the completion state and the filter tolerance are
    ''' not restored, so the state remains UnknownError.
    ''' </summary>
    Public Shared Function Stream(br As BinaryReader) As MeshFV2D
        Dim m As New MeshFV2D
        m._perimeter = Polygon.Stream(br)
        m._cells = Mesh.Cell.Stream(br)
        m.Faces = Face.Stream(br).ToList
        m.FacePoints = FacePoint.Stream(br).ToList
        m._extent = m._perimeter.ComputeExtent
        Return m
    End Function
End Class
