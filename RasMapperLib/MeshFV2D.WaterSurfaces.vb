' Turns per-cell water surface elevations into per-face water surfaces for a 2D finite-volume
' mesh, then into per-facepoint values, and derives downhill flow paths and sinks from face and
' cell elevations. The public ComputeFaceWaterSurfaces overloads look up the two cells' surfaces
' and, based on SharedData.FaceWSMode, dispatch to one of two rule sets that also classify the
' face's HydraulicConnection. ComputeFacePointWSs then takes an array of those FaceValues indexed
' by face, and treats -9999 on either side as a missing value. The centroid cache must be filled
' by EnsureFaceCentroidCached before FaceCentroidDistance reads it, while GetFaceMidSide fills its
' own cache on demand. The remaining members report mesh status, extent bounds and display flags
' to the Feature base.
Option Strict On
Option Explicit On

Imports RasMapperLib.Mesh

Partial Public Class MeshFV2D
    Inherits Feature


    'Nodes                  - coordinates of sinks
    'Facepoints             - unique locations (in the interior) where cell faces are connected together or 
    '                            where an boundary edge points are
    'Cells                  - simple polygon used for computation
    'Faces                  - line segment connecting two connected facepoints. A face may have a length of 0
    '                            if it is connected to a boundary condition.
    'Cell-Facepoint CCW (counter clockwise) Index - list of facepoint ids ordered in the counter clockwise direction


    ''' <summary>
    ''' Compute the water surface elevations on either side of a face
    ''' Each cell in a face can have it's own water surface
    ''' </summary>
    ''' <param name="f"></param>
    ''' <param name="cellWSA"></param>
    ''' <param name="cellWSB"></param>
    ''' <returns></returns>
    Public Function ComputeFaceWSsBENPrev(f As Integer, cellWSA As Single, cellWSB As Single) As FaceValues
        ' Works in three tiers. A dry cell or a perimeter face masks each dry side with -9999 and
        ' reports no connection. If both surfaces are at or below the face's lowest point, they
        ' pass through unchanged. Otherwise the face gets one shared value: the higher surface for
        ' backfill or deep flow, or a blend from the bed-step formula.
        Dim fv As FaceValues
        Dim face = Faces(f)
        Dim cA As Integer = face.cellA
        Dim cB As Integer = face.cellB

        'These values do not account for profile at virtual cells
        Dim iZMinA = _cells(cA).MinimumElevation
        Dim iZMinB = _cells(cB).MinimumElevation
        Dim iZFace = face.MinimumElevation

        ' For a virtual cell, the bed is taken as the face's lowest elevation. A is tested first,
        ' so if both cells are virtual only A is adjusted.
        Dim bIsVirtualA As Boolean = CellIsVirtual(cA)
        Dim bIsVirtualB As Boolean = CellIsVirtual(cB)

        If bIsVirtualA Then
            iZMinA = iZFace
        ElseIf bIsVirtualB Then
            iZMinB = iZFace
        End If

        ' A cell counts as dry unless its surface exceeds its bed by more than
        ' RASResults.MinWSPlotTolerance. For example, a bed of 10.0 with a tolerance of 0.01 needs
        ' a surface above 10.01.
        Dim CellADry As Boolean = (cellWSA <= iZMinA + RASResults.MinWSPlotTolerance)
        Dim CellBDry As Boolean = (cellWSB <= iZMinB + RASResults.MinWSPlotTolerance)

        ' Perimeter faces take this branch even when both cells are wet, so they report no
        ' connection and each wet side keeps its own surface.
        If CellADry OrElse CellBDry OrElse FaceIsPerimeter(f) Then
            'one or more of them is dry, set the face ws to something small (the min), or use NaN?
            'this should indicate that water velocity should be zero
            If CellADry Then
                ' -9999 is the missing marker that ComputeFacePointWSs skips when fitting
                ' facepoint values.
                fv.ValueA = -9999
            Else
                fv.ValueA = cellWSA
            End If
            If CellBDry Then
                fv.ValueB = -9999
            Else
                fv.ValueB = cellWSB
            End If
            fv.HydraulicConnection = HydraulicConnection.None
        ElseIf (cellWSA <= iZFace) AndAlso (cellWSB <= iZFace) Then
            'both cells are dry
            fv.ValueA = cellWSA
            fv.ValueB = cellWSB
            fv.HydraulicConnection = HydraulicConnection.None
        Else
            ' At this point at least one surface is above the face's lowest point, so the higher
            ' surface, dWSmax, is above it too.
            Dim iCellIndexMax = 0
            Dim dWSmax = 0.0F
            ' Equal surfaces make B the maximum.
            If cellWSA > cellWSB Then
                iCellIndexMax = (cA)
                dWSmax = cellWSA
            Else
                iCellIndexMax = (cB)
                dWSmax = cellWSB
            End If
            ' rIncrement is the bed step from A to B.
            Dim rIncrement As Single = (iZMinB - iZMinA)
            ' A non-positive product means the higher surface sits over the lower or equal bed.
            ' For example, A at surface 12 on bed 8 and B at surface 11 on bed 9 gives
            ' (11-12)*(9-8) = -1, so the face takes 12. Equal beds always land here, which keeps
            ' the divisions by rIncrement below from seeing zero.
            If (cellWSB - cellWSA) * rIncrement <= 0.0F Then     'backfill condition
                fv.ValueA = dWSmax
                fv.ValueB = dWSmax
                fv.HydraulicConnection = HydraulicConnection.Backfill
                Return fv
            End If
            'first lets consider the face where we might want to remove the middle term. First rule out dL=0
            rIncrement = Math.Abs(rIncrement)         'dzMin mag difference

            ' From here water runs downhill: the cell with the higher surface also has the higher
            ' bed, and rIncrement is the non-zero size of the bed step. rdZDV is the depth in that
            ' higher cell, measured from its own stored bed even when the virtual adjustment
            ' changed iZMinA or iZMinB.
            Dim rhigDzMin As Single = _cells(iCellIndexMax).MinimumElevation
            Dim rdZDV As Single = dWSmax - rhigDzMin
            ' A depth of at least twice the bed step counts as deep, and the face takes the higher
            ' surface outright.
            If rdZDV >= (2.0F * rIncrement) Then
                fv.ValueA = dWSmax
                fv.ValueB = dWSmax
                fv.HydraulicConnection = HydraulicConnection.DownhillDeep
                Return fv
            Else
                Dim rZ As Single
                Dim rMinWS As Single = Math.Min(cellWSA, cellWSB)
                Dim rWSe As Single = Math.Max(iZFace, rMinWS)                 ' Critical Layer below which only treat inertial effect
                Dim rdZ As Single = CSng(rWSe - rhigDzMin)          '
                ' Worked example with beds 12 (A) and 10 (B), surfaces 13 and 11, and a face low
                ' point of 11.5. The step is 2, the depth 1, rWSe 11.5 and rdZ -0.5, so rZ = 11.5
                ' + (1 - 0.25)/4 = 11.6875, a shallow connection.
                rZ = rWSe + ((rdZDV * rdZDV) - (rdZ * rdZ)) / (2.0F * rIncrement)
                If rdZDV > rIncrement Then
                    ' When the depth is between one and two bed steps, the result blends linearly
                    ' from rZ toward dWSmax. The weights sum to rIncrement, so at a depth of two
                    ' steps it equals dWSmax and meets the deep case. With surface 15 instead of
                    ' 13 in the example, depth 3 gives rZ 13.6875 and then (1*13.6875 + 1*15)/2 =
                    ' 14.34375.
                    rZ = ((2.0F * rIncrement - rdZDV) * rZ + (rdZDV - rIncrement) * dWSmax) / rIncrement
                    fv.HydraulicConnection = HydraulicConnection.DownhillIntermediate
                Else
                    fv.HydraulicConnection = HydraulicConnection.DownhillShallow
                End If
                fv.ValueA = rZ
                fv.ValueB = rZ
                Return fv
            End If
        End If
        Return fv
    End Function

    ''' <summary>
    ''' Uses the same tiers as ComputeFaceWSsBENPrev and is chosen when the face mode is Adjusted.
    ''' Virtual cells keep their own bed elevations and are instead masked with -9999 in the dry or
    ''' perimeter branch. A levee case is tested ahead of backfill.
    ''' </summary>
    Public Function ComputeFaceWSsNew(f As Integer, cellWSA As Single, cellWSB As Single) As RasMapperLib.Mesh.FaceValues
        Dim fv As FaceValues
        Dim face = Faces(f)
        Dim cA As Integer = face.cellA
        Dim cB As Integer = face.cellB

        'These values do not account for profile at virtual cells
        Dim iZMinA = _cells(cA).MinimumElevation
        Dim iZMinB = _cells(cB).MinimumElevation
        Dim iZFace = face.MinimumElevation

        Dim CellADry As Boolean = (cellWSA <= iZMinA + RASResults.MinWSPlotTolerance)
        Dim CellBDry As Boolean = (cellWSB <= iZMinB + RASResults.MinWSPlotTolerance)

        If CellADry OrElse CellBDry OrElse FaceIsPerimeter(f) Then
            'one or more of them is dry, set the face ws to something small (the min), or use NaN?
            'this should indicate that water velocity should be zero
            If CellADry OrElse CellIsVirtual(cA) Then
                fv.ValueA = -9999
            Else
                fv.ValueA = cellWSA
            End If
            If CellBDry OrElse CellIsVirtual(cB) Then
                fv.ValueB = -9999
            Else
                fv.ValueB = cellWSB
            End If
            fv.HydraulicConnection = HydraulicConnection.None
        ElseIf (cellWSA <= iZFace) AndAlso (cellWSB <= iZFace) Then
            'both cells are dry
            fv.ValueA = cellWSA
            fv.ValueB = cellWSB
            fv.HydraulicConnection = HydraulicConnection.None
        Else
            ' As in the other rule set, equal surfaces make B the maximum. zmin is the bed of the
            ' cell holding dWSmax.
            Dim iCellIndexMax As Integer
            Dim dWSmax As Single
            Dim dWSmin As Single

            Dim zmin As Single

            Dim iZMin As Single
            Dim iZMax As Single

            If cellWSA > cellWSB Then
                iCellIndexMax = (cA)
                dWSmax = cellWSA
                dWSmin = cellWSB
                zmin = _cells(iCellIndexMax).MinimumElevation
            Else
                iCellIndexMax = (cB)
                dWSmax = cellWSB
                dWSmin = cellWSA
                zmin = _cells(iCellIndexMax).MinimumElevation
            End If
            Dim rIncrement As Single = (iZMinB - iZMinA)

            ' Kept as a flag instead of returning at once, because a levee condition takes
            ' precedence over backfill. Equal beds always set it, so the divisions by rIncrement
            ' below never see zero.
            Dim backfill As Boolean = (cellWSB - cellWSA) * rIncrement <= 0.0F      'backfill condition

            rIncrement = Math.Abs(rIncrement)         'dzMin mag difference

            ' iZMin is the depth of the higher-surface cell. iZMax is the higher of the face low
            ' point and the lower surface. They play the roles of rdZDV and rWSe in
            ' ComputeFaceWSsBENPrev.
            iZMin = dWSmax - zmin 'depth 
            iZMax = Math.Max(iZFace, dWSmin)
            Dim rdZ As Single = iZMax - zmin

            ' dH is the head of the higher surface over the face low point. This branch makes it
            ' positive, so the ratio below cannot divide by zero.
            Dim dH = dWSmax - iZFace
            Dim avg_ws_dH As Boolean = False
            AvgWaterSurfaceWithCritCheck(cellWSA, cellWSB, dWSmax, iZFace, avg_ws_dH)
            ' In every connected outcome of this method, avgWs carries dWSmax. The helper call
            ' above contributes only its flag.
            Dim avgWs = dWSmax
            ' A levee needs two things: the average surface is at or under the point two-thirds of
            ' the way from the face low point up to dWSmax, and the high cell's depth is more than
            ' twice that head. For example, surfaces 20 and 14, face low 17 and bed 10 give an
            ' average of 17, under the cap of 19, and a depth-to-head ratio of 10/3 = 3.33, so it
            ' is a levee.
            Dim levee = avg_ws_dH AndAlso (iZMin / dH > 2)

            If levee OrElse backfill Then
                If levee Then
                    ' Only the high side is raised; the lower side keeps its own surface, so the
                    ' two face values differ.
                    If iCellIndexMax = cA Then
                        fv.ValueA = avgWs
                        fv.ValueB = cellWSB
                    Else
                        fv.ValueA = cellWSA
                        fv.ValueB = avgWs
                    End If
                    fv.HydraulicConnection = HydraulicConnection.Levee
                Else 'backfill
                    fv.ValueA = avgWs
                    fv.ValueB = avgWs
                    fv.HydraulicConnection = HydraulicConnection.Backfill
                End If
            Else
                ' The deep, intermediate and shallow cases use the same formulas as
                ' ComputeFaceWSsBENPrev, with avgWs in place of dWSmax.
                If iZMin >= (2.0F * rIncrement) Then
                    fv.ValueA = avgWs
                    fv.ValueB = avgWs
                    fv.HydraulicConnection = HydraulicConnection.DownhillDeep
                Else
                    Dim rZ = iZMax + ((iZMin * iZMin) - (rdZ * rdZ)) / (2.0F * rIncrement)

                    If iZMin > rIncrement Then
                        rZ = ((2.0F * rIncrement - iZMin) * rZ + (iZMin - rIncrement) * avgWs) / rIncrement
                        fv.HydraulicConnection = HydraulicConnection.DownhillIntermediate
                    Else
                        fv.HydraulicConnection = HydraulicConnection.DownhillShallow
                    End If
                    fv.ValueA = rZ
                    fv.ValueB = rZ
                End If
            End If
        End If
        Return fv
    End Function
    ''' <summary>
    ''' Reads both cells' surfaces from an array indexed by cell number, then dispatches on the face
    ''' mode.
    ''' </summary>
    Public Function ComputeFaceWaterSurfaces(f As Integer, cellWS() As Single) As FaceValues
        Dim fc As Mesh.Face = Faces(f)
        Return ComputeFaceWaterSurfaces(f, cellWS(fc.cellA), cellWS(fc.cellB))
    End Function

    ''' <summary>
    ''' Works like the array overload but is keyed by cell number. A cell missing from the
    ''' dictionary makes the indexer throw KeyNotFoundException.
    ''' </summary>
    Public Function ComputeFaceWaterSurfaces(f As Integer, cellWS As Dictionary(Of Integer, Single)) As FaceValues
        Dim fc As Mesh.Face = Faces(f)
        Dim fv = ComputeFaceWaterSurfaces(f, cellWS(fc.cellA), cellWS(fc.cellB))
        Return fv
    End Function
    ''' <summary>
    ''' Adjusted mode uses ComputeFaceWSsNew; every other mode uses ComputeFaceWSsBENPrev.
    ''' </summary>
    Private Function ComputeFaceWaterSurfaces(f As Integer, cellWSA As Single, cellWSB As Single) As FaceValues
        Dim fv As FaceValues
        If (SharedData.FaceWSMode = SharedData.FaceWSMethod.Adjusted) Then
            fv = ComputeFaceWSsNew(f, cellWSA, cellWSB)
        Else
            fv = ComputeFaceWSsBENPrev(f, cellWSA, cellWSB)
        End If
        Return fv
    End Function
    ''' <summary>
    ''' Check if a critical fix is neeeded. resets and returns false if not
    ''' </summary>
    ''' <param name="cellWSA"></param>
    ''' <param name="cellWSB"></param>
    ''' <param name="maxWSEL"></param>
    ''' <param name="minZFace"></param>
    ''' <returns>returns true and sets wasCritCapUsed when this happens </returns>
    ''' <remarks>ported from prg12.4, terrain2.f in AvgCell2Face_LookupTable</remarks>
    Private Function AvgWaterSurfaceWithCritCheck(cellWSA As Single, cellWSB As Single, maxWSEL As Single, minZFace As Single, ByRef wasCritCapUsed As Boolean) As Single
        ' The cap is the point two-thirds of the way from minZFace up to maxWSEL. Surfaces 20 and
        ' 14 with a face at 17 average 17 against a cap of 19, so the flag is set and 19 is
        ' returned. Surfaces 20 and 19 average 19.5, above the cap, so the flag is cleared and
        ' 19.5 is returned.
        Dim avgWs As Single = (cellWSA + cellWSB) * 0.5F
        Dim minEffectiveWS = (maxWSEL - minZFace) * 0.6666666666666666F + minZFace
        If avgWs > minEffectiveWS Then
            wasCritCapUsed = False
            Return avgWs
        End If
        wasCritCapUsed = True
        Return minEffectiveWS
    End Function


    ''' <summary>
    ''' Ported from Prg10.4 hydsetup.f
    ''' First portion compute averaged facepoint values from surrounding TF locations
    ''' </summary>
    ''' <param name="fp"></param>
    Public Function ComputeFacePointWSs(fp As Integer, faceWSs() As FaceValues, GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single()
        ' Returns one value per face attached to the facepoint, in the facepoint's local face
        ' order. Going counterclockwise, hydraulically connected faces are grouped into runs
        ' bounded by disconnected faces. Each run's samples feed a planar regression built at the
        ' facepoint's location, and every face in that run receives the solved value.
        Dim fpt = FacePoints(fp)
        Dim computedFPws(fpt.Faces.Count - 1) As Single 'every element must be assigned a value somewhere in this function
        Dim allFPsMasked As Boolean = True
        ' Every slot starts as -9999. If no face has a real value on either side, the method
        ' returns these markers unchanged.
        For iTF = 0 To fpt.Faces.Count - 1
            computedFPws(iTF) = -9999
            Dim fi As Integer = fpt.Faces(iTF)

            If faceWSs(fi).ValueA <> -9999 Then allFPsMasked = False
            If faceWSs(fi).ValueB <> -9999 Then allFPsMasked = False
        Next


        If allFPsMasked Then
            'all of the faces of the cell are hydraulically disconnected, 
            'computedFPws will remain filled with missing values
            Return computedFPws
        End If

        ' The regression is reused for each run and cleared at the run's start.
        Dim pr = New PlanarRegressionZ(fpt.Point)
        Dim rightHandList As New List(Of Tuple(Of Point2Double, Single, Single))
        For iTF = 0 To fpt.Faces.Count - 1
            ' Only an unfilled slot starts a new run. A run that gathered no samples leaves its
            ' slots at -9999, because only non-marker values were added.
            If computedFPws(iTF) = -9999 Then
                pr.Clear()
                Dim iStart = iTF
                Dim iEnd = iStart
                ' Walks counterclockwise to the next disconnected face, or all the way round to
                ' iStart when every face is connected.
                Do
                    iEnd = fpt.CCWFaceByLocalIndex(iEnd)
                Loop Until ((Not faceWSs(fpt.Faces(iEnd)).IsHydraulicallyConnected) Or (iEnd = iStart))

                Dim iv = iStart
                ' Backs up clockwise over connected faces so that iv lands on the disconnected
                ' face that opens the run. After a full circle, iv stays at iStart and the run is
                ' the whole ring.
                If iv <> iEnd Then
                    'move to start of block
                    Do While faceWSs(fpt.Faces(iv)).IsHydraulicallyConnected
                        iv = fpt.CWFaceByLocalIndex(iv)
                    Loop
                End If

                Dim cellWS As Double
                Dim temp_iv As Integer = iv
                ' Samples run from iv up to, but not including, iEnd. Each face contributes ValueA
                ' when its fpA is this facepoint and ValueB otherwise, and its raw value is stored
                ' until the fitted value replaces it.
                Do
                    Dim f = fpt.Faces(temp_iv)
                    If Faces(f).fpA = fp Then
                        cellWS = faceWSs(f).ValueA
                    Else
                        cellWS = faceWSs(f).ValueB
                    End If
                    If cellWS <> -9999 Then pr.Add(GetFaceApplicationPoint(f), cellWS)
                    computedFPws(temp_iv) = CSng(cellWS)

                    temp_iv = fpt.CCWFaceByLocalIndex(temp_iv)
                Loop While (temp_iv <> iEnd)

                ' The disconnected face that closes the run contributes the opposite side from the
                ' one the rule above would take.
                Dim nextf = fpt.Faces(iEnd)
                If Not faceWSs(nextf).IsHydraulicallyConnected Then
                    If Faces(nextf).fpA = fp Then
                        cellWS = faceWSs(nextf).ValueB
                    Else
                        cellWS = faceWSs(nextf).ValueA
                    End If
                    If cellWS <> -9999 Then pr.Add(GetFaceApplicationPoint(nextf), cellWS)
                End If

                ' The fitted value overwrites every slot in the run, so a face with a -9999 side
                ' still gets the run's value.
                If pr.Count > 0 Then
                    Dim rwse As Single = CSng(pr.SolveZ())
                    temp_iv = iv
                    Do
                        computedFPws(temp_iv) = rwse
                        temp_iv = fpt.CCWFaceByLocalIndex(temp_iv)
                    Loop While temp_iv <> iEnd
                End If

                ' A run that starts and ends on the same face has covered the whole ring, so no
                ' other runs remain.
                If iv = iEnd Then
                    Exit For
                End If


            End If
        Next

        Return computedFPws

    End Function
    ''' <summary>
    ''' Fills the midside cache once, and only when USE_FACE_MIDSIDE_CACHING is on. For a face
    ''' between two cells, the point is where the face polyline crosses the segment joining the two
    ''' cell centers; otherwise it is the polyline midpoint. SegmentIndex records which polyline
    ''' segment holds the point.
    ''' </summary>
    Public Sub EnsureFaceMidsideCached()
        If USE_FACE_MIDSIDE_CACHING Then
            If _faceMidside Is Nothing Then
                ReDim _faceMidside(Faces.Count - 1)
                Dim iFace = 0
                Dim onePoint As New FaceMidside
                Dim center As PointOnPolyline
                Dim f As Mesh.Face
                For iFace = 0 To Faces.Count - 1
                    f = Faces(iFace)
                    Dim side As Polyline = FacePolyline(iFace)
                    center = Nothing
                    ' A cell index of -1 marks a face with a single cell, which always falls back
                    ' to the midpoint.
                    If f.cellA <> -1 AndAlso f.cellB <> -1 Then
                        Dim line = New SegmentM(Me._cells(f.cellA).Point, Me._cells(f.cellB).Point)
                        Dim inter = side.GetLineIntersection(line)
                        If inter IsNot Nothing Then
                            center = inter.APointOnPolyline
                        End If
                    End If
                    If center Is Nothing Then
                        center = side.Midpoint
                    End If

                    onePoint.Point.X = center.PointM.X
                    onePoint.Point.Y = center.PointM.Y
                    onePoint.SegmentIndex = center.SegmentIndex
                    _faceMidside(iFace) = onePoint
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Takes the file name from the flow area and defers to the file-based overload.
    ''' </summary>
    Public Function EnsureFaceCentroidCached(d2FlowArea As RASD2FlowArea, meshName As String) As Boolean
        Return EnsureFaceCentroidCached(d2FlowArea.SourceFilename, meshName)
    End Function
    ''' <summary>
    ''' Reads the Faces Low Elevation Centroid dataset under the mesh's group once; later calls
    ''' return True without opening the file. A missing dataset returns False and leaves the cache
    ''' empty.
    ''' </summary>
    Public Function EnsureFaceCentroidCached(hdfFilename As String, meshName As String) As Boolean
        If _faceCentroidStation IsNot Nothing Then Return True
        Dim GN As String = MakeMeshGroupName(meshName)
        ' Using disposes the reader even on the early False return.
        Using reader = New H5Assist.VB.H5Reader(hdfFilename)
            Dim datasetPath As String = GN & "/Faces Low Elevation Centroid"
            If Not reader.ExistsAsDataset(datasetPath) Then Return False
            Dim cent As Single() = Nothing
            reader.ReadDataset(datasetPath, cent)
            _faceCentroidStation = cent
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Needs a successful EnsureFaceCentroidCached first, since the cache is indexed directly by
    ''' face.
    ''' </summary>
    Public Function FaceCentroidDistance(fidx As Integer) As Single
        Return _faceCentroidStation(fidx)
    End Function
    ''' <summary>
    ''' Returns the midpoint of the face segment.
    ''' </summary>
    Public Function FaceCentroidPoint(fidx As Integer) As PointM
        'expected to be smaller than the poly-vertices
        Dim polySide As Polyline = FaceSegment(fidx)
        Dim station As Double = FaceCentroidDistance(fidx)
        Return FaceSegment(fidx).MidPoint
    End Function


    ''' <summary>
    ''' With caching on, this fills the cache on first use and returns the stored entry. Without
    ''' caching, the crossing point is computed on every call and kept only if it lies strictly
    ''' between DefaultMinFaceLengthRatio and 0.95 of the way along the face. For example, a 10-unit
    ''' face crossed at 9.7 gives a fraction of 0.97 and uses the midpoint. The cached path does not
    ''' apply this fraction check.
    ''' </summary>
    Public Function GetFaceMidSide(fIdx As Integer) As FaceMidside
        If USE_FACE_MIDSIDE_CACHING Then
            If _faceMidside Is Nothing Then EnsureFaceMidsideCached()
            Return _faceMidside(fIdx)
        Else
            Dim fc = Faces(fIdx)
            Dim poly As Polyline = FacePolyline(fIdx)

            Dim center As PointOnPolyline = Nothing
            If fc.cellA <> -1 AndAlso fc.cellB <> -1 Then
                Dim line = New SegmentM(Me._cells(fc.cellA).Point, Me._cells(fc.cellB).Point)
                Dim inter = poly.GetLineIntersection(line)
                If inter IsNot Nothing Then
                    Dim pl = poly.Length
                    Dim frac As Double = poly.DistanceAlong(inter.APointOnPolyline) / pl
                    If frac > DefaultMinFaceLengthRatio And frac < 0.95 Then
                        center = inter.APointOnPolyline
                    End If
                End If
            End If
            If center Is Nothing Then
                center = poly.Midpoint
            End If
            Dim onePoint As New FaceMidside
            onePoint.Point.X = center.PointM.X
            onePoint.Point.Y = center.PointM.Y
            onePoint.SegmentIndex = center.SegmentIndex
            Return onePoint
        End If
    End Function

    ''' <summary>
    ''' Turns MeshCompletionState into display text, prefixing the BadIndexes count for per-item
    ''' errors. A complete mesh gives an empty string, and PerimeterPolygonError returns the stored
    ''' _statusMessage.
    ''' </summary>
    Public Function GetMeshErrorMessage() As String
        If (Me.MeshCompletionState = MeshStatus.Complete) Then
            Return ""
        ElseIf (Me.MeshCompletionState = MeshStatus.PointsOutsidePerimeter) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Points Outside of Perimeter")
        ElseIf (Me.MeshCompletionState = MeshStatus.DuplicatePoints) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Duplicate Cell Points")
        ElseIf (Me.MeshCompletionState = MeshStatus.DisconnectedGraphs) Then
            Return "Error - Disconnected Mesh Sections"
        ElseIf (Me.MeshCompletionState = MeshStatus.FacePerimeterConnectionError) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Face Perimeter Connection Error")
        ElseIf (Me.MeshCompletionState = MeshStatus.MaxFacesPerCellExceeded) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Maximum 8 Faces per Cell")
        ElseIf (Me.MeshCompletionState = MeshStatus.MaxFacesPerFacepointExceeded) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Maximum 8 Faces per FacePoint")
        ElseIf (Me.MeshCompletionState = MeshStatus.FewerThanMinPerimeterPoints) Then
            Return "Error - Needs More Perimeter Points"
        ElseIf (Me.MeshCompletionState = MeshStatus.FewerThanMinNumCells) Then
            Return "Error - Needs > 1 Cell"
        ElseIf (Me.MeshCompletionState = MeshStatus.CellAreaTotalError) Then
            Return "Cell Area Error"
        ElseIf (Me.MeshCompletionState = MeshStatus.MinFaceLenError) Then
            Return (Me.BadIndexes.Count.ToString() & " Error(s) - Minimum Face Length Exceeded")
        ElseIf (Me.MeshCompletionState = MeshStatus.PerimeterPolygonError) Then
            Return _statusMessage
        Else
            Return "Unknown Error"
        End If
    End Function

    ''' <summary>
    ''' Reports no intersection for any extent; the point overload below does the same.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        Return False
    End Function

    Public Overrides Function Intersects(PointM As PointM, nearDistance As Double) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' An incomplete mesh shows its error text; a complete one shows a fixed label.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not Me.IsComplete() Then
            Return ("Mesh: " & Me.GetMeshErrorMessage())
        Else
            Return "Mesh 2DFV"
        End If
    End Function

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return "Mesh 2DFV"
        End Get
    End Property

    ''' <summary>
    ''' Labels at the first perimeter point, falling back to the first cell's center, which needs at
    ''' least one cell.
    ''' </summary>
    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        If _perimeter IsNot Nothing Then
            Return _perimeter.FirstPointM

        Else
            Return New PointM(_cells(0).Point)

        End If
    End Function

    ''' <summary>
    ''' Z and M presence are inferred from the extent's minimums being non-NaN. Without an extent
    ''' both are False and every bound below is NaN.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            If _extent Is Nothing Then
                Return False
            Else
                Return Not Double.IsNaN(_extent.MinZ)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            If _extent Is Nothing Then
                Return False
            Else
                Return Not Double.IsNaN(_extent.MinM)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxX As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MaxX
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinX As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MinX
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxY As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MaxY
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MinY As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MinY
            End If
        End Get
    End Property

    Public ReadOnly Property MaxZ As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MaxZ
            End If
        End Get
    End Property

    Public ReadOnly Property MinZ As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MinZ
            End If
        End Get
    End Property

    Public ReadOnly Property MaxM As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MaxM
            End If
        End Get
    End Property

    Public ReadOnly Property MinM As Double
        Get
            If _extent Is Nothing Then
                Return Double.NaN
            Else
                Return _extent.MinM
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            If _extent Is Nothing Then
                Return False
            Else
                Return _extent.MaxMinXYDefined
            End If
        End Get
    End Property

    Public Overrides Function EqualXY(feature As Feature) As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Counts cells, not faces or facepoints.
    ''' </summary>
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return CellCount
        End Get
    End Property


    ''' <summary>
    ''' Gives each cell a downstream neighbor so that following DownstreamCell leads to a sink cell,
    ''' whose value stays -1. It then groups cells by sink and records the ridge faces between
    ''' sinks. Comparisons use each cell's lowest face elevation, its key, except when choosing the
    ''' sink inside a flat area, which uses cell beds. As a side effect it adds two debug layers to
    ''' the map.
    ''' </summary>
    Public Function ComputeFlowPaths() As CellFlowPathStruct()
        Dim cellData(CellCount - 1) As CellFlowPathStruct  '
        Dim cellMinimumFaceElev(CellCount - 1) As Single '

        'For each cell - find the face with the lowest value
        '   - if the face elev is equal the cell elevation, that cell has the same sink as the cell we're comparing to
        '   - if the face elev is > than the cell elevation, then it becomes a local sink (maybe it could be a ridge?)
        '   - if the face elev is < than the cell elevation, then it becomes the local high point
        For c = 0 To _cells.Count - 1
            ' Computed once because every later pass compares neighbors by this value.
            cellMinimumFaceElev(c) = CellMinimumFaceMinimum(c)
        Next

        For c = 0 To _cells.Count - 1
            Dim cidx = _cells(c)
            cellData(c).DownstreamCell = -1
            For Each f In cidx.Faces
                Dim fElev = Me.Faces(f).MinimumElevation
                Dim oc = Faces(f).OtherCell(c)
                ' Only faces at the cell's own lowest face elevation can carry outflow, since no
                ' face is lower than the key.
                If fElev > cellMinimumFaceElev(c) Then
                    'this is a ridge, different flow paths move away from this cell
                    Continue For
                End If

                ' The neighbor must be strictly lower; equal neighbors are left to the flat-area
                ' passes below.
                If cellMinimumFaceElev(oc) >= cellMinimumFaceElev(c) Then
                    'this is a pool, 
                    Continue For
                End If

                ' Among qualifying neighbors, the one with the lowest key wins. On a tie, the
                ' earlier face in the cell's list is kept.
                If cellData(c).DownstreamCell = -1 OrElse cellMinimumFaceElev(oc) < cellMinimumFaceElev(cellData(c).DownstreamCell) Then
                    'set it if it hasn't been set yet, or if the new value is lower
                    cellData(c).DownstreamCell = oc
                    cellData(c).DownstreamFace = f
                End If
            Next
        Next

        Dim cellEdge As New List(Of Integer)
        Dim temp As New List(Of Integer)
        Dim used As New BitArray(CellCount)
        'Find cells with no downstream flow path and a lower neighbor
        For c = 0 To CellCount - 1
            ' Seeds for flat areas are cells without an outlet that touch an equal-key neighbor
            ' that has one. A cell can be added once for each such neighbor.
            If cellData(c).DownstreamCell = -1 Then
                For Each f In _cells(c).Faces
                    Dim oc = Faces(f).OtherCell(c)
                    If cellMinimumFaceElev(oc) = cellMinimumFaceElev(c) Then
                        If cellData(oc).DownstreamCell <> -1 Then
                            cellEdge.Add(c)
                        End If
                    End If
                Next
            End If
        Next
        'Include neighbor cells with the same face elev
        Do While cellEdge.Count <> 0
            ' Each front cell drains into an equal-key neighbor that already has an outlet. It
            ' switches neighbors when that neighbor's outflow face is lower than the face the cell
            ' currently drains through.
            For Each c In cellEdge
                For Each f In _cells(c).Faces
                    'this is the face with the lowest elev for this cell
                    Dim oc = Faces(f).OtherCell(c)

                    If cellMinimumFaceElev(oc) = cellMinimumFaceElev(c) Then
                        'equal, the other cell must have a lower face or it would not be part of this area
                        If cellData(oc).DownstreamCell <> -1 Then
                            If cellData(c).DownstreamCell = -1 OrElse Faces(cellData(oc).DownstreamFace).MinimumElevation < Faces(cellData(c).DownstreamFace).MinimumElevation Then 'might have a choice, chose based on min face elevation
                                cellData(c).DownstreamCell = oc
                                cellData(c).DownstreamFace = f
                            End If
                        End If

                    End If
                Next
            Next

            ' The next front is the equal-key neighbors still without an outlet, each taken once
            ' thanks to the used bits. Outlets spread across the flat one ring at a time, and the
            ' loop ends when no such neighbor remains.
            temp.Clear()
            For Each c In cellEdge
                For Each f In _cells(c).Faces
                    'this is the face with the lowest elev for this cell
                    Dim oc = Faces(f).OtherCell(c)
                    If cellMinimumFaceElev(oc) = cellMinimumFaceElev(c) Then
                        If cellData(oc).DownstreamCell = -1 Then
                            If Not used(oc) Then
                                temp.Add(oc)
                                used(oc) = True
                            End If
                        End If
                    End If
                Next
            Next
            ' Swapping the lists reuses them instead of allocating new ones each round.
            Dim t = cellEdge
            cellEdge = temp
            temp = t
        Loop

        Dim buff As New Stack(Of Integer)

        Dim x As Integer
        Dim cc As Integer
        'Find cells with no downstream flow path but all equal neighboring face elevations
        For c = 0 To CellCount - 1
            ' A cell still without an outlet sits in a flat with no lower exit. A depth-first
            ' search over equal-key neighbors without outlets finds the cell with the lowest bed,
            ' x.
            If cellData(c).DownstreamCell = -1 Then
                used.SetAll(False)
                buff.Clear()
                buff.Push(c)
                x = c
                Do While (buff.Count <> 0)
                    cc = buff.Pop
                    For Each f In _cells(cc).Faces
                        Dim oc = Faces(f).OtherCell(cc)
                        If Not used(oc) AndAlso cellMinimumFaceElev(oc) = cellMinimumFaceElev(c) AndAlso cellData(oc).DownstreamCell = -1 Then
                            used(oc) = True
                            buff.Push(oc)
                            If _cells(oc).MinimumElevation < _cells(x).MinimumElevation Then
                                x = oc
                            End If
                        End If
                    Next
                Loop

                ' Breadth-first from x, each newly reached cell drains toward the cell it was
                ' reached from, so x stays the only cell without an outlet and becomes the flat's
                ' sink. For example, in a flat of three cells in a row with beds 5, 4 and 6, x is
                ' the middle cell and both ends point to it.
                cellEdge.Clear()
                cellEdge.Add(x)
                Do While (cellEdge.Count <> 0)
                    temp.Clear()
                    For Each ce In cellEdge
                        For Each f In _cells(ce).Faces
                            Dim oc = Faces(f).OtherCell(ce)
                            If cellMinimumFaceElev(oc) = cellMinimumFaceElev(ce) AndAlso cellData(oc).DownstreamCell = -1 AndAlso oc <> x Then
                                temp.Add(oc)
                                cellData(oc).DownstreamCell = ce
                                cellData(oc).DownstreamFace = f
                            End If
                        Next
                    Next
                    Dim t = cellEdge
                    cellEdge = temp
                    temp = t
                Loop
            End If
        Next

        Dim sinks As New List(Of SinkStruct)
        Dim currentSinkData As SinkStruct
        For c = 0 To CellCount - 1
            ' Each remaining -1 cell is a sink. Its tree of upstream cells is gathered by
            ' following the cells whose DownstreamCell is the current one; each gets SinkCell
            ' stamped and adds its polygon area and key to the SinkStruct.
            If cellData(c).DownstreamCell = -1 Then
                currentSinkData = New SinkStruct(c)
                cellData(c).SinkCell = c
                currentSinkData.AddCell(CellPolygonArea(c), cellMinimumFaceElev(c))
                buff.Clear()
                buff.Push(c)
                Do While (buff.Count <> 0)
                    cc = buff.Pop
                    For Each f In _cells(cc).Faces
                        Dim oc = Faces(f).OtherCell(cc)
                        If cellData(oc).DownstreamCell = cc Then
                            cellData(oc).SinkCell = c
                            buff.Push(oc)
                            currentSinkData.AddCell(CellPolygonArea(oc), cellMinimumFaceElev(oc))
                        End If
                    Next
                Loop
                sinks.Add(currentSinkData)
            End If
        Next


        If SharedData.DebugMode Then
            Dim sum = 0
            For Each s In sinks
                sum += s.ContributingCellCount
            Next
        End If

        ' Maps a sink's cell number to its position in sinks, for the ridge search below.
        Dim SinkCellNumberToIndexLookup As New Dictionary(Of Integer, Integer)
        For i = 0 To sinks.Count - 1
            SinkCellNumberToIndexLookup.Add(sinks(i).Cell, i)
        Next

        'Find ridge faces, faces that connect two different sinks
        For f = 0 To FaceCount - 1
            ' A face whose two cells drain to different sinks is a ridge. Each sink keeps at most
            ' one ridge face per neighboring sink, the one with the lowest elevation. For example,
            ' if faces at 12 and 10 both separate sinks S and T, both sinks end up listing the
            ' face at 10.
            Dim fcc = Faces(f)
            Dim sinkA = cellData(fcc.cellA).SinkCell
            Dim sinkB = cellData(fcc.cellB).SinkCell
            If sinkA <> sinkB Then
                ' Both sinks' lists are updated, and the pair test is symmetric, so it matches
                ' whichever side is A.
                For x = 1 To 2
                    Dim ridges As List(Of Integer)
                    If x = 1 Then
                        ridges = sinks(SinkCellNumberToIndexLookup(sinkA)).RidgeFaces
                    Else
                        ridges = sinks(SinkCellNumberToIndexLookup(sinkB)).RidgeFaces
                    End If

                    If ridges.Count = 0 Then
                        ridges.Add(f)
                    Else
                        Dim alreadyIn = False
                        For r = 0 To ridges.Count - 1
                            Dim t = Faces(ridges(r))
                            If (cellData(t.cellA).SinkCell = sinkA AndAlso cellData(t.cellB).SinkCell = sinkB) OrElse (cellData(t.cellA).SinkCell = sinkB AndAlso cellData(t.cellB).SinkCell = sinkA) Then
                                alreadyIn = True
                                If fcc.MinimumElevation < t.MinimumElevation Then
                                    ridges(r) = f
                                End If
                            End If
                        Next
                        If Not alreadyIn Then
                            ridges.Add(f)
                        End If
                    End If
                Next
            End If
        Next

        ' Debug layer with an arrow from each sink cell's center to the midpoint of each of its
        ' ridge faces.
        Dim rpl As New PolylineFeatureLayer("Connectivity")
        rpl.IsDebugLayer = True

        For Each s In sinks
            For Each f In s.RidgeFaces
                Dim c = Cell(s.Cell)
                Dim seg As New SegmentM(c.Point.ToPointM, FaceSegment(f).MidPoint)
                rpl.AddFeature(New Polyline(seg.CreateArcArrow()))
            Next
        Next

        SharedData.RasMapper.MapLayersGroup.Nodes.Add(rpl)

        ' Debug layer with every face that separates two sink regions.
        Dim spl As New PolylineFeatureLayer("Sink Regions")
        spl.IsDebugLayer = True
        For f = 0 To FaceCount - 1
            Dim t = Faces(f)
            Dim sinkA = cellData(t.cellA).SinkCell
            Dim sinkB = cellData(t.cellB).SinkCell
            If sinkA <> sinkB Then
                spl.AddFeature(FacePolyline(f))
            End If
        Next
        SharedData.RasMapper.MapLayersGroup.Nodes.Add(spl)

        Return cellData
    End Function

    ''' <summary>
    ''' Highest of the cell's face low elevations; a cell with no faces returns Single.MinValue.
    ''' </summary>
    Public Function CellMaximumFaceMinimum(c As Integer) As Single
        Dim result As Single = Single.MinValue
        For Each fi In _cells(c).Faces
            Dim zmin As Single = Faces(fi).MinimumElevation
            result = Math.Max(result, zmin)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lowest of the cell's face low elevations, the key used by ComputeFlowPaths; a cell with no
    ''' faces returns Single.MaxValue.
    ''' </summary>
    Public Function CellMinimumFaceMinimum(c As Integer) As Single
        Dim result As Single = Single.MaxValue
        For Each fi In _cells(c).Faces
            Dim zmin As Single = Faces(fi).MinimumElevation
            result = Math.Min(result, zmin)
        Next
        Return result
    End Function




End Class
