Imports Geospatial
Imports Utility
Imports Utility.Extensions

Partial Public Class MeshFV2D
    Inherits Feature


#Region "Cell Velocity"

    Public Function ComputeCellValue_FacePerpLeastSquares(c As Integer, perpendicularFaceVelocities() As Single) As Mesh.Vector2D
        'Make a copy since we'll be updating it
        Dim coefs = Me.GetCellVelocityCoef(c)
        ' The solve applies the adjugate [[A22,-A12],[-A12,A11]] of the symmetric coefficient
        ' matrix with no division by its determinant. The result is the least-squares velocity
        ' only if the coefficients already carry that scaling. The same form is used in every
        ' solve in this class.
        Dim cumSumA As Single = 0.0F
        Dim cumSumB As Single = 0.0F
        For Each f In _cells(c).Faces
            'faceNorm * velocityvector. 
            Dim faceNorm = FaceNormal(f)

            Dim perVel = perpendicularFaceVelocities(f)

            cumSumA += faceNorm.X * perVel
            cumSumB += faceNorm.Y * perVel
        Next

        'Solve W = G Z where W are the XY velocity vector terms
        Dim Wx = coefs.A22 * cumSumA - coefs.A12 * cumSumB
        Dim Wy = -coefs.A12 * cumSumA + coefs.A11 * cumSumB

        Return New Mesh.Vector2D(Wx, Wy)
    End Function

    ''' <summary>
    ''' Computes the cell Z value from the facepoint assigned Z values using planar regression
    ''' </summary>
    ''' <param name="c"></param>
    ''' <param name="faceValues"></param>
    ''' <returns></returns>
    ''' <remarks>Currently not multithreaded.</remarks>
    Public Function ComputeCellValue_FacePlanarZ(c As Integer, faceValues() As Single, FaceLocations As Func(Of Integer, Point2Double)) As Single
        Dim cell = _cells(c)
        ' All faces enter the fit, whether wet or dry. The plane is evaluated at the cell point.
        Dim pr = New PlanarRegressionZ(cell.Point)

        For face As Integer = 0 To cell.Faces.Count - 1
            Dim fIdx = cell.Faces(face)
            Dim val = faceValues(fIdx)

            pr.Add(FaceLocations.Invoke(fIdx), val)

        Next

        Return CSng(pr.SolveZ())
    End Function

    ''' <summary>
    ''' Returns the velocity of a cell, given the localFaceVelocities
    ''' </summary>
    ''' <param name="c">Cell index</param>
    ''' <param name="localFaceVelocities">Array corresponding to cell's faces (in CCW order)</param>
    Public Function ComputeCellValue_FacePerpLeastSquares_Local(c As Integer, localFaceVelocities() As Single) As Mesh.Vector2D
        'Make a copy since we'll be updating it
        Dim coefs = Me.GetCellVelocityCoef(c)
        Dim cumSumA As Single = 0.0F
        Dim cumSumB As Single = 0.0F
        Dim cell = _cells(c)
        For f = 0 To cell.Faces.Count - 1
            Dim faceIndex = cell.Faces(f)
            'faceNorm * velocityvector. 
            Dim faceNorm = FaceNormal(faceIndex)

            ' Here the velocities are indexed by position in cell.Faces, not by global face index.
            ' The array must follow the cell's face order.
            Dim perVel = localFaceVelocities(f)

            cumSumA += faceNorm.X * perVel
            cumSumB += faceNorm.Y * perVel

        Next

        'Solve W = G Z where W are the XY velocity vector terms
        Dim Wx = coefs.A22 * cumSumA - coefs.A12 * cumSumB
        Dim Wy = -coefs.A12 * cumSumA + coefs.A11 * cumSumB

        Return New Mesh.Vector2D(Wx, Wy)

    End Function

    ''' <summary>
    ''' Returns the velocity time series for a given cell coordinate (c)
    ''' </summary>
    ''' <param name="faceVelocities">dictionary of vel time series, where key = face index, values = velocity time series (ie what is returned from        MfFile.ComputeFaceVelocity_TimeSeries)</param>
    ''' <remarks></remarks>
    Public Function ComputeCellVelocityTimeSeries(cIdx As Integer, faceVelocities As Dictionary(Of Integer, Single())) As Mesh.Vector2D()
        ' The series length is taken from the first entry, so an empty dictionary throws here.
        ' Every series must be at least this long, and every face of the cell must be a key.
        Dim tsSize = faceVelocities.ElementAt(0).Value.Length
        Dim cellWSs(tsSize - 1) As Mesh.Vector2D
        'Make a copy since we'll be updating it
        Dim coefs = Me.GetCellVelocityCoef(cIdx)

        ' The coefficients depend only on geometry, so they are computed once and reused for every
        ' time step.
        For tsIdx = 0 To tsSize - 1
            Dim cumSumA As Single = 0.0F
            Dim cumSumB As Single = 0.0F
            For Each f In _cells(cIdx).Faces
                'faceNorm * velocityvector. 
                Dim faceNorm = FaceNormal(f)

                Dim perVel = faceVelocities(f)(tsIdx)

                cumSumA += faceNorm.X * perVel
                cumSumB += faceNorm.Y * perVel
            Next

            'Solve W = G Z where W are the XY velocity velocity terms
            Dim Wx = coefs.A22 * cumSumA - coefs.A12 * cumSumB
            Dim Wy = -coefs.A12 * cumSumA + coefs.A11 * cumSumB

            cellWSs(tsIdx) = New Mesh.Vector2D(Wx, Wy)

        Next

        Return cellWSs

    End Function

    ''' <summary>
    ''' Gets the maximum abs value of neighboring faces
    ''' </summary>
    ''' <param name="c"></param>
    ''' <param name="faceValues"></param>
    ''' <returns></returns>
    Public Function ComputeCellValueFromFaces(c As Integer, faceValues() As Single) As Single
        ' The -9999 start is returned only when the cell has no faces. Otherwise the result is at
        ' least 0, because absolute values are compared. Example: faces -3 and 2 give 3.
        Dim maxWS As Single = -9999.0F
        For Each fIdx In _cells(c).Faces
            maxWS = Math.Max(maxWS, Math.Abs(faceValues(fIdx)))
        Next
        Return maxWS
    End Function
#End Region

    Private Sub EnsureFaceVelocityParameters()
        EnsureFaceInvLengths()
        EnsureFaceNormals()
    End Sub
    Private Sub ComputeFacePointVelocityCoefficients_Weighted()
        Dim Gs(FacePoints.Count - 1) As Mesh.FaceVelocityCoef
        ForEachIndex(FacePoints.Count, Sub(ifp, threadIdx)
                                                Dim fp = FacePoints(ifp)
                                                Dim G As New Mesh.FaceVelocityCoef
                                                'Compute weighted face normal average
                                                'Using n = Sum(fn*w)/Sum(w) for weighted average, w=1/length 
                                                'Add the weighted normals, for all connected faces
                                                For f = 0 To fp.Faces.Count - 1
                                                    Dim fIdx = fp.Faces(f)
                                                    Dim fnorm = FaceNormal(fIdx)
                                                    Dim w = FaceInvLengths(fIdx)
                                                    G.AddWeightedFaceNormal(fnorm, w)
                                                Next
                                                'Finalize by dividing by the sum of weights
                                                G.Complete()
                                                Gs(ifp) = G
                                            End Sub, 4000)
    End Sub

    Private Function ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp As Integer, perpendicularFaceVelocities() As Single, faceWSs As Mesh.FaceValues()) As Mesh.FacePointVels
        Dim facePt = FacePoints(fp)
        Dim fpVels(facePt.Faces.Count - 1) As Mesh.Vector2D
        Dim allDry As Boolean = True
        For f = 0 To facePt.Faces.Count - 1
            Dim fidx = facePt.Faces(f)
            ' A face counts as dry only when both sides hold -9999. One real value on any face is
            ' enough to go on.
            If faceWSs(fidx).ValueA <> -9999 Then
                allDry = False
                Exit For
            ElseIf faceWSs(fidx).ValueB <> -9999 Then
                allDry = False
                Exit For
            End If
        Next

        ' When every face is dry, the array is returned with default entries and no velocity is
        ' computed.
        If allDry Then Return New Mesh.FacePointVels(fpVels)
        'Make a copy since we'll be updating it
        For f = 0 To facePt.Faces.Count - 1
            'Faces sharing face pt... which face signals that vel should be zero?
            'What if WS of one face is zero?
            Dim coefs As New Mesh.FaceVelocityCoef
            ' The sums and coefficients are reset for every local face, because each face can
            ' belong to a different arc and so gets its own velocity.
            Dim cumSumA As Single = 0.0F
            Dim cumSumB As Single = 0.0F

            Dim ccwFaceLocalIdx As Integer
            Dim cwFaceLocalIdx As Integer
            GetHydraulicallyConnectedArc(fp, f, faceWSs, cwFaceLocalIdx, ccwFaceLocalIdx)


            'loop in CCW direction around the face point starting with this face
            Dim i = cwFaceLocalIdx

            ' Visits the faces from start up to, but not including, end. Do...Loop Until runs at
            ' least once, so when start equals end it covers the full ring.
            Do
                Dim fIdx = facePt.Faces(i)

                'faceNorm * velocityvector. 
                Dim faceNorm = FaceNormal(fIdx)

                Dim perVel = perpendicularFaceVelocities(fIdx)

                'Compute coefficient times faceNorm and rhs times perVel (eqn 25.15)
                cumSumA += faceNorm.X * perVel * FaceInvLengths(fIdx)
                cumSumB += faceNorm.Y * perVel * FaceInvLengths(fIdx)

                'Also accumulate coefficients
                coefs.AddWeightedFaceNormal(faceNorm, FaceInvLengths(fIdx))

                'Get next face in CCW dirn
                i = facePt.CCWFaceByLocalIndex(i)
            Loop Until i = ccwFaceLocalIdx

            ' The end face is added only when it bounds the arc. In a fully connected ring it was
            ' already visited as the start, so it is not counted twice.
            If Not faceWSs(facePt.Faces(ccwFaceLocalIdx)).IsHydraulicallyConnected Then
                Dim faceOIdx = facePt.Faces(ccwFaceLocalIdx)
                'faceNorm * velocityvector. 
                Dim faceNorm = FaceNormal(faceOIdx)

                Dim perVel = perpendicularFaceVelocities(faceOIdx)

                'Compute coefficient times faceNorm and rhs times perVel (eqn 25.15)
                cumSumA += faceNorm.X * perVel * FaceInvLengths(faceOIdx)
                cumSumB += faceNorm.Y * perVel * FaceInvLengths(faceOIdx)

                'Also accumulate coefficients
                coefs.AddWeightedFaceNormal(faceNorm, FaceInvLengths(faceOIdx))

            End If

            coefs.Complete()
            'Solve W = G Z where W are the XY velocity vector terms
            Dim Wx = coefs.A22 * cumSumA - coefs.A12 * cumSumB
            Dim Wy = -coefs.A12 * cumSumA + coefs.A11 * cumSumB

            fpVels(f) = New Mesh.Vector2D(Wx, Wy)
        Next

        Return New Mesh.FacePointVels(fpVels)
    End Function

    ''' <summary>
    ''' Returns Face Point velocities, computed from the averaging of true face velocities
    ''' </summary>
    ''' <param name="faceTrueVelocities"></param>
    ''' <param name="faceWSs"></param>
    Public Function ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp As Integer,
                                                                     faceTrueVelocities() As Tuple(Of Mesh.Vector2D, Mesh.Vector2D),
                                                                     faceWSs As Mesh.FaceValues()) As Mesh.FacePointVels
        Dim facePt = FacePoints(fp)
        Dim fpVels(facePt.Faces.Count - 1) As Mesh.Vector2D
        Dim allDry As Boolean = True
        For f = 0 To facePt.Faces.Count - 1
            Dim fidx = facePt.Faces(f)
            If faceWSs(fidx).ValueA <> -9999 Then
                allDry = False
                Exit For
            ElseIf faceWSs(fidx).ValueB <> -9999 Then
                allDry = False
                Exit For
            End If
        Next

        If allDry Then Return New Mesh.FacePointVels(fpVels)
        'Make a copy since we'll be updating it
        For f = 0 To facePt.Faces.Count - 1
            'Faces sharing face pt... which face signals that vel should be zero?
            'What if WS of one face is zero?

            Dim ccwFaceLocalIdx As Integer
            Dim cwFaceLocalIdx As Integer
            GetHydraulicallyConnectedArc(fp, f, faceWSs, cwFaceLocalIdx, ccwFaceLocalIdx)

            'loop in CCW direction around the face point starting with this face
            Dim i = cwFaceLocalIdx

            Dim cumSumA As Single = 0.0F
            Dim cumSumB As Single = 0.0F
            Dim sumWgts As Single = 0.0F
            Do
                Dim fIdx = facePt.Faces(i)

                Dim vels = faceTrueVelocities(fIdx)
                Dim w = FaceInvLengths(fIdx)
                ' The start and end faces bound the arc from opposite sides, so they take opposite
                ' items of the tuple: the start takes Item1 when this face point is the face's
                ' fpA, and the end takes Item2 in that case. The items are the cell A and cell B
                ' estimates from ComputeFaceVelocity_CAveragedStencil.
                If i = cwFaceLocalIdx Then
                    If Faces(facePt.Faces(i)).fpA = fp Then
                        cumSumA += vels.Item1.X * w
                        cumSumB += vels.Item1.Y * w
                    Else
                        cumSumA += vels.Item2.X * w
                        cumSumB += vels.Item2.Y * w
                    End If
                Else
                    ' Faces strictly inside the arc are always hydraulically connected. For such
                    ' faces the stencil method returns the same vector in both items, so Item1 is
                    ' enough.
                    cumSumA += vels.Item1.X * w
                    cumSumB += vels.Item1.Y * w
                End If
                sumWgts += w

                'Get next face in CCW dirn
                i = facePt.CCWFaceByLocalIndex(i)

            Loop Until i = ccwFaceLocalIdx

            If Not faceWSs(facePt.Faces(ccwFaceLocalIdx)).IsHydraulicallyConnected Then
                Dim faceOIdx = facePt.Faces(ccwFaceLocalIdx)
                Dim vels = faceTrueVelocities(faceOIdx)
                Dim w = FaceInvLengths(faceOIdx)

                If Faces(faceOIdx).fpA = fp Then
                    cumSumA += vels.Item2.X * w
                    cumSumB += vels.Item2.Y * w
                Else
                    cumSumA += vels.Item1.X * w
                    cumSumB += vels.Item1.Y * w
                End If
                sumWgts += w

            End If

            ' The arc always adds at least its start face, so sumWgts is the sum of at least one
            ' inverse length and is nonzero when those lengths are positive. Example: weights 0.5
            ' and 0.25 with X velocities 2 and 4 give (1 + 1) / 0.75 = 2.67.
            fpVels(f) = New Mesh.Vector2D(cumSumA / sumWgts, cumSumB / sumWgts)
        Next

        Return New Mesh.FacePointVels(fpVels)
    End Function

    ''' <summary>
    ''' Computes the 2d velocity vector for a facepoint
    ''' </summary>
    ''' <param name="fpIdx">Facepoint index</param>
    ''' <param name="localFaceVelocities">Array of perpendicular velocities, local to the facepoint's faces</param>
    ''' <returns>2d velocity vector</returns>
    Public Function ComputeFacePointVelocity_FacePerpLeastSquares_Weighted_Local(fpIdx As Integer, localFaceVelocities() As Single) As Mesh.Vector2D
        ' Unlike the arc-based versions, every face of the face point is used, with no check for
        ' dry or disconnected faces. localFaceVelocities is indexed by local position in
        ' facePt.Faces.
        Dim facePt = FacePoints(fpIdx)
        Dim coefs As New Mesh.FaceVelocityCoef
        'local arrays index of face points is local to the the face point...
        Dim cumSumA As Single = 0.0F
        Dim cumSumB As Single = 0.0F

        For f = 0 To facePt.Faces.Count - 1
            Dim fidx = facePt.Faces(f)
            Dim faceNorm = FaceNormal(fidx)

            'local array idx == facepointFace index.. the index is the same, local to the facepoint...
            Dim perpVel = localFaceVelocities(f)

            'Compute coefficient times faceNorm and rhs times perVel (eqn 25.15)
            cumSumA += faceNorm.X * perpVel * FaceInvLengths(fidx)
            cumSumB += faceNorm.Y * perpVel * FaceInvLengths(fidx)

            'Also accumulate coefficients
            coefs.AddWeightedFaceNormal(faceNorm, FaceInvLengths(fidx))

        Next

        ' FaceInvLengths must already be filled, because this public method does not ensure it.
        coefs.Complete()
        'Solve W = G Z where W are the XY velocity vector terms
        Return coefs.Compute(cumSumA, cumSumB)
    End Function

    ''' <summary>
    ''' Computes the dv on a facepoint... uses weighted averaging.
    ''' </summary>
    ''' <param name="faceDVs">Face delta velocities, by face index.</param>
    ''' <returns>FacePoint delta velocities, by fp index.</returns>
    Public Function ComputeFacePointDV_FacePerpLeastSquares_Weighted(fp As Integer,
                                                                     faceDVs() As Single,
                                                                     faceWSs As Mesh.FaceValues(),
                                                                     getFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single()
        Dim facePt = FacePoints(fp)
        Dim fpDVs(facePt.Faces.Count - 1) As Single
        Dim allDry As Boolean = True
        For f = 0 To facePt.Faces.Count - 1
            Dim fidx = facePt.Faces(f)
            If faceWSs(fidx).ValueA <> -9999 Then
                allDry = False
            ElseIf faceWSs(fidx).ValueB <> -9999 Then
                allDry = False
            End If
        Next

        ' This loop has no early exit, but it gives the same allDry result as the velocity
        ' versions.
        If allDry Then Return fpDVs
        'Make a copy since we'll be updating it
        Dim facepointDVRegression As New PlanarRegressionZ(facePt.Point)
        ' One regression object is shared by all local faces and cleared for each, so every entry
        ' of fpDVs is fitted to its own arc only.
        For f = 0 To facePt.Faces.Count - 1
            facepointDVRegression.Clear()

            Dim ccwFaceLocalIdx As Integer
            Dim cwFaceLocalIdx As Integer
            GetHydraulicallyConnectedArc(fp, f, faceWSs, cwFaceLocalIdx, ccwFaceLocalIdx)

            'loop in CCW direction around the face point starting with this face
            Dim i = cwFaceLocalIdx

            Do
                Dim fIdx = facePt.Faces(i)
                Dim currFaceDv = faceDVs(fIdx)
                facepointDVRegression.Add(getFaceApplicationPoint(fIdx), currFaceDv)
                'Get next face in CCW dirn
                i = facePt.CCWFaceByLocalIndex(i)
            Loop Until i = ccwFaceLocalIdx

            If Not faceWSs(facePt.Faces(ccwFaceLocalIdx)).IsHydraulicallyConnected Then
                Dim faceOIdx = facePt.Faces(ccwFaceLocalIdx)
                'faceNorm * velocityvector. 
                Dim faceNorm = FaceNormal(faceOIdx)
                Dim currFaceDV = faceDVs(faceOIdx)
                facepointDVRegression.Add(getFaceApplicationPoint(faceOIdx), currFaceDV)


            End If


            ' Each entry is the fitted plane evaluated at the face point location, using the
            ' points of this arc.
            fpDVs(f) = facepointDVRegression.SolveZ()
        Next

        Return fpDVs

    End Function

    ''' <summary>
    ''' Finds the arc of faces around the face point used for local face localFaceIdx. The arc is
    ''' bounded by faces that are not hydraulically connected. The start is the first such face
    ''' walking CW from localFaceIdx, or localFaceIdx itself if it is not connected. The end is the
    ''' first such face walking CCW past it. If every face is connected, start and end both equal
    ''' localFaceIdx and the arc is the whole ring. Example: four faces 0..3 where only face 2 is
    ''' not connected, with localFaceIdx = 0, gives start = end = 2.
    ''' </summary>
    Private Sub GetHydraulicallyConnectedArc(fpIdx As Integer, localFaceIdx As Integer, faceWSs() As Mesh.FaceValues, ByRef startLocalFaceIdx As Integer, ByRef endLocalFaceIdx As Integer)
        Dim facePt = FacePoints(fpIdx)
        'The start of the arc is always the passed in Face (dry or hydraulically connected)
        'But we need to walk CCW and find the last hydraulically connected face
        endLocalFaceIdx = localFaceIdx

        ' The walk steps before testing, so the end only comes back to localFaceIdx after a full
        ' turn of the ring.
        Do
            endLocalFaceIdx = facePt.CCWFaceByLocalIndex(endLocalFaceIdx)
        Loop While faceWSs(facePt.Faces(endLocalFaceIdx)).IsHydraulicallyConnected AndAlso endLocalFaceIdx <> localFaceIdx

        startLocalFaceIdx = localFaceIdx
        ' If start differs from end, the end face is not connected, so the CW walk below must
        ' stop. The guard skips the fully connected ring, where the walk would never stop.
        If startLocalFaceIdx <> endLocalFaceIdx Then
            'Walk CW to find the first hydraulically connected face
            Do While faceWSs(facePt.Faces(startLocalFaceIdx)).IsHydraulicallyConnected
                startLocalFaceIdx = facePt.CWFaceByLocalIndex(startLocalFaceIdx)
            Loop
        End If
    End Sub

    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single,
                                                                  faceWSs() As Mesh.FaceValues) As Mesh.FacePointVels()
        Dim fpVelocities() As Mesh.FacePointVels = Nothing
        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVelocities, Nothing)
        Return fpVelocities
    End Function

    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single,
                                                                  faceWSs() As Mesh.FaceValues,
                                                                  uniqueFaceList As List(Of Integer)) As Mesh.FacePointVels()
        ' The list is passed on as face point indices, not face indices.
        Dim fpVelocities() As Mesh.FacePointVels = Nothing
        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVelocities, uniqueFaceList)
        Return fpVelocities
    End Function

    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single,
                                                                  faceWSs() As Mesh.FaceValues,
                                                                  slopedArea As Mapping.SlopingMeshMap) As Mesh.FacePointVels()
        Dim fpVelocities() As Mesh.FacePointVels = Nothing
        Dim uniqueFacePts As List(Of Integer) = Nothing
        If slopedArea IsNot Nothing AndAlso Not slopedArea.UniqueFacePoints.IsNullOrEmpty Then
            uniqueFacePts = slopedArea.UniqueFacePoints
        End If

        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVelocities, uniqueFacePts)

        Return fpVelocities
    End Function

    Private Sub ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single,
                                                               faceWSs() As Mesh.FaceValues,
                                                               ByRef fpVelocities() As Mesh.FacePointVels,
                                                               Optional uniqueFacePts As List(Of Integer) = Nothing)
        ' Every caller passes Nothing, so the array is always allocated here at FacePoints.Count.
        If fpVelocities Is Nothing OrElse fpVelocities.Count <> Me.FacePoints.Count Then
            ReDim fpVelocities(Me.FacePoints.Count - 1)
        End If
        ' VB does not allow a ByRef parameter inside a lambda, so the array is captured through
        ' this local. Both names refer to the same array.
        Dim results = fpVelocities
        ' FaceInvLengths and the face normals must be in place before the parallel loops read
        ' them.
        EnsureFaceVelocityParameters()

        ' With a face point list, only the listed entries are filled and the rest stay unset. Each
        ' task writes a distinct index as long as the list has no duplicates.
        If Not uniqueFacePts.IsNullOrEmpty Then
            ForEachIndex(uniqueFacePts.Count, Sub(ifp, threadIdx)
                                                       Dim fp = uniqueFacePts(ifp)
                                                       results(fp) = ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp, perpendicularFaceVelocities, faceWSs)
                                                   End Sub, 4000)
        Else
            ForEachIndex(Me.FacePoints.Count, Sub(ifp, threadIdx)
                                                       Dim fp = ifp
                                                       results(fp) = ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp, perpendicularFaceVelocities, faceWSs)
                                                   End Sub, 4000)

        End If

    End Sub

    Public Function ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels() As Tuple(Of Mesh.Vector2D, Mesh.Vector2D),
                                                                 faceWSs() As Mesh.FaceValues,
                                                                 Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Mesh.FacePointVels()
        Dim fpVelocities() As Mesh.FacePointVels = Nothing
        Dim uniqueFacePts As List(Of Integer) = Nothing
        If slopedArea IsNot Nothing AndAlso Not slopedArea.UniqueFacePoints.IsNullOrEmpty Then
            uniqueFacePts = slopedArea.UniqueFacePoints
        End If

        ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels, faceWSs, fpVelocities, uniqueFacePts)

        Return fpVelocities
    End Function

    Private Sub ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels() As Tuple(Of Mesh.Vector2D, Mesh.Vector2D),
                                                                 faceWSs() As Mesh.FaceValues,
                                                                 ByRef fpVelocities() As Mesh.FacePointVels,
                                                                 Optional uniqueFacePts As List(Of Integer) = Nothing)
        If fpVelocities Is Nothing OrElse fpVelocities.Count <> Me.FacePoints.Count Then
            ReDim fpVelocities(Me.FacePoints.Count - 1)
        End If
        ' Same capture through a local as in the least-squares version. Only listed face points
        ' are filled when a list is given.
        Dim results = fpVelocities
        EnsureFaceVelocityParameters()

        If Not uniqueFacePts.IsNullOrEmpty Then
            ForEachIndex(uniqueFacePts.Count, Sub(ifp, threadIdx)
                                                       Dim fp = uniqueFacePts(ifp)
                                                       results(fp) = ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp, faceTrueVels, faceWSs)
                                                   End Sub, 4000)
        Else
            ForEachIndex(Me.FacePoints.Count, Sub(ifp, threadIdx)
                                                       Dim fp = ifp
                                                       results(fp) = ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp, faceTrueVels, faceWSs)
                                                   End Sub, 4000)

        End If

    End Sub

    Public Function ComputeFaceTrueVelocities_CStencilAveraged(faceWSValues As Mesh.FaceValues(),
                                                       facePerpVelocities() As Single,
                                                       Optional mapped2DArea As Mapping.MeshMap = Nothing) As Tuple(Of Mesh.Vector2D, Mesh.Vector2D)()
        Dim faceVelocities(FaceCount - 1) As Tuple(Of Mesh.Vector2D, Mesh.Vector2D)
        EnsureFaceNormals()
        ' With a mapped area, only its unique faces get tuples. All other entries stay Nothing, so
        ' readers must check for it.
        If mapped2DArea IsNot Nothing AndAlso Not mapped2DArea.UniqueFaces.IsNullOrEmpty Then
            ForEachIndex(mapped2DArea.UniqueFaces.Count, Sub(ifidx, threadIdx)
                                                                  Dim fidx = mapped2DArea.UniqueFaces(ifidx)
                                                                  Dim VelTup = ComputeFaceVelocity_CAveragedStencil(fidx, facePerpVelocities, faceWSValues)
                                                                  faceVelocities(fidx) = VelTup
                                                              End Sub, 4000)
        Else
            ForEachIndex(FaceCount, Sub(fidx, threadIdx)
                                             Dim VelTup = ComputeFaceVelocity_CAveragedStencil(fidx, facePerpVelocities, faceWSValues)
                                             faceVelocities(fidx) = VelTup
                                         End Sub, 4000)
        End If
        Return faceVelocities
    End Function

    ''' <summary>
    ''' Each stencil holds the normals of three faces: this face plus its CW and CCW neighbours in
    ''' cell A (stencilA) or cell B (stencilB).
    ''' </summary>
    Private Sub ComputeStencils(fidx As Integer, ByRef stencilA As Mesh.FaceVelocityCoef, ByRef stencilB As Mesh.FaceVelocityCoef)
        stencilA = New Mesh.FaceVelocityCoef
        stencilB = New Mesh.FaceVelocityCoef

        Dim face = Faces(fidx)
        Dim celIA = _cells(face.cellA)
        Dim cellB = _cells(face.cellB)

        Dim cellAfaceNext = celIA.NextCWFaceByGlobalIndex(fidx)
        Dim cellAfaceLast = celIA.NextCCWFaceByGlobalIndex(fidx)

        Dim cellBfaceNext = cellB.NextCWFaceByGlobalIndex(fidx)
        Dim cellBfaceLast = cellB.NextCCWFaceByGlobalIndex(fidx)
        stencilA.AddFaceNormal(FaceNormal(cellAfaceNext))
        stencilA.AddFaceNormal(FaceNormal(cellAfaceLast))
        stencilA.AddFaceNormal(FaceNormal(fidx))
        stencilA.Complete()

        stencilB.AddFaceNormal(FaceNormal(cellBfaceNext))
        stencilB.AddFaceNormal(FaceNormal(cellBfaceLast))
        stencilB.AddFaceNormal(FaceNormal(fidx))
        stencilB.Complete()

    End Sub
    Public Function ComputeFaceVelocity_CAveragedStencil(fIdx As Integer,
                                   perpendicularFaceVelocities() As Single,
                                   faceWSs() As Mesh.FaceValues) As Tuple(Of Mesh.Vector2D, Mesh.Vector2D)
        'Track facetoright and facetoleft
        'not cell averaged but stencil averaged.
        'Track oppCell and insideCell...
        Dim face = Faces(fIdx)
        Dim faceNorm = FaceNormal(fIdx)
        Dim perpVel = perpendicularFaceVelocities(fIdx)

        'Get stencils
        Dim stencilA As Mesh.FaceVelocityCoef = Nothing
        Dim stencilB As Mesh.FaceVelocityCoef = Nothing
        ComputeStencils(fIdx, stencilA, stencilB)


        Dim cell = _cells(face.cellA)
        'Compute the cell velocity
        'Get the other faces for the left cell
        Dim lfIdx = cell.NextCWFaceByGlobalIndex(fIdx)
        Dim rfIdx = cell.NextCCWFaceByGlobalIndex(fIdx)
        Dim lfNorm = FaceNormal(lfIdx)
        Dim rfNorm = FaceNormal(rfIdx)


        Dim lfPerp = perpendicularFaceVelocities(lfIdx)
        Dim rfPerp = perpendicularFaceVelocities(rfIdx)

        Dim lactive = faceWSs(lfIdx).IsHydraulicallyConnected
        Dim ractive = faceWSs(rfIdx).IsHydraulicallyConnected

        Dim caVel = SolveFaceVectorC(stencilA, faceNorm, perpVel, lfNorm, lfPerp, lactive, rfNorm, rfPerp, ractive)

        Dim cellB = _cells(face.cellB)
        'Compute the cell velocity
        'Get the other faces for the right cell
        Dim lfBIdx = cellB.NextCWFaceByGlobalIndex(fIdx)
        Dim rfBIdx = cellB.NextCCWFaceByGlobalIndex(fIdx)
        Dim lfBNorm = FaceNormal(lfBIdx)
        Dim rfBNorm = FaceNormal(rfBIdx)

        Dim lfPerpB = perpendicularFaceVelocities(lfBIdx)
        Dim rfPerpB = perpendicularFaceVelocities(rfBIdx)

        Dim lBactive = faceWSs(lfBIdx).IsHydraulicallyConnected
        Dim rBactive = faceWSs(rfBIdx).IsHydraulicallyConnected

        Dim caVelB = SolveFaceVectorC(stencilB, faceNorm, perpVel, lfBNorm, lfPerpB, lBactive, rfBNorm, rfPerpB, rBactive)

        ' For a connected face both cell estimates are averaged, and the same vector is returned
        ' in both items. Both estimates share the same normal part, so the average only blends the
        ' tangential parts. Otherwise the two sides are kept apart.
        If faceWSs(fIdx).IsHydraulicallyConnected Then
            Dim avgV = New Mesh.Vector2D((caVel.X + caVelB.X) / 2.0F, (caVel.Y + caVelB.Y) / 2.0F)
            Return New Tuple(Of Mesh.Vector2D, Mesh.Vector2D)(avgV, avgV)
        Else
            Return New Tuple(Of Mesh.Vector2D, Mesh.Vector2D)(caVel, caVelB)
        End If

    End Function

    Private Function SolveFaceVectorC(coefMatrix As Mesh.FaceVelocityCoef, 'G
                                      faceNormal As Mesh.Vector2D, 'Nf
                                      faceVelocity As Single,
                                      cwFaceNormal As Mesh.Vector2D,
                                      cwFaceVelocity As Single,
                                      cwFaceConnected As Boolean,
                                      ccwFaceNormal As Mesh.Vector2D,
                                      ccwFaceVelocity As Single,
                                      ccwFaceConnected As Boolean) As Mesh.Vector2D
        ' vdir is faceNormal turned clockwise by a right angle, i.e. the face tangent.
        Dim vdir As New Mesh.Vector2D(faceNormal.Y, -faceNormal.X)
        Dim faceWS As Single = 0.0F
        ' Once either neighbour is connected, both neighbours' velocities enter the fit. If
        ' neither is connected, the tangential part stays zero and only the normal velocity is
        ' returned.
        If cwFaceConnected OrElse ccwFaceConnected Then
            Dim cumSumA As Single = cwFaceNormal.X * cwFaceVelocity
            Dim cumSumB As Single = cwFaceNormal.Y * cwFaceVelocity
            cumSumA += ccwFaceNormal.X * ccwFaceVelocity
            cumSumB += ccwFaceNormal.Y * ccwFaceVelocity
            'Add rhs term for this face
            cumSumA += faceNormal.X * faceVelocity
            cumSumB += faceNormal.Y * faceVelocity
            'Compute the average velocity vector
            'Solve W = G Z where W are the XY velocity vector terms
            Dim Wx = coefMatrix.A22 * cumSumA - coefMatrix.A12 * cumSumB
            Dim Wy = -coefMatrix.A12 * cumSumA + coefMatrix.A11 * cumSumB
            'This is the average face velocity
            'Project this averaged face vel onto the tangential direction of the face
            faceWS = Wx * vdir.X + Wy * vdir.Y

        End If

        'Scale the direction by the computed vector magnitude

        Dim ur = New Mesh.Vector2D(faceWS * vdir.X, faceWS * vdir.Y)
        ' uc keeps the face's own perpendicular velocity. vdir is perpendicular to faceNormal, so
        ' adding ur never changes the normal component. Example: normal (0,1) gives vdir (1,0).
        ' With faceVelocity 2 and fitted W = (3,5), faceWS = 3 and the result is (3,2).
        Dim uc = New Mesh.Vector2D(faceVelocity * faceNormal.X, faceVelocity * faceNormal.Y)
        Dim uface = New Mesh.Vector2D(uc.X + ur.X, uc.Y + ur.Y)
        Return uface

    End Function

    ''' <summary>
    ''' Velocity of a face from the level pools it belongs to at its two facepoints: the mean of
    ''' the facepoint velocities computed for the arc that holds this face at each end. A face
    ''' whose water stands no more than minDepth above its lowest point gets a zero vector.
    ''' </summary>
    Private Function ComputeFaceVelocity_LocalLevelPool(fIdx As Integer,
                                                        fpVels As Mesh.FacePointVels(),
                                                        faceWSValues As Mesh.FaceValues(),
                                                        minDepth As Single,
                                                        slopedArea As Mapping.SlopingMeshMap) As Mesh.Vector2D
        Dim face = Faces(fIdx)
        Dim ws = faceWSValues(fIdx)
        If Math.Max(ws.ValueA, ws.ValueB) - face.MinimumElevation <= minDepth Then Return New Mesh.Vector2D
        Dim sum As New Mesh.Vector2D
        Dim count = 0
        For Each fp In {face.fpA, face.fpB}
            If fp < 0 OrElse fpVels(fp).Velocity Is Nothing Then Continue For
            Dim localIdx = FacePoints(fp).Faces.IndexOf(fIdx)
            If localIdx < 0 OrElse localIdx >= fpVels(fp).Velocity.Length Then Continue For
            sum += fpVels(fp).Velocity(localIdx)
            count += 1
        Next
        If count = 0 Then Return New Mesh.Vector2D
        Return sum / CSng(count)
    End Function

    Public Function ComputeFaceTrueVelocities(faceWSValues As Mesh.FaceValues(),
                                              fpVels As Mesh.FacePointVels(),
                                              Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Mesh.Vector2D()
        Dim faceVelocities(FaceCount - 1) As Mesh.Vector2D
        ' Only the sloped area's unique faces are computed when it has any. The other entries keep
        ' their default.
        If slopedArea IsNot Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            ForEachIndex(slopedArea.UniqueFaces.Count, Sub(ifidx, threadIdx)
                                                                Dim faceIdx = slopedArea.UniqueFaces(ifidx)

                                                                Dim vel = ComputeFaceVelocity_LocalLevelPool(faceIdx, fpVels, faceWSValues, 0, slopedArea)
                                                                faceVelocities(faceIdx) = vel

                                                            End Sub, 4000)
        Else
            ForEachIndex(FaceCount, Sub(faceIdx, threadIdx)
                                             Dim vel = ComputeFaceVelocity_LocalLevelPool(faceIdx, fpVels, faceWSValues, 0, slopedArea)
                                             faceVelocities(faceIdx) = vel

                                         End Sub, 4000)
        End If

        Return faceVelocities
    End Function

    Public Function ComputeFaceTrueShear(faceTrueVels() As Mesh.Vector2D,
                                         faceMann() As Single,
                                         faceHydrRad() As Single,
                                         Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Mesh.Vector2D()
        Dim faceShear(FaceCount - 1) As Mesh.Vector2D
        Dim gamma As Single = 0.0F
        ' Any unit system other than SI or English throws before gamma is used.
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            gamma = siGamma
        ElseIf SharedData.Units = SharedData.EnumUnits.USCustomary Then
            gamma = 28.258362F
        Else
            Throw New NotImplementedException
        End If
        If slopedArea IsNot Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            ForEachIndex(slopedArea.UniqueFaces.Count, Sub(ifidx, threadIdx)
                                                                Dim faceIdx = slopedArea.UniqueFaces(ifidx)
                                                                Dim fshear As New Mesh.Vector2D()
                                                                Dim N = faceMann(faceIdx)
                                                                Dim R = faceHydrRad(faceIdx)
                                                                Dim uf = faceTrueVels(faceIdx)
                                                                ' Faces with zero hydraulic radius keep the default
                                                                ' vector, which avoids dividing by zero in f and C.
                                                                If R <> 0.0! Then
                                                                    ' Example: N = 0.05 and R = 1 give f = 8 * 0.0025 =
                                                                    ' 0.02. With gamma = 9810, C^2 = 2 * 9810 / 0.02 =
                                                                    ' 981000, so uf = (1,0) gives a shear X of 9810 * 1
                                                                    ' / 981000 = 0.01.
                                                                    Dim f = 8.0 * Math.Pow(N / R ^ (1.0! / 6.0!), 2)
                                                                    Dim C = (2.0! * gamma * R / f) ^ 0.5!

                                                                    ' The shear points along uf and scales with the
                                                                    ' square of its speed.
                                                                    fshear.X = gamma * R * (uf.X / (C ^ 2.0F)) * ((uf.X ^ 2 + uf.Y ^ 2) ^ 0.5)
                                                                    fshear.Y = gamma * R * (uf.Y / (C ^ 2.0F)) * ((uf.X ^ 2 + uf.Y ^ 2) ^ 0.5)

                                                                End If
                                                                faceShear(faceIdx) = fshear

                                                            End Sub, 4000)
        Else
            ForEachIndex(FaceCount, Sub(faceIdx, threadIdx)

                                             Dim fshear As New Mesh.Vector2D()
                                             Dim N = faceMann(faceIdx)
                                             Dim R = faceHydrRad(faceIdx)
                                             Dim uf = faceTrueVels(faceIdx)
                                             If R <> 0.0! Then

                                                 Dim f = 8.0 * Math.Pow(N / R ^ (1.0! / 6.0!), 2)
                                                 Dim C = (2.0! * gamma * R / f) ^ 0.5!

                                                 fshear.X = gamma * R * (uf.X / (C ^ 2.0F)) * ((uf.X ^ 2 + uf.Y ^ 2) ^ 0.5)
                                                 fshear.Y = gamma * R * (uf.Y / (C ^ 2.0F)) * ((uf.X ^ 2 + uf.Y ^ 2) ^ 0.5)


                                             End If
                                             faceShear(faceIdx) = fshear
                                         End Sub, 4000)
        End If

        Return faceShear
    End Function

    Public Function ComputeAllFacepointHydrDepths(faceHydrDepths() As Single,
                                                  GetFaceLoc As Func(Of Integer, Point2Double)) As Single()
        Dim fpHs(FacePointCount - 1) As Single
        For fp = 0 To FacePointCount - 1
            Dim facePt = FacePoints(fp)
            Dim facePtHydrDepthCalc = New PlanarRegressionZ(facePt.Point)
            For fi = 0 To facePt.Faces.Count - 1
                Dim faceIdx = facePt.Faces(fi)
                Dim faceDepth = faceHydrDepths(faceIdx)
                ' Faces with zero depth are left out of the fit, so dry faces do not pull the
                ' plane toward zero.
                If faceDepth <> 0.0F Then
                    facePtHydrDepthCalc.Add(GetFaceLoc(faceIdx), faceDepth)
                End If
            Next
            ' With no wet faces around the point, the depth is set to 0 rather than solving an
            ' empty regression.
            If facePtHydrDepthCalc.Count() = 0 Then
                fpHs(fp) = 0.0F
            Else
                fpHs(fp) = facePtHydrDepthCalc.SolveZ
            End If
        Next

        Return fpHs
    End Function

    ''' <summary>
    ''' The loops above take each index (and a thread index, unused) in turn; Utility.Parallel.SmartFor hands a block its
    ''' first and last index, so each block is walked here.
    ''' </summary>
    Private Shared Sub ForEachIndex(count As Integer, body As Action(Of Integer, Integer), loopSize As Integer)
        Utility.Parallel.SmartFor(count, Sub(first, last)
                                             For i = first To last
                                                 body(i, 0)
                                             Next
                                         End Sub, loopSize)
    End Sub

End Class
