' Turns per-cell water surfaces of one 2D flow area mesh into per-face values, and then turns
' those face values into per-face-point values, either over the whole mesh or only over the faces
' and face points listed in a mesh map. Each parallel pass runs through SmartFor over index
' ranges, and each index writes only its own slot of a shared output array. The face pass must
' finish before the face-point pass, because face points are built from the face array. Two extra
' routines reuse the same path for some other cell variable: one keeps the hydraulic connectivity
' taken from the water surface, and one simply averages.
Imports RasMapperLib.Mapping
Imports Utility
Imports Utility.Extensions
Imports Utility.Parallel
Imports Utility.BufferConversion

Namespace Render
''' <summary>
''' Has only shared methods and keeps no state between calls, so callers own every buffer that is
''' passed in or handed back.
''' </summary>
Public Class SlopingFactors

    ''' <summary>
    ''' Compute the water surface at each face
    ''' </summary>
    Public Shared Function ComputeSlopingWSFaceFactors(ByVal d2FlowArea As RASD2FlowArea, ByVal cellWaterSurface() As Single, ByVal meshMap As MeshMap) As RasMapperLib.Mesh.FaceValues()
        ' The mesh is chosen by meshMap.MeshIndex, so cellWaterSurface must be indexed by that
        ' mesh's cells.
        Dim mesh As MeshFV2D = d2FlowArea.Meshes(meshMap.MeshIndex)

        ' The array is sized to every face even when only the unique faces get filled; faces that
        ' are not listed keep the default FaceValues.
        Dim faceWS(mesh.FaceCount - 1) As Mesh.FaceValues

        ' A null or empty UniqueFaces list means the map gives no subset, so every face in the
        ' mesh is computed.
        If meshMap.UniqueFaces.IsNullOrEmpty Then
            'Iterate across all faces, computing WSEL
            SmartFor(mesh.FaceCount, Sub(start, finish)
                                         ' Start and finish bound an inclusive chunk of indices,
                                         ' so each chunk covers its range without touching any
                                         ' other chunk's slots.
                                         For i = start To finish
                                             faceWS(i) = mesh.ComputeFaceWaterSurfaces(i, cellWaterSurface)
                                         Next
                                     End Sub, 1000)
        Else
            'Iterate across the unique faces, computing WSEL
            SmartFor(meshMap.UniqueFaces.Count, Sub(start, finish)
                                                    For i = start To finish
                                                        ' UniqueFaces holds face indices into the whole
                                                        ' mesh, so results land at mesh positions rather
                                                        ' than list positions; for example, UniqueFaces =
                                                        ' {7, 2} fills faceWS(7) and faceWS(2) and leaves
                                                        ' the rest at their defaults.
                                                        Dim faceIdx As Integer = meshMap.UniqueFaces(i)
                                                        faceWS(faceIdx) = mesh.ComputeFaceWaterSurfaces(faceIdx, cellWaterSurface)
                                                    Next
                                                End Sub, 1000)
        End If

        Return faceWS
    End Function

    ''' <summary>
    ''' Compute the water surface at each face
    ''' </summary>
    Public Shared Function ComputeSlopingWSFaceFactors(ByVal mesh As MeshFV2D, ByVal cellWaterSurface() As Single) As RasMapperLib.Mesh.FaceValues()
        ' This overload has no map and always fills a result for every face of the given mesh.
        Dim faceWS(mesh.FaceCount - 1) As Mesh.FaceValues

        SmartFor(mesh.FaceCount, Sub(start, finish)
                                     For i = start To finish
                                         faceWS(i) = mesh.ComputeFaceWaterSurfaces(i, cellWaterSurface)
                                     Next
                                 End Sub, 1000)

        Return faceWS
    End Function

    ''' <summary>
    ''' Compute the water surface at each face
    ''' </summary>
    Public Shared Function ComputeSlopingWSFaceFactors(ByVal mesh As MeshFV2D, ByVal cellWaterSurface As Dictionary(Of Integer, Single), ByVal facesToCompute As List(Of Integer)) As List(Of RasMapperLib.Mesh.FaceValues)
        ' Runs in order and without parallelism, so ret(k) belongs to facesToCompute(k); a face
        ' listed twice is computed and added twice.
        Dim ret As New List(Of Mesh.FaceValues)
        For Each faceIdx In facesToCompute
            ret.Add(mesh.ComputeFaceWaterSurfaces(faceIdx, cellWaterSurface))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Compute the face point values based on WSEL sloping between cells.
    ''' </summary>
    Public Shared Sub ComputeSlopingWSFPValues(ByVal d2FlowArea As RASD2FlowArea,
                                               ByVal meshMap As MeshMap,
                                               ByVal cellWaterSurface() As Single,
                                               ByRef faceWS() As Mesh.FaceValues,
                                               ByRef facePointValues()() As Single)

        Dim meshIdx As Integer = meshMap.MeshIndex
        Dim mesh As MeshFV2D = d2FlowArea.Meshes(meshIdx)
        ' This location function is handed to the face-point computation together with the face
        ' values.
        Dim fPLoc As Func(Of Integer, Point2Double) = d2FlowArea.GetFaceLocationFunc(meshIdx)

        'Support re-using the arrays
        If faceWS Is Nothing OrElse faceWS.Length <> mesh.FaceCount Then
            ReDim faceWS(mesh.FaceCount - 1)
        End If
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then
            ReDim facePointValues(mesh.FacePointCount - 1)
        End If
        ' These are local copies of the ByRef parameters, because Visual Basic does not allow
        ' ByRef parameters inside lambdas; both copies refer to the same arrays the caller will
        ' see.
        Dim wsFaces() As Mesh.FaceValues = faceWS
        Dim fpValues()() As Single = facePointValues

        ' The subset path needs both lists to be non-empty; if either is missing, the whole mesh
        ' is computed instead.
        If Not meshMap.UniqueFacePoints.IsNullOrEmpty AndAlso Not meshMap.UniqueFaces.IsNullOrEmpty Then
            ' Faces are done first because the face-point pass below reads wsFaces.
            SmartFor(meshMap.UniqueFaces.Count, Sub(start, finish)
                                                    For i = start To finish
                                                        Dim faceIdx As Integer = meshMap.UniqueFaces(i)
                                                        wsFaces(faceIdx) = mesh.ComputeFaceWaterSurfaces(faceIdx, cellWaterSurface)
                                                    Next
                                                End Sub, 100)

            SmartFor(meshMap.UniqueFacePoints.Count, Sub(start, finish)
                                                         For i = start To finish
                                                             Dim fpIdx As Integer = meshMap.UniqueFacePoints(i)
                                                             ' Each listed face point gets its own array of
                                                             ' values, built from the face water surfaces and the
                                                             ' face location function.
                                                             fpValues(fpIdx) = mesh.ComputeFacePointWSs(fpIdx, wsFaces, fPLoc)
                                                         Next
                                                     End Sub, 100)
        Else
            ' The fallback gets the same ByRef buffers, so any reallocation it makes reaches this
            ' method's caller.
            ComputeSlopingWSFacePointValues(d2FlowArea, meshMap.MeshIndex, cellWaterSurface, faceWS, facePointValues)
        End If
    End Sub

    ''' <summary>
    ''' Computes every mesh of the flow area in turn; meshCellWaterSurfaces(m) must hold the cell
    ''' values of mesh m, and both outer output arrays are always allocated again, one slot per
    ''' mesh.
    ''' </summary>
    Public Shared Sub ComputeAllSlopingWSFacePointValues(ByVal d2FlowArea As RASD2FlowArea, ByVal meshCellWaterSurfaces()() As Single, ByRef meshFaceWS()() As Mesh.FaceValues, ByRef meshFacePointValues()()() As Single)
        ReDim meshFaceWS(d2FlowArea.MeshCount - 1)
        ReDim meshFacePointValues(d2FlowArea.MeshCount - 1)
        For meshIdx = 0 To d2FlowArea.MeshCount - 1
            ' Starting from Nothing makes the callee allocate new arrays for each mesh, so no two
            ' meshes share a buffer.
            Dim faceWS() As Mesh.FaceValues = Nothing
            Dim facePointValues()() As Single = Nothing
            SlopingFactors.ComputeSlopingWSFacePointValues(d2FlowArea, meshIdx, meshCellWaterSurfaces(meshIdx), faceWS, facePointValues)
            meshFaceWS(meshIdx) = faceWS
            meshFacePointValues(meshIdx) = facePointValues
        Next
    End Sub

    ''' <summary>
    ''' Compute the face point values based on WSEL sloping between cells.
    ''' </summary>
    Public Shared Sub ComputeSlopingWSFacePointValues(ByVal d2FlowArea As RASD2FlowArea,
                                                      ByVal meshIdx As Integer,
                                                      ByVal cellWaterSurface() As Single,
                                                      ByRef faceWS() As Mesh.FaceValues,
                                                      ByRef facePointValues()() As Single)

        ' Whole-mesh form: every face and then every face point is computed, with no subset.
        Dim mesh As MeshFV2D = d2FlowArea.Meshes(meshIdx)
        Dim fPLoc As Func(Of Integer, Point2Double) = d2FlowArea.GetFaceLocationFunc(meshIdx)

        'Support re-using the arrays
        If faceWS Is Nothing OrElse faceWS.Length <> mesh.FaceCount Then
            ReDim faceWS(mesh.FaceCount - 1)
        End If
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then
            ReDim facePointValues(mesh.FacePointCount - 1)
        End If
        Dim wsFaces() As Mesh.FaceValues = faceWS
        Dim fpValues()() As Single = facePointValues

        'We can't compute here as dictionary, because the dictionary cost is incurred with each update.
        SmartFor(mesh.FaceCount, Sub(start, finish)
                                     For i = start To finish
                                         wsFaces(i) = mesh.ComputeFaceWaterSurfaces(i, cellWaterSurface)
                                     Next
                                 End Sub, 1000)

        ' Every face of wsFaces has been filled by the pass above, so each face point reads
        ' current face values.
        SmartFor(mesh.FacePointCount, Sub(start, finish)
                                          For i = start To finish
                                              fpValues(i) = mesh.ComputeFacePointWSs(i, wsFaces, fPLoc)
                                          Next
                                      End Sub, 1000)
    End Sub

    ''' <summary>
    ''' Compute the face point values based on the face values.  This is useful if we variables other than the WSEL we want to view.
    ''' </summary>
    Public Shared Sub ComputeFacepointValues_SimpleHydraulicConnectivity(ByVal d2FlowArea As RASD2FlowArea, ByVal area As SlopingMeshMap, ByVal cellWaterSurface() As Single, ByVal cellVariable() As Single, ByRef facePointValues()() As Single)
        ' Only facePointValues can be reused; the face water-surface array and the face variable
        ' array are allocated again on each call.
        Dim meshIdx As Integer = area.MeshIndex
        Dim mesh As MeshFV2D = d2FlowArea.Meshes(meshIdx)
        Dim faceWS(mesh.FaceCount - 1) As Mesh.FaceValues
        Dim faceValues(mesh.FaceCount - 1) As Mesh.FaceValues
        Dim fPLoc As Func(Of Integer, Point2Double) = d2FlowArea.GetFaceLocationFunc(meshIdx)

        'Support re-using the arrays
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then
            ReDim facePointValues(mesh.FacePointCount - 1)
        End If
        Dim fpValues()() As Single = facePointValues

        'Iterate across the unique faces, computing WSEL
        If Not area.UniqueFacePoints.IsNullOrEmpty AndAlso Not area.UniqueFaces.IsNullOrEmpty Then
            SmartFor(area.UniqueFaces.Count, Sub(start, finish)
                                                 For i = start To finish
                                                     Dim faceIdx As Integer = area.UniqueFaces(i)
                                                     ' Here the water surface is used only to decide
                                                     ' below whether each face is hydraulically
                                                     ' connected; the values written out come from
                                                     ' cellVariable.
                                                     faceWS(faceIdx) = mesh.ComputeFaceWaterSurfaces(faceIdx, cellWaterSurface)
                                                 Next
                                             End Sub, 100)

            SmartFor(area.UniqueFaces.Count, Sub(start, finish)
                                                 'Rules for computing the face flows.
                                                 For i = start To finish
                                                     Dim faceIdx As Integer = area.UniqueFaces(i)
                                                     Dim face As Mesh.Face = mesh.Faces(faceIdx)
                                                     Dim faceFlow As Mesh.FaceValues = faceWS(faceIdx)
                                                     Dim ret As Mesh.FaceValues

                                                     ' A connected face gives both sides the average of
                                                     ' its two cells and is marked DownhillDeep; a face
                                                     ' that is not connected keeps each cell's own value
                                                     ' and is marked None. For example, cellA = 2.0 and
                                                     ' cellB = 4.0 give 3.0 on both sides when connected,
                                                     ' or 2.0 and 4.0 when not.
                                                     If faceFlow.IsHydraulicallyConnected Then
                                                         ret.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.DownhillDeep
                                                         Dim avgFaceVar = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2
                                                         ret.ValueA = avgFaceVar
                                                         ret.ValueB = avgFaceVar
                                                     Else
                                                         ret.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.None
                                                         ret.ValueA = cellVariable(face.cellA)
                                                         ret.ValueB = cellVariable(face.cellB)
                                                     End If
                                                     faceValues(faceIdx) = ret
                                                 Next
                                             End Sub, 100)

            SmartFor(area.UniqueFacePoints.Count, Sub(start, finish)
                                                      For i = start To finish
                                                          Dim fpIdx As Integer = area.UniqueFacePoints(i)
                                                          ' Face points are built from the variable's face
                                                          ' values, not the water surface, so the same
                                                          ' interpolation used for water surface now applies
                                                          ' to the other variable under the connectivity set
                                                          ' above.
                                                          fpValues(fpIdx) = mesh.ComputeFacePointWSs(fpIdx, faceValues, fPLoc)
                                                      Next
                                                  End Sub, 100)
        Else
            'Iterate across all faces, computing WSEL
            SmartFor(mesh.FaceCount, Sub(start, finish)
                                         For i = start To finish
                                             ' Same three passes as the subset branch, but over
                                             ' every face and every face point of the mesh.
                                             faceWS(i) = mesh.ComputeFaceWaterSurfaces(i, cellWaterSurface)
                                         Next
                                     End Sub, 100)
            'Rules for computing the face flows.
            SmartFor(mesh.FaceCount, Sub(start, finish)
                                         For faceIdx = start To finish
                                             Dim face As Mesh.Face = mesh.Faces(faceIdx)
                                             Dim faceFlow As Mesh.FaceValues = faceWS(faceIdx)
                                             Dim ret As Mesh.FaceValues

                                             If faceFlow.IsHydraulicallyConnected Then
                                                 ret.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.DownhillDeep
                                                 Dim avgFaceVar = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2
                                                 ret.ValueA = avgFaceVar
                                                 ret.ValueB = avgFaceVar
                                             Else
                                                 ret.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.None
                                                 ret.ValueA = cellVariable(face.cellA)
                                                 ret.ValueB = cellVariable(face.cellB)
                                             End If
                                             faceValues(faceIdx) = ret
                                         Next
                                     End Sub, 100)

            SmartFor(mesh.FacePointCount, Sub(start, finish)
                                              For i = start To finish
                                                  fpValues(i) = mesh.ComputeFacePointWSs(i, faceValues, fPLoc)
                                              Next
                                          End Sub, 100)
        End If
    End Sub

    ''' <summary>
    ''' Compute the face point values based on the face values.  This is useful if we variables other than the WSEL we want to view.
    ''' </summary>
    Public Shared Sub ComputeFacepointValues_NoHydraulicConnectivity(ByVal d2FlowArea As RASD2FlowArea, ByVal area As SlopingMeshMap, ByVal cellVariable() As Single, ByRef facePointValues() As Single)
        ' Ignores the water surface completely: each face gets the plain mean of its two cells,
        ' and each face point gets the plain mean of its faces, giving one value per face point
        ' instead of an array.
        Dim meshIdx As Integer = area.MeshIndex
        Dim mesh As MeshFV2D = d2FlowArea.Meshes(meshIdx)
        ' A fresh array is made on each call; faces that are not computed in the subset branch
        ' stay 0.
        Dim faceValues(mesh.FaceCount - 1) As Single
        Dim fPLoc As Func(Of Integer, Point2Double) = d2FlowArea.GetFaceLocationFunc(meshIdx)

        'Support re-using the arrays
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then
            ReDim facePointValues(mesh.FacePointCount - 1)
        End If
        Dim fpValues() As Single = facePointValues

        If Not area.UniqueFacePoints.IsNullOrEmpty AndAlso Not area.UniqueFaces.IsNullOrEmpty Then
            SmartFor(area.UniqueFaces.Count, Sub(start, finish)
                                                 For i = start To finish
                                                     Dim faceIdx As Integer = area.UniqueFaces(i)
                                                     Dim face As Mesh.Face = mesh.Faces(faceIdx)
                                                     ' For example, cells of 1.0 and 3.0 give the face a
                                                     ' value of 2.0.
                                                     faceValues(faceIdx) = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2
                                                 Next
                                             End Sub, 100)
            SmartFor(area.UniqueFacePoints.Count, Sub(start, finish)
                                                      For i = start To finish
                                                          Dim fpIdx As Integer = area.UniqueFacePoints(i)
                                                          Dim fp As Mesh.FacePoint = mesh.FacePoints(fpIdx)
                                                          Dim faceSum As Single = 0
                                                          For Each faceIdx In fp.Faces
                                                              faceSum += faceValues(faceIdx)
                                                          Next
                                                          ' For example, a face point with faces of 5.0, 6.0
                                                          ' and 7.0 gets 18.0 / 3 = 6.0; with no faces the
                                                          ' Single division is 0 / 0, which gives NaN.
                                                          fpValues(fpIdx) = faceSum / fp.Faces.Count
                                                      Next
                                                  End Sub, 100)
        Else
            SmartFor(mesh.FaceCount, Sub(start, finish)
                                         'Rules for computing the face flows.
                                         For faceIdx = start To finish
                                             Dim face As Mesh.Face = mesh.Faces(faceIdx)
                                             faceValues(faceIdx) = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2
                                         Next
                                     End Sub, 100)

            SmartFor(mesh.FacePointCount, Sub(start, finish)
                                              ' These working variables are declared inside the
                                              ' lambda, so each parallel chunk has its own copies
                                              ' and no chunk shares them with another.
                                              Dim fpIdx As Integer
                                              Dim fp As Mesh.FacePoint
                                              Dim faceSum As Single
                                              Dim faceIdx As Integer
                                              For fpIdx = start To finish
                                                  fp = mesh.FacePoints(fpIdx)
                                                  faceSum = 0
                                                  For Each faceIdx In fp.Faces
                                                      faceSum += faceValues(faceIdx)
                                                  Next
                                                  fpValues(fpIdx) = faceSum / fp.Faces.Count
                                              Next
                                          End Sub, 100)
        End If
    End Sub

End Class
End Namespace
