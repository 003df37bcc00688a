' Exposes river reach centerlines as a polyline feature layer. Its attribute table holds river and
' reach names, the upstream and downstream connection of each reach, and the distances to the
' adjacent cross sections. A feature index is also the row index into the feature table, so every
' getter and setter takes that index. The layer loads from and saves to an HDF group, and it also
' streams to a binary pipe, where the writer and the shared reader must keep the same field order.
' New features get generated names and external connections, and a signed flow and volume series
' can be summed from the geometry's results along a crossing polyline.
Imports System.ComponentModel
Imports System.IO
Imports H5Assist.VB
Imports RasMapperLib.Extensions
Imports Utility.Extensions

Partial Public Class RASRiver
	Inherits PolylineFeatureLayer
	Implements IGeometryLayer
	''' <summary>
	''' Explicit interface implementation that exposes the HDFGroupName constant through
	''' IGeometryLayer.
	''' </summary>
	Private ReadOnly Property IGeometryLayer_HDFGroupName As String = HDFGroupName Implements IGeometryLayer.HDFGroupName

#Region " HDF "
	''' <summary>
	''' Root HDF group; load and save use the polyline under "/Polyline" and the attribute table
	''' under "/Attributes" inside it.
	''' </summary>
	Public Const HDFGroupName As String = "Geometry/River Centerlines"
	Public Const sHDFStationingInfo As String = "Geometry/River Centerlines/User Stationing Info"
	Public Const sHDFStationingValues As String = "Geometry/River Centerlines/User Stationing Values"
#End Region
#Region " Identifiers "
	''' <summary>
	''' Column keys for the connection attributes; the helpers in this class write "Junction",
	''' "Storage Area", "2D Flow Area", "External" or an empty string into the type column and the
	''' connected object's name into the name column.
	''' </summary>
	Public Const sUSType As String = "US Type"
	Public Const sDSType As String = "DS Type"
	Public Const sUSName As String = "US Name"
	Public Const sDSName As String = "DS Name"
	''' <summary>
	''' Column keys for the distances between a junction and the adjacent cross section, stored as
	''' Single and rounded when set.
	''' </summary>
	Public Const sUSXSDistance As String = "US XS Distance"
	Public Const sDSXSDistance As String = "DS XS Distance"
#End Region

	''' <summary>
	''' Owning geometry, set once by the constructor; it supplies the source file name, the river
	''' map and the results used by the flow summation.
	''' </summary>
	Private _Geometry As RASGeometry
	Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
		Get
			Return Me._Geometry
		End Get
	End Property
	''' <summary>
	''' Starts True and has no setter in this class, so the overridden property reports True.
	''' </summary>
	Private _ForwardEditRequestsToParent As Boolean = True
	Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
		Get
			Return Me._ForwardEditRequestsToParent
		End Get
	End Property
	Private _SimpleFeatureTypeName As String = "River"
	Public Overrides Property SimpleFeatureTypeName() As String
		Get
			Return Me._SimpleFeatureTypeName
		End Get
		Set(ByVal value As String)
			Me._SimpleFeatureTypeName = value
		End Set
	End Property
	''' <summary>
	''' Nothing in this class changes it, so CanRename reports False.
	''' </summary>
	Dim _CanRename As Boolean = False
	Public Overrides ReadOnly Property CanRename() As Boolean
		Get
			Return _CanRename
		End Get
	End Property

	''' <summary>
	''' The base receives the layer name "Rivers" and the file name taken from the geometry, so
	''' geometry must not be Nothing.
	''' </summary>
	Public Sub New(geometry As RASGeometry)
		MyBase.New("Rivers", geometry.SourceFilename)
		Me._Geometry = geometry
	End Sub
	Public Overrides ReadOnly Property DefaultLayerName() As String
		Get
			Return "Rivers"
		End Get
	End Property
	''' <summary>
	''' Extends the base set with the four connection type and name columns; the two distance
	''' columns are not added.
	''' </summary>
	Public Overrides ReadOnly Property PasteAttributeBlackList() As HashSet(Of String)
		Get
			Dim blackList As HashSet(Of String) = MyBase.PasteAttributeBlackList
			blackList.AddRange(New String() {sUSType, sUSName, sDSType, sDSName})
			Return blackList
		End Get
	End Property
	Protected Overrides Sub LoadDefaultAttributeColumns()
		MyBase.LoadDefaultAttributeColumns()
		' River and Reach are freely editable, while every column in the connection group is
		' grayed out and is filled through the connection setters below.
		Dim riverGroup As New DataColumnGroup("River, Reach", True)
		Me.AddManagedAttributeColumn("River", "River Name", GetType(String), riverGroup, DataColumnViewState.FreeRange, False)
		Me.AddManagedAttributeColumn("Reach", "Reach Name", GetType(String), riverGroup, DataColumnViewState.FreeRange, False)

		Dim usdsGroup As New DataColumnGroup("US/DS Connections", False)
		AddManagedAttributeColumn(sUSType, sUSType, GetType(String), usdsGroup, DataColumnViewState.GrayedOut, False)
		AddManagedAttributeColumn(sUSName, sUSName, GetType(String), usdsGroup, DataColumnViewState.GrayedOut, False)
		AddManagedAttributeColumn(sDSType, sDSType, GetType(String), usdsGroup, DataColumnViewState.GrayedOut, False)
		AddManagedAttributeColumn(sDSName, sDSName, GetType(String), usdsGroup, DataColumnViewState.GrayedOut, False)

		AddManagedAttributeColumn(sUSXSDistance, "Junction to US XS", GetType(Single), usdsGroup, DataColumnViewState.GrayedOut, False)
		AddManagedAttributeColumn(sDSXSDistance, "DS XS to Junction", GetType(Single), usdsGroup, DataColumnViewState.GrayedOut, False)

		' Hidden flag recording whether the river and reach names are still generated defaults;
		' SetRiverName and SetReachName set it to False.
		Me.AddAttributeColumn(sIsDefaultName, GetType(Boolean), Nothing, DataColumnViewState.Invisible)
	End Sub

#Region " Terrain "
	''' <summary>
	''' Polylines are read before the attribute columns that belong to their rows; when the group is
	''' absent nothing is loaded.
	''' </summary>
	Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
		If hr.ExistsAsGroup(HDFGroupName) Then 'must use ExistsAsGroup, or process crashes when there isn't a 2D Flow Area group
			HDF5Storage.ReadPolyFeatures(Me, hr, Me.HDFGroupName & "/" & "Polyline", False, False)
			Dim sAttributes As String = Me.HDFGroupName & "/Attributes"
			' Files without an Attributes dataset keep names in separate River Names and Reach
			' Names datasets, and that path reads only the River and Reach columns.
			If hr.ExistsAsDataset(sAttributes) Then
				Me.ReadManagedColumns(hr, sAttributes)
			Else
				HDFLoadFeatureTable_503(hr)
			End If
		End If
	End Sub
	Protected Sub HDFLoadFeatureTable_503(hr As H5Reader)
		HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/" & "River Names", "River", Nothing)
		HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/" & "Reach Names", "Reach", Nothing)
	End Sub
	''' <summary>
	''' An empty table deletes the whole group, so a later load finds no group and reads no
	''' features.
	''' </summary>
	Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
		If (Me.FeatureTable.Rows.Count = 0) Then
			hw.Delete(HDFGroupName)
		Else
			hw.CreateGroup(HDFGroupName)
			HDF5Storage.WritePolylineFeatures(Me, hw, Me.HDFGroupName & "/" & "Polyline")
			Me.WriteManagedColumns(hw, Me.HDFGroupName & "/" & "Attributes")
		End If
	End Sub
#End Region

#Region " Editing "
	''' <summary>
	''' Indices are handled in ascending order; only additions are acted on, and deletions and
	''' modifications do no work.
	''' </summary>
	Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
		MyBase.OnFeatureChanged(args)
		For Each fid As Integer In args.FeatureIndicesChanged.OrderBy(Function(a) a)
			If args.ChangeType = FeatureChangedType.FeatureAdded Then
				SetupNewRiver(fid)
			ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
			ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
			End If
		Next
	End Sub

	''' <summary>
	''' Names are set before the flag because SetRiverName and SetReachName each set IsDefaultName
	''' to False; setting True last leaves the new row marked as default-named. Both ends start as
	''' External with an empty name.
	''' </summary>
	Private Sub SetupNewRiver(rivId As Integer)
		SetRiverName(rivId, GetUniqueColumnStringValue("River", "River"))
		SetReachName(rivId, GetUniqueColumnStringValue("Reach", "Reach"))

		SetIsDefaultName(rivId, True)
		SetUpstreamReachConnection(rivId, "External", "")
		SetDownstreamReachConnection(rivId, "External", "")
	End Sub

#End Region

#Region " Stream to disk "

	''' <summary>
	''' Writes the feature count, then for each feature the polyline, six strings and two Singles;
	''' the shared Stream reader consumes them in exactly this order, so a change here must be
	''' mirrored there.
	''' </summary>
	Public Sub Stream(bw As BinaryWriter)
		bw.Write(Me.[FeatureCount])
		For i As Integer = 0 To Me.[FeatureCount] - 1

			GetPolyline(i).Stream(bw)

			Utility.Systems.Pipe.WriteString(bw, GetRiverName(i))
			Utility.Systems.Pipe.WriteString(bw, GetReachName(i))

			Utility.Systems.Pipe.WriteString(bw, GetUpstreamType(i))
			Utility.Systems.Pipe.WriteString(bw, GetUpstreamName(i))

			Utility.Systems.Pipe.WriteString(bw, GetDownstreamType(i))
			Utility.Systems.Pipe.WriteString(bw, GetDownstreamName(i))

			bw.Write(GetUpstreamXSDistance(i))
			bw.Write(GetDownstreamXSDistance(i))
		Next
	End Sub

	''' <summary>
	''' Rebuilds a layer from the format written by the instance Stream. Rows are addressed by i,
	''' which relies on AddFeature placing the i-th feature at row i of the freshly emptied table.
	''' </summary>
	Public Shared Function Stream(br As BinaryReader, geom As RasMapperLib.RASGeometry) As RASRiver
		Dim layer As New RASRiver(geom)
		layer.InitializeEmptyFeatureTable()
		layer.SuppressTableReload(True)
		layer.SuppressFeatureChanged(True)
		Dim n As Integer = br.ReadInt32()
		For i As Integer = 0 To n - 1
			Dim P As Polyline = RasMapperLib.Polyline.Stream(br)

			layer.AddFeature(P)
			layer.SetRiverName(i, Utility.Systems.Pipe.ReadString(br))
			layer.SetReachName(i, Utility.Systems.Pipe.ReadString(br))

			layer.SetUpstreamType(i, Utility.Systems.Pipe.ReadString(br))
			layer.SetUpstreamName(i, Utility.Systems.Pipe.ReadString(br))

			layer.SetDownstreamType(i, Utility.Systems.Pipe.ReadString(br))
			layer.SetDownstreamName(i, Utility.Systems.Pipe.ReadString(br))

			' The distances pass back through the setters, so they are rounded to
			' SharedData.HorizontalDecimalPlaces again.
			layer.SetUpstreamXSDistance(i, br.ReadSingle())
			layer.SetDownstreamXSDistance(i, br.ReadSingle())
		Next
		Return layer
	End Function

#End Region

	''' <summary>
	''' Feature names join river and reach, for example river "Main" and reach "Upper" give "Main -
	''' Upper".
	''' </summary>
	Public Overrides Function GetFeatureName(fid As Integer) As String
		Return GetRivReachName(fid)
	End Function
	Public Function GetRivReachName(rivId As Integer) As String
		Return GetRiverName(rivId) & " - " & GetReachName(rivId)
	End Function
	''' <summary>
	''' Distinct river names in order of first appearance; a river with several reaches is listed
	''' once.
	''' </summary>
	Public Function GetAllRiverNames() As List(Of String)
		Dim rivNames As New List(Of String)
		For i As Integer = 0 To Me.FeatureCount - 1
			Dim rivName As String = GetRiverName(i)
			If rivNames.Contains(rivName) = False Then rivNames.Add(rivName)
		Next
		Return rivNames
	End Function

#Region " Get/Set Columns "
	''' <summary>
	''' An empty string is passed as the default, and the name and type getters below use the same
	''' default.
	''' </summary>
	Public Function GetRiverName(fid As Integer) As String
		Return FeatureTable.GetString(fid, "River", "")
	End Function
	''' <summary>
	''' Any explicit name change marks the row as no longer default-named.
	''' </summary>
	Public Sub SetRiverName(fid As Integer, rivName As String)
		FeatureRow(fid).Item("River") = rivName
		SetIsDefaultName(fid, False)
	End Sub
	Public Function GetReachName(fid As Integer) As String
		Return FeatureTable.GetString(fid, "Reach", "")
	End Function
	Public Sub SetReachName(fid As Integer, rchName As String)
		FeatureRow(fid).Item("Reach") = rchName
		SetIsDefaultName(fid, False)
	End Sub

	Public Function GetUpstreamName(fid As Integer) As String
		Return FeatureTable.GetString(fid, sUSName, "")
	End Function
	Public Sub SetUpstreamName(fid As Integer, name As String)
		FeatureRow(fid).Item(sUSName) = name
	End Sub

	Public Function GetDownstreamName(fid As Integer) As String
		Return FeatureTable.GetString(fid, sDSName, "")
	End Function
	Public Sub SetDownstreamName(fid As Integer, name As String)
		FeatureRow(fid).Item(sDSName) = name
	End Sub

	Public Function GetUpstreamType(fid As Integer) As String
		Return FeatureTable.GetString(fid, sUSType, "")
	End Function
	Public Sub SetUpstreamType(fid As Integer, type As String)
		FeatureRow(fid).Item(sUSType) = type
	End Sub

	Public Function GetDownstreamType(fid As Integer) As String
		Return FeatureTable.GetString(fid, sDSType, "")
	End Function
	Public Sub SetDownstreamType(fid As Integer, type As String)
		FeatureRow(fid).Item(sDSType) = type
	End Sub

	''' <summary>
	''' The Is* checks compare the type column to the exact strings written by the connection
	''' setters; a cleared connection with an empty type matches none of them.
	''' </summary>
	Public Function UpstreamIsJunction(fid As Integer) As Boolean
		If GetUpstreamType(fid) = "Junction" Then Return True
		Return False
	End Function
	Public Function DownstreamIsJunction(fid As Integer) As Boolean
		If GetDownstreamType(fid) = "Junction" Then Return True
		Return False
	End Function
	Public Function UpstreamIsStorageArea(fid As Integer) As Boolean
		If GetUpstreamType(fid) = "Storage Area" Then Return True
		Return False
	End Function
	Public Function DownstreamIsStorageArea(fid As Integer) As Boolean
		If GetDownstreamType(fid) = "Storage Area" Then Return True
		Return False
	End Function
	Public Function UpstreamIs2DArea(fid As Integer) As Boolean
		If GetUpstreamType(fid) = "2D Flow Area" Then Return True
		Return False
	End Function
	Public Function DownstreamIs2DArea(fid As Integer) As Boolean
		If GetDownstreamType(fid) = "2D Flow Area" Then Return True
		Return False
	End Function
	Public Function UpstreamIsExternal(fid As Integer) As Boolean
		If GetUpstreamType(fid) = "External" Then Return True
		Return False
	End Function
	Public Function DownstreamIsExternal(fid As Integer) As Boolean
		If GetDownstreamType(fid) = "External" Then Return True
		Return False
	End Function

	Public Function GetIsDefaultName(fid As Integer) As Boolean
		Return FeatureTable.GetBoolean(fid, sIsDefaultName)
	End Function
	Public Sub SetIsDefaultName(fid As Integer, value As Boolean)
		FeatureRow(fid).Item(sIsDefaultName) = value
	End Sub

	''' <summary>
	''' The name is returned only when the type matches, so for an upstream end of type "Storage
	''' Area" named "SA1", GetUpstreamJunction gives "" while GetUpstreamStorageArea gives "SA1".
	''' </summary>
	Public Function GetUpstreamJunction(fid As Integer) As String
		Return GetReachConnection(fid, sUSType, sUSName, "Junction")
	End Function
	Public Sub SetUpstreamJunction(fid As Integer, jxnName As String)
		SetUpstreamReachConnection(fid, "Junction", jxnName)
	End Sub

	Public Function GetDownstreamJunction(fid As Integer) As String
		Return GetReachConnection(fid, sDSType, sDSName, "Junction")
	End Function
	Public Sub SetDownstreamJunction(fid As Integer, jxnName As String)
		SetDownstreamReachConnection(fid, "Junction", jxnName)
	End Sub

	Public Function GetUpstreamStorageArea(fid As Integer) As String
		Return GetReachConnection(fid, sUSType, sUSName, "Storage Area")
	End Function
	Public Sub SetUpstreamStorageArea(fid As Integer, saName As String)
		SetUpstreamReachConnection(fid, "Storage Area", saName)
	End Sub

	Public Function GetDownstreamStorageArea(fid As Integer) As String
		Return GetReachConnection(fid, sDSType, sDSName, "Storage Area")
	End Function
	Public Sub SetDownstreamStorageArea(fid As Integer, saName As String)
		SetDownstreamReachConnection(fid, "Storage Area", saName)
	End Sub

	Public Function GetUpstreamD2FlowArea(fid As Integer) As String
		Return GetReachConnection(fid, sUSType, sUSName, "2D Flow Area")
	End Function
	Public Sub SetUpstreamD2FlowArea(fid As Integer, d2Name As String)
		SetUpstreamReachConnection(fid, "2D Flow Area", d2Name)
	End Sub

	Public Function GetDownstreamD2FlowArea(fid As Integer) As String
		Return GetReachConnection(fid, sDSType, sDSName, "2D Flow Area")
	End Function
	Public Sub SetDownstreamD2FlowArea(fid As Integer, d2Name As String)
		SetDownstreamReachConnection(fid, "2D Flow Area", d2Name)
	End Sub

	''' <summary>
	''' External ends carry an empty name.
	''' </summary>
	Public Sub SetUpstreamExternal(fid As Integer)
		SetUpstreamReachConnection(fid, "External", "")
	End Sub
	Public Sub SetDownstreamExternal(fid As Integer)
		SetDownstreamReachConnection(fid, "External", "")
	End Sub

	''' <summary>
	''' Single.NaN is the default, so callers can tell an unset distance from a zero distance.
	''' </summary>
	Public Function GetUpstreamXSDistance(fid As Integer) As Single
		Return FeatureTable.GetSingle(fid, sUSXSDistance, Single.NaN)
	End Function
	''' <summary>
	''' Math.Round works on the value widened to Double; with 2 decimal places, 123.456 is stored as
	''' 123.46.
	''' </summary>
	Public Sub SetUpstreamXSDistance(fid As Integer, distance As Single)
		FeatureRow(fid).Item(sUSXSDistance) = Math.Round(distance, SharedData.HorizontalDecimalPlaces)
	End Sub

	Public Function GetDownstreamXSDistance(fid As Integer) As Single
		Return FeatureTable.GetSingle(fid, sDSXSDistance, Single.NaN)
	End Function
	Public Sub SetDownstreamXSDistance(fid As Integer, distance As Single)
		FeatureRow(fid).Item(sDSXSDistance) = Math.Round(distance, SharedData.HorizontalDecimalPlaces)
	End Sub

	''' <summary>
	''' The type and name columns are passed in so one routine serves both ends; columns are found
	''' by name with IndexOf on the row's table.
	''' </summary>
	Private Function GetReachConnection(fid As Integer, USDSconnTypeColumn As String, USDSconnNameColumn As String, connTypeExpected As String) As String
		Dim dt As DataTable = FeatureTable()
		Dim dr As DataRow = dt.Rows(fid)
		'Needs to be done this way and the field names accessed directly instead of like: Dim USDSconnType As String = FeatureTable.GetString(fid, sUSType, "") because if you do it like the latter, it takes FOREVER to load a Geometry.
		Dim USDSconnType As String = Utilities.Form.DataRowItemToString(dr, dt.Columns.IndexOf(USDSconnTypeColumn))
		If USDSconnType = connTypeExpected Then
			Return Utilities.Form.DataRowItemToString(dr, dt.Columns.IndexOf(USDSconnNameColumn))
		Else
			Return ""
		End If
	End Function
	Private Sub SetUpstreamReachConnection(fid As Integer, connType As String, connName As String)
		Dim dr As DataRow = FeatureRow(fid)
		dr.Item(sUSType) = connType
		dr.Item(sUSName) = connName
	End Sub
	Private Sub SetDownstreamReachConnection(fid As Integer, connType As String, connName As String)
		Dim dr As DataRow = FeatureRow(fid)
		dr.Item(sDSType) = connType
		dr.Item(sDSName) = connName
	End Sub
	''' <summary>
	''' Clearing leaves both type and name empty, which differs from External, and every Is* check
	''' then returns False.
	''' </summary>
	Public Sub ClearUpstreamConnection(fid As Integer)
		SetUpstreamReachConnection(fid, "", "")
	End Sub
	Public Sub ClearDownstreamConnection(fid As Integer)
		SetDownstreamReachConnection(fid, "", "")
	End Sub
#End Region

	''' <summary>
	''' Returns the first feature whose river and reach both match, or -1 when either name is null
	''' or empty or when nothing matches.
	''' </summary>
	Public Function GetFID(rivName As String, rchName As String) As Integer
		If String.IsNullOrEmpty(rivName) Then Return -1
		If String.IsNullOrEmpty(rchName) Then Return -1
		For i As Integer = 0 To Me.FeatureCount - 1
			If GetRiverName(i) = rivName AndAlso GetReachName(i) = rchName Then Return i
		Next
		Return -1
	End Function
	Public Function ReachRow(river As String, reach As String) As DataRow
		' Quotes are doubled for the DataTable filter syntax, so a reach "O'Brien" becomes
		' 'O''Brien'; a null river or reach is searched as an empty string.
		Dim dr() As DataRow = Me.FeatureTable.Select("River='" & If(river, "").Replace("'", "''") & "' AND Reach='" & If(reach, "").Replace("'", "''") & "'")
		' No match and several rows with the same river/reach pair both yield Nothing.
		If dr.Count = 1 Then Return dr(0)
		Return Nothing
	End Function

	''' <summary>
	''' The named river's reaches are put in upstream-to-downstream order, and their points are
	''' joined in that order into one polyline; Nothing is returned when no river has that name.
	''' </summary>
	Public Function GetCombinedRiverPolyline(rivName As String, Optional rivMap As Mapping.RiverMap = Nothing) As Polyline
		' When no map is supplied, one is built from the geometry, so callers that loop over many
		' rivers can pass one shared map.
		If rivMap Is Nothing Then rivMap = Geometry.CreateRiverMap(False)
		For Each river As Mapping.RiverMap.River In rivMap.Rivers
			If river.Name = rivName Then
				Dim reaches As List(Of Mapping.RiverMap.Reach) = river.GetReachesDownstreamToUpstream()
				reaches.Reverse()

				Dim pts As New PointMs
				For Each rch As Mapping.RiverMap.Reach In reaches
					' Reach IDs from the river map are used directly as feature indices in this
					' layer.
					Dim pl As Polyline = GetPolyline(rch.ID)
					pts.AddRange(pl)
				Next
				Return New Polyline(pts)
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Returns the summed Flow time series in the polygon crossing the given polyline.
	''' </summary>
	''' <param name="pline">Polyline-to-line m-coords with the river and gets the Flow from the cross sections.</param>
	''' <param name="volume_aggregation">Cumulative Volume time series summed across cross sections.</param>
	''' <param name="crossSectionsUsed">List of the cross sections used to sum the flows.</param>
	''' <returns>Summed Flows across all cross sections</returns>
	Public Function GetSummedFlowTimeSeries(pline As Polyline, ByRef volume_aggregation() As Single, Optional ByRef crossSectionsUsed As List(Of Integer) = Nothing) As Single()
		' With no results loaded, the method returns Nothing and leaves volume_aggregation and
		' crossSectionsUsed as they were.
		If Geometry.Results Is Nothing Then
			Return Nothing
		Else
			' Both series have one entry per profile, and each contributing cross section adds
			' into them.
			Dim rv(Geometry.Results.ProfileCount - 1) As Single 'time series to return
			ReDim volume_aggregation(Geometry.Results.ProfileCount - 1)

			' Seconds between profiles, used as the width of each trapezoid in the volume
			' integration.
			Dim mapDT As Single = Geometry.Results.MappingDTSeconds

			Dim xsChecked As New HashSet(Of Integer)
			' Each valid river centerline is tested against pline, and one river may cross it more
			' than once.
			For riv As Integer = 0 To FeatureCount - 1
				Dim pl As Polyline = GetPolyline(riv)
				If RasMapperLib.Polyline.IsValidPolyline(pl) Then
					Dim ips As List(Of PointIntersect) = pl.GetLineIntersectionMulti(pline)
					If ips.IsNullOrEmpty = False Then
						For Each ip As PointIntersect In ips
							Dim pOnRiver As PointOnPolyline = ip.APointOnPolyline
							' Each crossing maps to the nearest cross section on that river; -1
							' means none was found and the crossing is skipped.
							Dim xsIndex As Integer = Geometry.FindNearestCrossSection(riv, pOnRiver)
							' xsChecked makes each cross section count once, even when several
							' crossings resolve to it.
							If xsIndex <> -1 AndAlso xsChecked.Contains(xsIndex) = False Then
								xsChecked.Add(xsIndex)
								Dim flowTS() As Single = Render.FlowRenderer.Read1DTimeSeries(Geometry.Results, xsIndex)
								'Check if the flow is from side of Boundary Condition polygon that is upstream (which is the only way to tell if it is supposed to be in/out of the polygon)
								Dim upStreamSegMPt As SegmentM = pline.Segment(ip.BSegmentIndex)
								' The river segment hit at the crossing; its end point B is what
								' the cross product tests against the crossing segment of pline.
								Dim ptOnRiverSegM As SegmentM = pl.Segment(ip.ASegmentIndex)
								'Get sign of angle between vectors of BC line and cross section
								Dim flow_sign As Single = 0.0
								If Utilities.Vector.CrossProduct(upStreamSegMPt.A, upStreamSegMPt.B, ptOnRiverSegM.B) > 0 Then 'cross product is positive, which means cross section is facing the same direction - flow is pointing out the polygon BC
									flow_sign = 1.0
								Else
									flow_sign = -1.0
								End If
								' Holds the signed flow of the previous profile and starts at 0.
								Dim Dt_Volume As Single = 0
								For j As Integer = 0 To flowTS.Count - 1
									Dim tsFlow As Single = flowTS(j) * flow_sign
									rv(j) += tsFlow
									' Volume starts at the second profile because each step needs
									' the previous flow, so entry 0 gets nothing from this cross
									' section.
									If j > 0 Then
										'Calculate the Volume out of the polygon by integrating the flow over the mapping time step
										Dim flowAvgMin As Single, flowAvgMax As Single
										If Dt_Volume > tsFlow Then
											flowAvgMin = tsFlow
											flowAvgMax = Dt_Volume
										Else
											flowAvgMin = Dt_Volume
											flowAvgMax = tsFlow
										End If
										' min*dt + 0.5*dt*(max-min) equals dt times the mean of
										' the two flows; with flows 10 and 20 and a mapDT of 60 it
										' adds 600 + 300 = 900. Each entry receives only its own
										' step's volume and is not carried forward from earlier
										' entries.
										volume_aggregation(j) += CSng(flowAvgMin * mapDT + 0.5 * mapDT * (flowAvgMax - flowAvgMin))
									End If
									Dt_Volume = tsFlow
								Next
							End If
						Next
					End If
				End If
			Next

			' Set only on the results path, listing the cross sections that contributed.
			crossSectionsUsed = xsChecked.ToList
			Return rv
		End If
	End Function

End Class
