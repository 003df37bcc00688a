' Bank lines layer of a RAS geometry: stored in an HDF group, streamed through binary readers and
' writers, and derived from the geometry's river lines and cross sections. ComputeBankLines walks
' consecutive river–cross-section intersections and offsets each river piece toward the left and
' right bank points of the two cross sections. It joins the pieces into polylines and breaks a
' line wherever a bank station is missing. EnsureBankLines runs that computation only when the
' layer is empty but cross sections exist in an editable geometry.
Option Explicit On
Imports H5Assist.VB
Imports System.IO

Public Class RASBankLines
	Inherits PolylineFeatureLayer
	Implements IGeometryLayer
	''' <summary>
	''' Private explicit implementation, so interface callers get the same group path as the public
	''' constant.
	''' </summary>
	Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName
	Public Const HDFGroupName As String = "Geometry/River Bank Lines"
	Public Overrides Property SimpleFeatureTypeName As String = "Bankline"
	Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
	Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
	Public Overrides ReadOnly Property CanRename As Boolean = False
	Public Overrides ReadOnly Property DefaultLayerName As String
		Get
			Return "Bank Lines"
		End Get
	End Property

	Public Sub New(geometry As RASGeometry)
		MyBase.New("Bank Lines", geometry.SourceFilename, True, True)
		Me._Geometry = geometry
	End Sub

	''' <summary>
	''' The presence of the Polyline Info dataset selects the newer layout; otherwise features are
	''' read from the older Bank Lines dataset path.
	''' </summary>
	Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
		If hr.ExistsAsGroup(HDFGroupName) = False Then Return
		If hr.ExistsAsDataset("Geometry/River Bank Lines/Polyline Info") Then
			'new style data
			HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/River Bank Lines/Polyline", False, False)
		Else
			'old stype
			HDFLoadFeatureTable_503(hr)
		End If
	End Sub
	Protected Sub HDFLoadFeatureTable_503(hr As H5Assist.VB.H5Reader)
		HDF5Storage.ReadPolyFeatures(Me, hr, "Geometry/River Bank Lines/Bank Lines", False, False)
	End Sub
	Protected Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
		' An empty layer deletes its group, so bank lines from an earlier save are not left behind
		' in the file.
		If FeatureCount() = 0 Then
			hw.Delete(HDFGroupName)
			Return
		End If
		hw.CreateGroup(HDFGroupName)
		HDF5Storage.WritePolylineFeatures(Me, hw, "Geometry/River Bank Lines/Polyline")
	End Sub

	''' <summary>
	''' Writes the feature count and then each polyline in order; the shared Stream function reads
	''' them back in the same order.
	''' </summary>
	Public Sub Stream(bw As BinaryWriter)
		bw.Write(Me.FeatureCount)
		For i = 0 To Me.FeatureCount - 1
			Me.GetPolyline(i).Stream(bw)
		Next
	End Sub
	Public Shared Function Stream(br As BinaryReader, geom As RASGeometry) As RASBankLines
		Dim val As New RASBankLines(geom)
		val.InitializeEmptyFeatureTable()
		val.SuppressTableReload(True) 'when using exclusivelocker, table remains dirty
		val.SuppressFeatureChanged(True)
		' The ReadInt32 bound is evaluated once when the loop starts, so exactly that many
		' polylines are read.
		For i = 0 To br.ReadInt32 - 1
			Dim pline = RasMapperLib.Polyline.Stream(br)
			val.AddFeature(pline)
		Next
		Return val
	End Function

	Public Function EnsureBankLines() As Boolean
		' Recomputation always combines the lines of river reaches that share a river name.
		If Me.NeedToRecompute = True Then Return ComputeBankLines(combineBankLinesOnSameRiver:=True)
		Return True
	End Function

	Private Function NeedToRecompute() As Boolean
		'read only files no need 
		If Geometry.IsResultFile Then Return False
		'cleared out tables mean we are recomputing all
		If Me.Geometry.XS.FeatureCount = 0 Then Return False
		'we had an existing file but no bank lines (when then compute bank lines if there are xs to work with)
		Return Me.FeatureCount = 0
	End Function

	''' <summary>
	''' Each entry of the override list belongs to the cross section at the same row, and a Nothing
	''' entry skips that cross section. Returns True on success or when there are no cross sections
	''' or no river lines, and returns False after reporting any exception.
	''' </summary>
	Public Function ComputeBankLines(Optional ByVal overrideBankPropertiesList As List(Of BankProperties) = Nothing, Optional combineBankLinesOnSameRiver As Boolean = True) As Boolean
		If Not overrideBankPropertiesList Is Nothing Then
			If overrideBankPropertiesList.Count <> Geometry.XS.FeatureCount Then
				Throw New ArgumentException("The override bank properties list must be the same length as the feature count of XS layer.")
			End If
		End If

		Try
			Console.WriteLine("LAYER=" & Me.Name)
			' Reloads stay suppressed while features are rebuilt; disposing the suppressor ends
			' this, including on early returns.
			Using suppressor = New FeatureTableReloadSuppressor(Me)
				Me.ResetFeatureTable()
				Dim myGeom As RASGeometry = Me.Geometry
				Dim rv = myGeom.River
				Dim xs = myGeom.XS

				' bankLineTable holds the cross-section table and xsFeatureTable holds the river
				' table, despite their names.
				Dim bankLineTable = xs.FeatureTable
				Dim xsFeatureTable = rv.FeatureTable

				If bankLineTable.Rows.Count = 0 Or xsFeatureTable.Rows.Count = 0 Then
					Return True
				End If
				Dim filterTol = myGeom.FilterToleranceXY
				' The offset factory works with twice the geometry's XY filter tolerance.
				Dim offsetFactory = New OffsetStreamLinesFactory(filterTol * 2)
				Dim subsection1 As New PointMs
				Dim subsection2 As New PointMs
				Dim leftBankPointList As New PointMs
				Dim rightBankPointList As New PointMs

				If overrideBankPropertiesList Is Nothing Then SharedData.ReportMessage("Computing Bank Lines", False, False)
				myGeom.Errors.ClearErrors()
				Dim fromCat As String = "Checking for Bank Stations"
				' This pass only records fatal errors for missing bank stations; computation still
				' goes on, and those pairs are skipped below.
				For i = 0 To xs.FeatureCount - 1
					Dim bp As BankProperties
					If overrideBankPropertiesList Is Nothing Then
						bp = xs.GetBankProperties(i)
					Else
						bp = overrideBankPropertiesList(i)
						If bp Is Nothing Then Continue For
					End If
					If Single.IsNaN(bp.LeftBankFraction) AndAlso Single.IsNaN(bp.RightBankFraction) Then
						Geometry.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing both left and right bank stations", fromCat, GeometryErrorLevel.Fatal)))
					ElseIf Single.IsNaN(bp.LeftBankFraction) Then
						Geometry.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing left bank station", fromCat, GeometryErrorLevel.Fatal)))
					ElseIf Single.IsNaN(bp.RightBankFraction) Then
						Geometry.Errors.AddError(New GeometryErrorCollection(Me, i, New GeometryError("Missing right bank station", fromCat, GeometryErrorLevel.Fatal)))
					End If
				Next

				Dim timer As New Stopwatch
				timer.Start()
				' River rows merged into an earlier row with the same river name are recorded here
				' so the outer loop does not process them a second time.
				Dim rowsProcessed As New HashSet(Of Integer)
				For i = 0 To xsFeatureTable.Rows.Count - 1
					' Progress is written as a fraction of the river feature count.
					Console.WriteLine("PROGRESS=" & CStr((i + 1) / rv.FeatureCount))
					If rowsProcessed.Contains(i) = True Then Continue For
					Dim vecList As New List(Of Polyline)
					Dim vecStartIndex As Integer = 0
					vecList.Add(rv.Feature(i))

					' The intersections are copied into a new list, so adding those of same-named
					' rivers does not change the geometry's own list.
					Dim intersectionList = New List(Of PolylineIntersection)(myGeom.RiverXSIntersections(i))
					If combineBankLinesOnSameRiver = True Then
						Dim riverName = myGeom.River.GetRiverName(i)
						For subc = i + 1 To xsFeatureTable.Rows.Count - 1
							Dim riverName2 = myGeom.River.GetRiverName(subc)
							If riverName2 = riverName Then
								intersectionList.AddRange(myGeom.RiverXSIntersections(subc))
								vecList.Add(rv.Feature(subc))
								rowsProcessed.Add(subc)
							End If
						Next
					End If
					leftBankPointList.Clear()
					rightBankPointList.Clear()
					'assume xsSort in order of vec and the xs files sort orders are equal
					For j = 1 To intersectionList.Count - 1
						Dim xInfoFrom1 = intersectionList(j - 1)
						Dim xInfoFrom2 = intersectionList(j)

						Dim intersection1FromPoint = xInfoFrom1.APointOnPolyline
						Dim intersection2FromPoint = xInfoFrom2.APointOnPolyline
						Dim intersection1ToPoint = xInfoFrom1.BPointOnPolyline
						Dim intersection2ToPoint = xInfoFrom2.BPointOnPolyline
						Dim distanceFractionAlongRivFrom2ToIntersection1 As Double
						vecList(vecStartIndex).NearestPointOnPolyline(intersection2FromPoint.PointM, distanceFractionAlongRivFrom2ToIntersection1)
						' When the value returned for the second intersection lies in [0, 0.01),
						' the river subsection between the two intersections is taken from the
						' current river line. Otherwise a straight two-point segment is used, and
						' the next river line in vecList becomes current.
						If distanceFractionAlongRivFrom2ToIntersection1 >= 0 AndAlso distanceFractionAlongRivFrom2ToIntersection1 < 0.01 Then
							vecList(vecStartIndex).PointSubsection(intersection1FromPoint, intersection2FromPoint, subsection1)
						Else
							'new vec start index
							subsection1.Clear()
							subsection1.Add(intersection1FromPoint.PointM)
							subsection1.Add(intersection2FromPoint.PointM)
							vecStartIndex += 1
						End If

						Dim row1index = xInfoFrom1.BPolylineIndex
						Dim row2index = xInfoFrom2.BPolylineIndex
						' Two consecutive intersections on the same cross section give no bank
						' segment.
						If row1index = row2index Then
							Continue For
						End If
						Dim xsrow1 = bankLineTable.Rows(row1index)
						Dim xsrow2 = bankLineTable.Rows(row2index)
						Dim poly1 = TryCast(xs.Feature(row1index), Polyline)
						Dim poly2 = TryCast(xs.Feature(row2index), Polyline)
						Dim bp1 As BankProperties
						If overrideBankPropertiesList Is Nothing Then
							bp1 = xs.GetBankProperties(row1index)
						Else
							bp1 = overrideBankPropertiesList(row1index)
							If bp1 Is Nothing Then Continue For
						End If
						Dim bp2 As BankProperties
						If overrideBankPropertiesList Is Nothing Then
							bp2 = xs.GetBankProperties(row2index)
						Else
							bp2 = overrideBankPropertiesList(row2index)
							If bp2 Is Nothing Then Continue For
						End If
						' If either cross section lacks a left station, the left points gathered
						' so far are flushed as a finished polyline. For cross sections A, B, C
						' where B has no left station, the A–B and B–C pairs both break the left
						' line, and a new one starts at C.
						If Single.IsNaN(bp1.LeftBankFraction) OrElse Single.IsNaN(bp2.LeftBankFraction) Then
							'store left bank points to add when we can
							If leftBankPointList.Count > 0 Then
								Me.AddFeature(New Polyline(leftBankPointList))
								leftBankPointList.Clear()
							End If
						Else
							' subsection2 is overwritten by each call, so its points are copied
							' into the left list before the right offset reuses it.
							offsetFactory.ComputeOffset(subsection1, intersection1ToPoint, intersection2ToPoint, poly1, bp1.LeftBankPoint, poly2, bp2.LeftBankPoint, subsection2)
							'add to pointList for left
							leftBankPointList.AddRange(subsection2, filterTol)
						End If

						If Single.IsNaN(bp1.RightBankFraction) OrElse Single.IsNaN(bp2.RightBankFraction) Then
							If rightBankPointList.Count > 0 Then
								Me.AddFeature(New Polyline(rightBankPointList))
								rightBankPointList.Clear()
							End If
						Else
							offsetFactory.ComputeOffset(subsection1, intersection1ToPoint, intersection2ToPoint, poly1, bp1.RightBankPoint, poly2, bp2.RightBankPoint, subsection2)
							'add to point list for right
							rightBankPointList.AddRange(subsection2, filterTol)
						End If
					Next
					' Lines still open after the last intersection pair are flushed here, so each
					' river group ends its own lines.
					If leftBankPointList.Count > 0 Then
						Dim pline = New Polyline(leftBankPointList)
						Me.AddFeature(pline)
					End If
					If rightBankPointList.Count > 0 Then
						Dim pline = New Polyline(rightBankPointList)
						Me.AddFeature(pline)
					End If
					rowsProcessed.Add(i)
				Next
				timer.Stop()
				If overrideBankPropertiesList Is Nothing Then
					SharedData.ReportMessage("Bank lines generated in " & CStr(timer.ElapsedMilliseconds) & " ms", True, False)
				End If
				' Only runs using the cross sections' own bank properties are saved; override runs
				' leave their features in memory.
				If overrideBankPropertiesList Is Nothing Then Me.SaveFeatureTable()
				Return True
			End Using
		Catch ex As Exception
			SharedData.ReportMessage("Error generating Bank lines", False, False)
			Return False
		End Try
	End Function
End Class
