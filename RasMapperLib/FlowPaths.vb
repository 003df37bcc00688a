''' <summary>
''' Holds the river flow path lines of a RAS geometry. They are stored in HDF under "Geometry/River
''' Flow Paths/Flow Path Lines" and streamed to binary as an Int32 count followed by the polylines.
''' ComputeFlowPathLines rebuilds the layer. It clears the table and records a fatal geometry error
''' for each cross section that lacks bank stations. Then, for every river, it walks consecutive
''' river/cross-section intersections and offsets the river between them so that it passes through
''' the left and right bank points. Each river builds up two lines, which are split into separate
''' features where a bank station is missing, and the result is saved.
''' </summary>
Public Class FlowPaths
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName


    Public Const HDFGroupName As String = "Geometry/River Flow Paths"

    Public Overrides Property SimpleFeatureTypeName As String = "Flow Path"

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property CanRename As Boolean = False

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Flow Paths"
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        ' The layer reads from and writes to the geometry's source file.
        MyBase.New("Flow Paths", geometry.SourceFilename, True, True)
        Me._Geometry = geometry
    End Sub


    Protected Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/River Flow Paths/Flow Path Lines", False, False)
    End Sub

    Protected Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        ' An empty layer deletes its HDF group, so no old lines remain in the file.
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Return

        End If
        hw.CreateGroup(HDFGroupName)

        HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/River Flow Paths/Flow Path Lines")
    End Sub

    ''' <summary>
    ''' The count is written first so the shared Stream reader knows how many polylines follow; the
    ''' writer and the reader must keep the same format.
    ''' </summary>
    Public Sub Stream(bw As IO.BinaryWriter)
        bw.Write(FeatureCount)
        For i = 0 To FeatureCount - 1
            GetPolyline(i).Stream(bw)
        Next
    End Sub

    Public Shared Function Stream(br As IO.BinaryReader, geom As RASGeometry) As FlowPaths

        Dim rfp As New FlowPaths(geom)
        rfp.InitializeEmptyFeatureTable()
        ' Reloads and change notifications stay suppressed while features are added to the fresh
        ' table.
        rfp.SuppressTableReload(True)
        rfp.SuppressFeatureChanged(True)

        Dim lineCnt = br.ReadInt32()
        For i = 0 To lineCnt - 1
            Dim l = RasMapperLib.Polyline.Stream(br)
            rfp.AddFeature(l)
        Next
        Return rfp
    End Function

    Private Sub ComputeFlowPaths(sender As Object, e As EventArgs)
        Using wc As New WaitCursor(SharedData.RasMapper)
        End Using
        MessageBox.Show("Not implemented yet")
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Public Function ComputeFlowPathLines() As Boolean

        Try
            Using frls As New FeatureTableReloadSuppressor(Me)
                Me.ResetFeatureTable()

                Dim geom = Me.Geometry
                Dim rivers = geom.River

                Dim xs = geom.XS
                Dim xsDS = xs.FeatureTable
                Dim riversDS = rivers.FeatureTable

                ' With no cross sections or no rivers, the table stays cleared and nothing is
                ' saved.
                If xsDS.Rows.Count = 0 Or riversDS.Rows.Count = 0 Then
                    Return True
                End If

                Dim ft = geom.FilterToleranceXY
                ' The offset factory uses twice the XY filter tolerance, while ft alone filters
                ' the points appended to each line below.
                Dim fwinfactory As New OffsetStreamLinesFactory(ft * 2)

                Dim prevPt1 As New PointMs

                Dim tmpPt1 As New PointMs

                Dim fwpts1 As New PointMs
                Dim fwpts2 As New PointMs

                SharedData.ReportMessage("Computing Bank Lines", False, False)

                ' Previous errors are cleared so the list reflects only this run; missing bank
                ' stations are reported but do not stop generation.
                geom.Errors.ClearErrors()
                'check for valid bank stations on all cross sections
                Dim errorLocation = "Checking for Bank Stations"
                For i = 0 To xs.FeatureCount - 1
                    Dim xsbp = xs.GetBankProperties(i)
                    If Single.IsNaN(xsbp.LeftBankFraction) AndAlso Single.IsNaN(xsbp.RightBankFraction) Then
                        geom.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing both left and right bank stations", errorLocation, GeometryErrorLevel.Fatal)))
                    ElseIf Single.IsNaN(xsbp.LeftBankFraction) Then
                        geom.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing left bank station", errorLocation, GeometryErrorLevel.Fatal)))
                    ElseIf Single.IsNaN(xsbp.RightBankFraction) Then
                        geom.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing right bank station", errorLocation, GeometryErrorLevel.Fatal)))
                    End If
                Next

                Dim sw As New Stopwatch
                sw.Start()
                For i = 0 To riversDS.Rows.Count - 1
                    ' Progress is printed as a fraction: with 4 rivers, the second river prints
                    ' 0.5.
                    Console.WriteLine("PROGRESS=" & CStr((i + 1) / rivers.FeatureCount()))

                    Dim currentRiver = CType(rivers.Feature(i), Polyline)

                    ' Intersections are taken in consecutive pairs along the river, so a river
                    ' with fewer than two intersections produces no lines.
                    Dim xsixsecs = geom.RiverXSIntersections(i)
                    fwpts1.Clear()
                    fwpts2.Clear()

                    For xsi = 1 To xsixsecs.Count - 1

                        Dim previsec = xsixsecs(xsi - 1)
                        Dim currisec = xsixsecs(xsi)
                        Dim prevStart = previsec.APointOnPolyline
                        Dim currstart = currisec.APointOnPolyline
                        Dim prevEnd = previsec.BPointOnPolyline
                        Dim currEnd = currisec.BPointOnPolyline

                        'get the subsection of the river line from a to b
                        currentRiver.PointSubsection(prevStart, currstart, prevPt1)

                        Dim prevXSid = previsec.BPolylineIndex
                        Dim currXSid = currisec.BPolylineIndex

                        ' Two consecutive intersections on the same cross section add nothing.
                        If prevXSid <> currXSid Then

                            Dim xsrow0 = xsDS.Rows(prevXSid)
                            Dim xsrow1 = xsDS.Rows(currXSid)

                            Dim xsl0 = TryCast(xs.Feature(prevXSid), Polyline)

                            Dim xsl1 = TryCast(xs.Feature(currXSid), Polyline)

                            Dim bp0 = xs.GetBankProperties(prevXSid)
                            Dim bp1 = xs.GetBankProperties(currXSid)
                            '### bank 1 left

                            If (Single.IsNaN(bp0.LeftBankFraction) OrElse Single.IsNaN(bp1.LeftBankFraction)) Then
                                'if we cannot draw a bank line, allow a discontinity to be drawn here
                                If fwpts1.Count > 0 Then
                                    ' A missing left bank on either section closes the current
                                    ' left line here; a new line begins at the next pair that has
                                    ' both banks.
                                    AddFeature(New Polyline(fwpts1))
                                    fwpts1.Clear()
                                End If
                            Else
                                ' This bends the river stretch so that it meets both cross
                                ' sections at their left bank points. tmpPt1 receives the result,
                                ' which is appended with ft filtering.
                                fwinfactory.ComputeOffset(prevPt1, prevEnd, currEnd, xsl0, bp0.LeftBankPoint, xsl1, bp1.LeftBankPoint, tmpPt1)
                                fwpts1.AddRange(tmpPt1, ft)
                            End If

                            '### bank 2 right
                            If Single.IsNaN(bp0.RightBankFraction) OrElse Single.IsNaN(bp1.RightBankFraction) Then

                                'if we cannot draw a bank line, allow a discontinity to be drawn here
                                If fwpts2.Count > 0 Then
                                    AddFeature(New Polyline(fwpts2))
                                    fwpts2.Clear()
                                End If
                            Else
                                fwinfactory.ComputeOffset(prevPt1, prevEnd, currEnd, xsl0, bp0.RightBankPoint, xsl1, bp1.RightBankPoint, tmpPt1)
                                fwpts2.AddRange(tmpPt1, ft)
                            End If

                        End If
                    Next
                    ' The open left and right lines are emitted at the river's end, and both
                    ' buffers are cleared for the next river.
                    If fwpts1.Count > 0 Then AddFeature(New Polyline(fwpts1))
                    If fwpts2.Count > 0 Then AddFeature(New Polyline(fwpts2))

                Next
                sw.Stop()
                SharedData.ReportMessage("Bank lines generated in " & sw.ElapsedMilliseconds & " ms", True, False)

                ' Saving happens only after every river has been processed.
                Me.SaveFeatureTable()
                Return True
            End Using
        Catch ex As Exception
            ' Any exception reports a message and returns False, skipping the save.
            SharedData.ReportMessage("Error generating Bank lines", False, False)
            Return False
        End Try
    End Function

End Class
