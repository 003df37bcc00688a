' Exposes shared entry points that external callers use to drive the mapping library: loading a
' rasmap document into the shared mapper, building or reloading a 2D flow-area mesh and flattening
' it into parallel arrays, reading terrain, projection and layer nodes from rasmap XML, screening
' raster files through GDAL, and copying geometry groups between HDF5 files. Most methods read or
' write process-wide state in SharedData (units, plan list, the rasmap document and filename, the
' mapper instance, mesh caches), so call order matters. LoadRasMap is expected to run before the
' methods that read SharedData.RasMapDoc or SharedData.RasMapFilename. Get2DFlowArea either hands
' the work to a separate process or builds the mesh here, caching complete meshes in the
' geometry's .hdf file.
Imports System.IO
Imports RasMapperLib.SharedData
Imports RasMapperLib.Mesh
Imports H5Assist.VB
Imports Geospatial.GDALAssist

Public Class RasMapperCom

    ''' <summary>
    ''' Parses xmlText into a local document that supplies units, options, plans, geometries and
    ''' event conditions; the mapper itself is reloaded from SharedData.RasMapDoc only when filename
    ''' differs from the file already loaded.
    ''' </summary>
    Public Overloads Shared Sub LoadRasMap(ByVal filename As String, ByVal xmlText As String)
        Dim doc As New Xml.XmlDocument
        ' Every ASCII 31 character is turned into a tab before parsing, so the text is parsed with
        ' tabs in those places.
        xmlText = xmlText.Replace(Chr(31), vbTab)

        Try
            ' An empty string skips parsing and leaves the document empty, so the node loops below
            ' find nothing.
            If xmlText <> "" Then
                doc.LoadXml(xmlText)
            End If
        Catch ex As Exception
            ' A parse failure only warns the user; loading continues with the empty document
            ' rather than aborting.
            MessageBox.Show("This rasmap file is corrupted.  You may have to delete the rasmap file located at " & filename & " to use RasMapper")
            xmlText = ""
        End Try

        'Check for a command line argument.
        Dim rasMapDocNodes = doc.GetElementsByTagName("CommandLineArgs")
        If rasMapDocNodes IsNot Nothing AndAlso rasMapDocNodes.Count > 0 Then
            Dim command0 = rasMapDocNodes(0).InnerText
        End If

        Dim unitsString As String
        unitsString = RasMapperLib.Utilities.XML.StringTextElement(doc.DocumentElement, "Options/Units")
        ' Only the exact text "SI Units" selects SI; a missing or differently spelled value falls
        ' back to US customary.
        If unitsString = "SI Units" Then
            SharedData.Units = SharedData.EnumUnits.SIUnits
        Else
            SharedData.Units = SharedData.EnumUnits.USCustomary
        End If

        ' The plan list is rebuilt from scratch on each load, so plans dropped from the XML
        ' disappear.
        SharedData.PlanStructures.Clear()
        For Each n As Xml.XmlNode In doc.SelectNodes("RAS/Plans/Plan")
            Dim plan As String = Utilities.XML.StringAttribute(n, "Filename", "")
            ' Plan entries are stored even when their .hdf results file does not exist; only the
            ' results loop further down checks for the file.
            Dim h5fileName As String = plan & ".hdf"
            Dim planTitle As String = Utilities.XML.StringAttribute(n, "Title", "")
            Dim geometry As String = Utilities.XML.StringAttribute(n, "Geometry", "")
            Dim geomExt As String = ""
            If Not String.IsNullOrEmpty(geometry) Then
                geomExt = Path.GetExtension(geometry)
            End If
            Dim flow As String = Utilities.XML.StringAttribute(n, "Flow", "")
            Dim flowExt As String = ""
            If Not String.IsNullOrEmpty(flow) Then
                flowExt = Path.GetExtension(flow)
            End If
            Dim startDate As String = Utilities.XML.StringAttribute(n, "StartDate", "")
            Dim startTime As String = Utilities.XML.StringAttribute(n, "StartTime", "")
            ' A missing time is treated as midnight so the date plus time string handed to the DSS
            ' converter is always complete.
            If String.IsNullOrEmpty(startTime) Then startTime = "0000"
            Dim endDate As String = Utilities.XML.StringAttribute(n, "EndDate", "")
            Dim endTime As String = Utilities.XML.StringAttribute(n, "EndTime", "")
            If String.IsNullOrEmpty(endTime) Then endTime = "0000"
            ' Missing or unparsable dates leave an open range from Date.MinValue to Date.MaxValue,
            ' because conversion errors are swallowed.
            Dim startDateTime As Date = Date.MinValue
            Dim endDateTime As Date = Date.MaxValue
            If Not String.IsNullOrEmpty(startDate) Then
                Try
                    startDateTime = Utilities.DSS.ConvertFromDSSDateTime(startDate & startTime)
                Catch ex As Exception
                End Try
            End If
            If Not String.IsNullOrEmpty(endDate) Then
                Try
                    endDateTime = Utilities.DSS.ConvertFromDSSDateTime(endDate & endTime)
                Catch ex As Exception
                End Try
            End If
            Dim current As Boolean = Utilities.XML.BooleanAttribute(n, "Current", False)
            SharedData.PlanStructures.Add(New SharedData.PlanStructure(plan, planTitle, geomExt, flowExt, startDateTime, endDateTime, current))
        Next

        ' Debug mode is only ever switched on here; a later load without the option does not turn
        ' it back off.
        If Utilities.XML.StringTextElement(doc.DocumentElement, "Options/DebugMode") = "True" Then
            SharedData.DebugMode = True
        End If

        ' TryParse leaves HWNDRas at zero when the option is missing or not an integer.
        Integer.TryParse(Utilities.XML.StringTextElement(doc.DocumentElement, "Options/NotificationHwnd"), SharedData.HWNDRas)

        ' The mapper is created once and reused by later loads.
        If SharedData.RasMapper Is Nothing Then
            SharedData.RasMapper = New RASMapper
        End If
        Dim rasMapper As RASMapper = SharedData.RasMapper

        ' The loading flag brackets the whole reload so other code can tell a load is in progress.
        SharedData.RasMapperIsLoading = True

        Using New WaitCursor(rasMapper)
            ' Plot layers stay disabled while nodes are added and are re-enabled at the end of
            ' this block.
            rasMapper.DisablePlotLayers = True
            ' The comparison ignores case, so a path that differs only in letter case does not
            ' trigger a reload.
            If rasMapper.RasmapFilenameLoaded.ToLower <> filename.ToLower Then
                SharedData.RasMapFilename = filename
                If IO.File.Exists(filename) Then
                    Try
                        If SharedData.RasMapDoc IsNot Nothing Then
                            ' The mapper is loaded from the shared rasmap document, not from the
                            ' xmlText parsed above; if loading throws, shared parameters are reset
                            ' instead.
                            rasMapper.LoadRASMapFile(SharedData.RasMapDoc, SharedData.RasMapFilename)
                        End If
                    Catch
                        SharedData.ResetParameters()
                    End Try
                Else
                    SharedData.ResetParameters()
                End If
                ' AfterLoad runs after a successful load and after a reset alike.
                rasMapper.AfterLoad()
            End If

            Dim currentGeometry As RASGeometry = Nothing
            ' A geometry is added only if its Filename plus ".hdf" exists on disk. If several are
            ' marked Current, the last one wins.
            For Each r0 As Xml.XmlNode In doc.SelectNodes("/RAS/Geometries/Geometry")
                Dim rasgeompreprocess = Utilities.XML.StringAttribute(r0, "Filename", "") & ".hdf"
                Dim rasgeompreprocessTitle = Utilities.XML.StringAttribute(r0, "Title", "")
                If (File.Exists(rasgeompreprocess)) Then
                    ' The title is passed through EnsureFileCharacters before it names the
                    ' geometry node.
                    Dim fragment As String = Utilities.Path.EnsureFileCharacters(rasgeompreprocessTitle)
                    Dim geometry As RASGeometry = rasMapper.GeometriesGroup.EnsureGeometry(fragment, rasgeompreprocess)
                    If Utilities.XML.BooleanAttribute(r0, "Current", False) Then
                        currentGeometry = geometry
                    End If
                End If
            Next

            ' Event conditions follow the same pattern as geometries: Filename plus ".hdf",
            ' skipped when the file is absent.
            For Each r0 As Xml.XmlNode In doc.SelectNodes("/RAS/EventConditions/EventCondition")
                Dim rasevent = Utilities.XML.StringAttribute(r0, "Filename", "") & ".hdf"
                Dim rasEventTitle = Utilities.XML.StringAttribute(r0, "Title", "")
                If (File.Exists(rasevent)) Then
                    Dim fragment As String = Utilities.Path.EnsureFileCharacters(rasEventTitle)
                    rasMapper.EventsGroup.EnsureEvent(fragment, rasevent)
                End If
            Next

            Dim currentResult As RASResults = Nothing

            ' The plan list is walked a second time, now to attach result nodes. Plans whose .hdf
            ' file is missing get no node.
            For Each r0 As Xml.XmlNode In doc.SelectNodes("RAS/Plans/Plan")
                Dim rasprj = Utilities.XML.StringAttribute(r0, "Filename", "") & ".hdf"
                Dim rasprjTitle = Utilities.XML.StringAttribute(r0, "Title", "")
                Dim rasprjAccepted = Utilities.XML.BooleanAttribute(r0, "TestingAcceptedResult", False)
                If (File.Exists(rasprj)) Then
                    Try
                        Dim rasResult = rasMapper.ResultsGroup.EnsureResult(rasprj)
                        rasResult.ToolTipText = rasprjTitle
                        ' Plans flagged as accepted test results get "[Accepted]" appended to both
                        ' the node name and its displayed text.
                        If rasprjAccepted Then
                            rasResult.Name &= "[Accepted]"
                            rasResult.Text = rasResult.Name
                        End If
                        If Utilities.XML.BooleanAttribute(r0, "Current", False) Then
                            currentResult = rasResult
                        End If

                        Dim fragment As String = IO.Path.GetFileNameWithoutExtension(rasprj)
                    Catch ex As Exception
                    End Try
                End If
            Next

            ' A current result takes precedence over a current geometry. Either one is only
            ' selected when the tree has no selection yet, so an existing user selection is kept.
            If currentResult IsNot Nothing Then
                currentResult.Expand()
                If currentResult.TreeView.SelectedNode Is Nothing Then
                    currentResult.TreeView.SelectedNode = currentResult
                End If
            ElseIf currentGeometry IsNot Nothing Then
                currentGeometry.Expand()
                If currentGeometry.TreeView.SelectedNode Is Nothing Then
                    currentGeometry.TreeView.SelectedNode = currentGeometry
                End If
            End If

            rasMapper.DisablePlotLayers = False
            ' Forces a collection once the bulk load has finished.
            GC.Collect()
        End Using

        SharedData.RasMapperIsLoading = False
    End Sub

    'After calling this function, call FreeMeshMemory in local C to deallocate all the memory in this method
    Public Overloads Shared Sub Get2DFlowArea(progressX As Integer, progressY As Integer, geomFilename As String, geomTitle As String, meshname As String, meshDate As String, ByRef SIUnits As Boolean, ByRef perimeterCount As Integer, ByRef perimeterX() As Double, ByRef perimeterY() As Double, ByRef breaklinesStartIndex As Integer(), ByRef breaklinesX() As Double, ByRef breaklinesY() As Double, ByRef cellCount As Integer, ByRef cellX() As Double, ByRef cellY() As Double, ByRef cellFacesCount() As Integer, ByRef cellFacesStartIndex() As Integer, ByRef cellFaces() As Integer, ByRef facePointCount As Integer, ByRef facePointX() As Double, ByRef facePointY() As Double, ByRef facePointIsPerimeter() As Boolean, ByRef faceCount As Integer, ByRef faceFPA() As Integer, ByRef faceFPB() As Integer, ByRef faceCellA As Integer(), ByRef faceCellB As Integer(), ByRef faceIsPerimeter() As Boolean, ByRef faceInternalStartIndex As Integer(), ByRef faceInternalCount As Integer(), ByRef faceInternalX As Double(), ByRef faceInternalY As Double(), ByRef cellMaximumIndex As Integer, ByRef cellMaximumSize As Single, ByRef cellMinimumSize As Single, ByRef cellAverageSize As Single, ByRef status As Integer, ByRef BadPointCount As Integer, ByRef BadPoint As Integer(), ByRef statusMessage As String)
        'Create/Load mesh
        Try
            ' Clears every cached mesh before building, so stale meshes are not reused for this
            ' request.
            SharedData.ClearAllMeshCaches()

            ' In a 32-bit process with more than 5500 requested cells, and when SharedData allows
            ' it, generation is handed to a separate process through the pipe client and its
            ' results are copied straight into the ByRef outputs.
            If SharedData.Allow64BitHijack AndAlso
                Not Environment.Is64BitProcess AndAlso
                cellCount > 5500 Then
                Dim inputs = New PipeClient.MeshInputs
                inputs.ProgXLocation = progressX
                inputs.ProgYLocation = progressY
                inputs.GeomFilename = geomFilename
                inputs.GeomTitle = geomTitle
                inputs.MeshName = meshname
                inputs.MeshDate = meshDate
                inputs.IsSIUnits = SIUnits
                inputs.PerimeterX = perimeterX
                inputs.PerimeterY = perimeterY
                inputs.BreaklinesStartIndex = breaklinesStartIndex
                inputs.BreaklineX = breaklinesX
                inputs.BreaklineY = breaklinesY
                inputs.CellCount = cellCount
                inputs.CellX = cellX
                inputs.CellY = cellY

                ' A fresh GUID gives each launch its own identifier.
                Dim outputs = PipeClient.GenerateMesh.Launch(Guid.NewGuid().ToString, inputs)

                cellFacesCount = outputs.CellFacesCount
                cellFacesStartIndex = outputs.CellFacesStartIndex
                cellFaces = outputs.CellFaces

                faceFPA = outputs.FaceFPA
                faceFPB = outputs.FaceFPB
                ' The face and face-point counts are taken from the returned array lengths rather
                ' than being sent back separately.
                faceCount = faceFPA.Count

                facePointX = outputs.FacePointX
                facePointY = outputs.FacePointY
                facePointCount = facePointX.Length()
                facePointIsPerimeter = outputs.FacePointIsPerim
                faceCellA = outputs.FaceCellA
                faceCellB = outputs.FaceCellB

                faceIsPerimeter = outputs.FaceIsPerimeter

                faceInternalStartIndex = outputs.FaceInternalStartIndex
                faceInternalCount = outputs.FaceInternalCount
                faceInternalX = outputs.FaceInternalX
                faceInternalY = outputs.FaceInternalY

                cellMaximumIndex = outputs.CellMaxIndex
                cellMaximumSize = outputs.CellMaxSize
                cellMinimumSize = outputs.CellMinSize
                cellAverageSize = outputs.CellAvgSize

                status = outputs.Status
                BadPointCount = outputs.BadPtCount
                BadPoint = outputs.BadPoints
                statusMessage = outputs.StatusMsg

                Exit Sub
            End If

            Dim progLocation = New Drawing.Point(progressX, progressY)
            If progressX < 0 Then
            End If

            ' Counts and size statistics are zeroed first, so early exits and failure paths report
            ' an empty mesh.
            facePointCount = 0
            faceCount = 0
            BadPointCount = 0
            cellMaximumIndex = -1
            cellMaximumSize = 0
            cellMinimumSize = 0
            cellAverageSize = 0

            Dim m As MeshFV2D = Nothing
            ' The mesh cache lives in the geometry preprocess file, named by appending ".hdf" to
            ' the geometry filename.
            Dim geompreprocessfilename As String = geomFilename & ".hdf"
            If Not String.IsNullOrEmpty(geomFilename) AndAlso
                IO.File.Exists(geompreprocessfilename) Then
                Using h5_completed = New H5Reader(geompreprocessfilename)
                    ' A stored mesh is reused only when it exists under this name and is current
                    ' for meshDate; otherwise a new one is generated.
                    If MeshFV2D.ExistsAndIsCurrent(h5_completed, meshname, meshDate) Then
                        m = New MeshFV2D(h5_completed, meshname, Nothing)
                    End If
                End Using
            End If

            If m Is Nothing Then
                m = CreateMesh(SIUnits, location:=progLocation, name:=meshname, perimeterCount:=perimeterCount, perimeterX:=perimeterX, perimeterY:=perimeterY, breaklinesStartIndex:=breaklinesStartIndex, breaklinesX:=breaklinesX, breaklinesY:=breaklinesY, cellCount:=cellCount, cellX:=cellX, cellY:=cellY)
                ' Without a geometry filename the new mesh is returned but never cached.
                If Not String.IsNullOrEmpty(geomFilename) Then
                    If (m IsNot Nothing AndAlso
                    m.MeshCompletionState = MeshStatus.Complete) Then
                        ' Only a complete mesh is saved, under the same name and date that the
                        ' reuse check above tests.
                        Using h5 = New H5Writer(geompreprocessfilename)
                            m.SaveMesh(h5, meshname, meshDate, Nothing)
                        End Using
                    Else
                        ' For an incomplete mesh, any previously saved group of the same name is
                        ' deleted, so a later call cannot pick up an outdated mesh.
                        Using h5 = New H5Writer(geompreprocessfilename)
                            Dim meshGroupName As String = MeshFV2D.MakeMeshGroupName(meshname)
                            If h5.ExistsAsGroup(meshGroupName) Then
                                h5.Delete(meshGroupName)
                            End If
                        End Using
                    End If
                End If
            End If

            If m Is Nothing Then
                facePointCount = 0
                faceCount = 0
                status = ErrorCodes.UnknownError
                statusMessage = "Unknown Mesh Error - Mesh was not created."
                Exit Sub
            End If

            cellMaximumIndex = m.CellMaximumIndex
            cellMaximumSize = CSng(m.CellMaximumSize)
            cellMinimumSize = CSng(m.CellMinimumSize)
            cellAverageSize = CSng(m.CellAverageSize)
            ' A fatal perimeter error is marked in the message; the FacePerimeterConnectionError
            ' branch below also checks it to skip face output.
            If m.FatalPerimeterError Then
                statusMessage = "FATAL ERROR: " & m.StatusMessage
            Else
                statusMessage = m.StatusMessage
            End If
            ' Processface decides whether the topology arrays are filled. It is set for a complete
            ' mesh and for states where a usable mesh still exists: disconnected graphs, non-fatal
            ' face-perimeter errors, too many faces per cell or face point, cell area total errors
            ' and minimum face length errors.
            Dim Processface As Boolean = False
            If m.MeshCompletionState = MeshStatus.Complete Then
                status = ErrorCodes.ErrorCodeNone
                Processface = True
            Else
                ' Bad point indexes are reported only when the mesh is not complete.
                BadPointCount = m.BadIndexes.Count
                BadPoint = m.BadIndexes.ToArray()
                If m.MeshCompletionState = MeshStatus.PointsOutsidePerimeter Then
                    status = ErrorCodes.PointOutsidePerimeter
                    ' Only the points-outside-perimeter case supplies a default message when the
                    ' mesh gave none.
                    If statusMessage = "" Then
                        statusMessage = "Points outside Perimeter"
                    End If
                ElseIf m.MeshCompletionState = MeshStatus.DuplicatePoints Then
                    status = ErrorCodes.DuplicatePoints
                ElseIf m.MeshCompletionState = MeshStatus.DisconnectedGraphs Then
                    status = ErrorCodes.DisconnectedGraphs
                    Processface = True
                ElseIf m.MeshCompletionState = MeshStatus.FacePerimeterConnectionError Then
                    status = ErrorCodes.FaceConnectionError
                    If Not m.FatalPerimeterError Then
                        Processface = True
                    End If
                ElseIf m.MeshCompletionState = MeshStatus.MaxFacesPerCellExceeded Then
                    status = ErrorCodes.MaxFacesPerCell
                    Processface = True
                ElseIf m.MeshCompletionState = MeshStatus.MaxFacesPerFacepointExceeded Then
                    ' Too many faces per face point is reported with the same code as too many
                    ' faces per cell.
                    status = ErrorCodes.MaxFacesPerCell
                    Processface = True
                ElseIf m.MeshCompletionState = MeshStatus.NoGenerationAttempted Then
                    status = ErrorCodes.IncompleteCellMesh
                ElseIf m.MeshCompletionState = MeshStatus.FewerThanMinNumCells Then
                    status = ErrorCodes.LessThanMinCells
                ElseIf m.MeshCompletionState = MeshStatus.CellAreaTotalError Then
                    status = ErrorCodes.CellAreaTotalError
                    Processface = True
                ElseIf m.MeshCompletionState = MeshStatus.MinFaceLenError Then
                    status = ErrorCodes.UnknownError
                    Processface = True
                Else
                    status = ErrorCodes.UnknownError
                End If
            End If

            If Processface Then
                Dim sw As Stopwatch = Stopwatch.StartNew

                ' The per-cell face lists are flattened in two passes: first the total is counted
                ' to size cellFaces, then each list is copied in. For example, cells with 3, 4 and
                ' 5 faces give counts 3, 4, 5, start indexes 0, 3, 7 and a cellFaces array of 12
                ' entries.
                Dim FaceCellCount As Integer = 0
                ' Both passes walk the caller's cellCount, not a count read from the mesh.
                For i = 0 To cellCount - 1
                    FaceCellCount += m.CellFacesCount(i)
                Next
                ReDim cellFacesCount(cellCount - 1)
                ReDim cellFacesStartIndex(cellCount - 1)
                ReDim cellFaces(FaceCellCount - 1)
                FaceCellCount = 0
                For i = 0 To cellCount - 1
                    Dim arrCellFaces As Integer() = m.CellFaces(i)
                    ' A cell with no faces keeps a count and start index of zero, the defaults
                    ' left by ReDim.
                    If arrCellFaces.Count > 0 Then
                        cellFacesCount(i) = arrCellFaces.Count
                        cellFacesStartIndex(i) = FaceCellCount
                        Array.Copy(arrCellFaces, 0, cellFaces, FaceCellCount, arrCellFaces.Count)
                        FaceCellCount += arrCellFaces.Count
                    End If
                Next
                facePointCount = m.FacePointCount
                ReDim facePointX(facePointCount - 1)
                ReDim facePointY(facePointCount - 1)
                ReDim facePointIsPerimeter(facePointCount - 1)
                For i = 0 To facePointCount - 1
                    ' FacePointXY writes the coordinates and perimeter flag straight into the
                    ' output array elements passed ByRef.
                    m.FacePointXY(i, facePointX(i), facePointY(i), facePointIsPerimeter(i))
                Next

                faceCount = m.FaceCount
                ReDim faceFPA(faceCount - 1)
                ReDim faceFPB(faceCount - 1)
                ReDim faceCellA(faceCount - 1)
                ReDim faceCellB(faceCount - 1)
                ReDim faceIsPerimeter(faceCount - 1)
                ' The first pass over faces copies endpoints and adjacent cells and also totals
                ' the internal points, so the flat coordinate arrays can be sized exactly.
                Dim faceCounter As Integer = 0
                For i = 0 To faceCount - 1
                    Dim fac = m.Faces(i)
                    faceFPA(i) = fac.fpA
                    faceFPB(i) = fac.fpB
                    faceCellA(i) = fac.cellA
                    faceCellB(i) = fac.cellB
                    faceIsPerimeter(i) = m.FaceIsPerimeter(i)
                    If fac.InternalPoints IsNot Nothing Then faceCounter += fac.InternalPoints.Count
                Next

                ReDim faceInternalStartIndex(faceCount - 1)
                ReDim faceInternalCount(faceCount - 1)
                ReDim faceInternalX(faceCounter - 1)
                ReDim faceInternalY(faceCounter - 1)
                faceCounter = 0
                ' The second pass lays out internal points using the same start-index scheme as
                ' cellFaces. Faces without internal points keep a start and count of zero.
                For i = 0 To faceCount - 1
                    Dim fac = m.Faces(i)
                    If fac.InternalPoints IsNot Nothing Then
                        faceInternalStartIndex(i) = faceCounter
                        faceInternalCount(i) = fac.InternalPoints.Count
                        For j = 0 To faceInternalCount(i) - 1
                            faceInternalX(faceCounter) = fac.InternalPoints(j).X
                            faceInternalY(faceCounter) = fac.InternalPoints(j).Y
                            faceCounter += 1
                        Next 'j
                    End If
                Next 'i
                sw.Stop()
            Else
                ' When faces are not processed, the cell-face arrays are cleared, while face and
                ' face-point counts stay at the zero set earlier.
                cellFacesCount = Nothing
                cellFacesStartIndex = Nothing
                cellFaces = Nothing
            End If
        Catch ex As Exception
            ' On any exception the counts are zeroed and the exception text and stack trace are
            ' appended to whatever message was already set.
            facePointCount = 0
            faceCount = 0
            BadPointCount = 0
            status = ErrorCodes.UnknownError
            statusMessage &= "  Exception thrown during mesh creation = " & ex.Message
            statusMessage &= "  Stack Trace = " & ex.StackTrace
        End Try
    End Sub

    ''' <summary>
    ''' Switches the shared units system to match SIUnits before building. This is a process-wide
    ''' side effect that persists after the call.
    ''' </summary>
    Private Shared Function CreateMesh(SIUnits As Boolean, location As Drawing.Point, name As String, perimeterCount As Integer, perimeterX As Double(), perimeterY As Double(), breaklinesStartIndex As Integer(), ByRef breaklinesX As Double(), ByRef breaklinesY As Double(), cellCount As Integer, cellX As Double(), cellY As Double()) As MeshFV2D
        If SIUnits Then
            SharedData.SetUnitsSystem(SharedData.EnumUnits.SIUnits)
        Else
            SharedData.SetUnitsSystem(SharedData.EnumUnits.USCustomary)
        End If

        Dim m As MeshFV2D
        Dim perimPMs As New PointMs()
        ' Only the first perimeterCount coordinates are taken as the perimeter polygon.
        perimPMs.AddRange(perimeterCount, perimeterX, perimeterY)

        Dim perim As New RasMapperLib.Polygon(perimPMs)

        Dim breaklines As Polyline = Nothing

        ' Breaklines are built only when more than one X coordinate is supplied. The flat
        ' coordinate arrays are combined with breaklinesStartIndex into a single Polyline.
        If breaklinesX.Count > 1 Then
            Dim breaklinePMs As New PointMs()
            breaklinePMs.AddRange(breaklinesX.Length, breaklinesX, breaklinesY)
            breaklines = New Polyline(breaklinePMs, breaklinesStartIndex)
        End If

        ' The cell-center arrays are wrapped as points rather than copied point by point.
        Dim cells As New VirtualPointMs(cellCount, cellX, cellY)
        If location.X >= 0 Then
            Dim locationY As Integer = location.Y
        End If
        ' Generation happens in the MeshFV2D constructor; its completion state is inspected by the
        ' caller.
        m = New MeshFV2D(perim, CType(cells, IPoints), breaklines, Nothing)
        Return m
    End Function

    ''' <summary>
    ''' Scans RASMapper/Terrains/Layer nodes for the first exact, case-sensitive Name match. Returns
    ''' Nothing when no layer matches or its Type is not "TerrainLayer".
    ''' </summary>
    Public Shared Function GetTerrainFromXML(ByVal doc As Xml.XmlDocument, ByVal layername As String) As TerrainLayer
        Dim terrainNode As Xml.XmlNode = Nothing
        For Each n As Xml.XmlNode In doc.SelectNodes("RASMapper/Terrains/Layer")
            ' Nodes without attributes are skipped instead of failing.
            Dim nameAttr = If(n.Attributes Is Nothing, Nothing, n.Attributes("Name"))
            If nameAttr IsNot Nothing AndAlso nameAttr.Value = layername Then
                terrainNode = n
                Exit For
            End If
        Next
        If terrainNode Is Nothing Then Return Nothing

        Dim type = RasMapperLib.Utilities.XML.StringAttribute(terrainNode, "Type", "")
        If type = "TerrainLayer" Then
            Dim newTerrainLayer As New TerrainLayer(layername)
            newTerrainLayer.XMLLoad(terrainNode)
            Return newTerrainLayer
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns an empty string when the document or projection node is absent; otherwise the node's
    ''' Filename is resolved relative to baseFilename.
    ''' </summary>
    Public Shared Function GetSRSFromRasmapDoc(doc As Xml.XmlDocument, baseFilename As String) As String
        Dim projectionNode = GetSRSXMLNode(doc)
        If (projectionNode Is Nothing) Then
            Return ""
        End If
        Return Utilities.Path.MakeAbsolute(Utilities.XML.StringAttribute(projectionNode, "Filename", ""), baseFilename)
    End Function

    Private Shared Function GetSRSXMLNode(doc As Xml.XmlDocument) As Xml.XmlNode
        If (doc Is Nothing) Then Return Nothing
        ' The document's root element must be RASMapper for a projection node to be found.
        Dim mapperNode = doc.SelectSingleNode("RASMapper")
        If (mapperNode Is Nothing) Then Return Nothing
        Return mapperNode.SelectSingleNode("RASProjectionFilename")
    End Function

    Public Shared Function GetMapLayerFromXML(ByVal doc As Xml.XmlDocument, ByVal layername As String) As FeatureLayer
        If (doc Is Nothing) Then Return Nothing
        ' Selects the first map layer whose Name attribute equals layername; a null document or no
        ' match returns Nothing.
        Dim node = doc.SelectSingleNode("RASMapper/MapLayers/Layer[@Name='" & layername & "']")
        If (node Is Nothing) Then Return Nothing

        Dim layerType = RasMapperLib.Utilities.XML.StringAttribute(node, "Type", "")

        Dim newlayer = Layer.XMLLoadFilename(node, "")
        Throw New Exception("Rasmap file needs to be well known for this function to work.")
    End Function

    ''' <summary>
    ''' Opens each candidate file with GDAL and keeps the readable ones. A file with subdatasets is
    ''' kept even without bands. A file without subdatasets is kept only if it has at least one
    ''' band. BaseDatasetsExist becomes True once any kept file has bands.
    ''' </summary>
    Public Sub ImportRasterFilesAndSubDataSets(ByRef candidateFiles As String(), ByRef fileCount As Integer, ByRef filenames As String(),
                                           ByRef BaseDatasetsExist As Boolean,
                                           ByRef subDatasetCount As Integer, ByRef SubDatasets As String(),
                                           prog As Utility.Progress.ProgressReporter)
        BaseDatasetsExist = False
        Dim importFilenames As New List(Of String)
        Dim subDatasetNames As New List(Of String)

        For i As Integer = 0 To candidateFiles.Count - 1
            Try
                Dim filename = candidateFiles(i)
                ' Files GDAL cannot open or read are skipped silently, but progress is still
                ' reported for them.
                Using gr As New GDALRaster(filename)
                    Dim rasterSubDatasets = gr.GetSubDatasets
                    If rasterSubDatasets.Count > 0 Then
                        importFilenames.Add(filename)
                        For Each key As String In rasterSubDatasets.Keys
                            Dim subdatasetname = GDALSubDatasetName(key)
                            ' Subdataset names are de-duplicated case-insensitively across all
                            ' files, then sorted the same way after the loop.
                            If Not subDatasetNames.Contains(subdatasetname, StringComparer.CurrentCultureIgnoreCase) Then
                                subDatasetNames.Add(subdatasetname)
                            End If
                        Next
                        If Not BaseDatasetsExist Then BaseDatasetsExist = (gr.GetBandCount > 0)
                    Else
                        If gr.GetBandCount > 0 Then
                            BaseDatasetsExist = True
                            importFilenames.Add(filename)
                        End If
                    End If
                End Using
            Catch ex As Exception
            End Try
            ' Progress is the share of candidates processed so far; with 4 files, finishing the
            ' second reports 100 × 2/4 = 50.
            prog.ReportProgress(CInt(100.0F * CSng((i + 1) / candidateFiles.Count)))
        Next
        fileCount = importFilenames.Count
        filenames = importFilenames.ToArray

        subDatasetNames.Sort(comparer:=StringComparer.CurrentCultureIgnoreCase)
        subDatasetCount = subDatasetNames.Count
        SubDatasets = subDatasetNames.ToArray
    End Sub

    ''' <summary>
    ''' Keeps the text after the last colon, so "A:B:C" yields "C"; a key without a colon is
    ''' returned whole.
    ''' </summary>
    Private Function GDALSubDatasetName(subDSKey As String) As String
        Dim components = subDSKey.Split(":"c)
        Return components.LastOrDefault
    End Function

    ''' <summary>
    ''' Lists terrain files from the shared rasmap document, resolved relative to the shared rasmap
    ''' filename. Layers with an empty Filename are skipped, and a missing document gives an empty
    ''' array.
    ''' </summary>
    Public Shared Function TerrainFilesAvailable() As String()
        Dim files As New List(Of String)
        Dim doc = SharedData.RasMapDoc
        If doc IsNot Nothing AndAlso doc.DocumentElement IsNot Nothing Then
            Dim layers As Xml.XmlNodeList = doc.DocumentElement.SelectNodes("Terrains/Layer")
            For Each nn In layers
                Dim terrainFilename = Utilities.XML.StringAttribute(nn, "Filename", "")
                If terrainFilename <> "" Then
                    Dim absTerrainFilename = Utilities.Path.MakeAbsolute(terrainFilename, SharedData.RasMapFilename)
                    files.Add(absTerrainFilename)
                End If
            Next
        End If
        Return files.ToArray()
    End Function

    ''' <summary>
    ''' Copies the whole Geometry group, plus the root attributes, to the destination.
    ''' </summary>
    Public Shared Function H5_CopyGeometryGroup(sourceFilename As String, destinationFilename As String) As Boolean
        Return H5_CopyGeometryBase(sourceFilename, destinationFilename, False)
    End Function

    ''' <summary>
    ''' Copies only the Geometry attributes plus the mesh region, pipe link and pipe node data,
    ''' which are moved by their own Migrate routines.
    ''' </summary>
    Public Shared Function H5_CopyGeometryH5OnlyData(sourceFilename As String, destinationFilename As String) As Boolean
        Return H5_CopyGeometryBase(sourceFilename, destinationFilename, True)
    End Function

    Private Shared Function H5_CopyGeometryBase(sourceFilename As String, destinationFilename As String, copyDotNetOnly As Boolean) As Boolean
        Try
            Using h5 = New H5Reader(sourceFilename)
                Using h52 = New H5Writer(destinationFilename)
                    If copyDotNetOnly Then
                        h52.CreateGroup("Geometry")
                        h5.CopyAttributesTo(h52, "Geometry", "Geometry")
                        MeshRegionLayer.Migrate(h5, h52)
                        RASPipeLinks.Migrate(h5, h52)
                        RASPipeNodes.Migrate(h5, h52)
                    Else
                        h5.CopyAttributesTo(h52, "/", "/")
                        h5.CopyTo(h52, "Geometry", "Geometry")
                    End If

                    ' These version date attributes are removed from the destination's Geometry
                    ' group after either kind of copy, so the copy does not carry the source's
                    ' stamps.
                    Dim deleteKeys As String() = {"Ras.exe Date",
                                                    "RasMapperLib.dll Date",
                                                    "RasUnsteady64.exe Date",
                                                    "RasSteady64.exe Date",
                                                    "RasSediment64.exe Date",
                                                    "RasGeomPreprocess64.exe Date",
                                                    "RasUnsteadySediment64.exe Date"}
                    For Each k In deleteKeys
                        If h52.ExistsAsAttribute("Geometry", k) Then
                            h52.DeleteAttribute("Geometry", k)
                        End If
                    Next
                End Using
            End Using

            ' Associated filenames are updated only when the two files sit in different
            ' directories, compared case-insensitively. This runs after both HDF5 files have been
            ' closed.
            If Not (Path.GetDirectoryName(sourceFilename).Equals(Path.GetDirectoryName(destinationFilename), StringComparison.OrdinalIgnoreCase)) Then
                RASGeometry.UpdateAssociatedFilenames(sourceFilename, destinationFilename)
            End If

            Return True
        Catch ex As Exception
            ' Any failure while opening, copying or updating is reported only as False.
            Return False
        End Try
    End Function
End Class
