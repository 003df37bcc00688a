' Holds the junction points of a river geometry as a point feature layer, with a name, a
' description and four on/off options per junction, and stores them in an HDF5 group or a binary
' stream. Loading picks between the current layout and an older names-only layout. Saving always
' writes the current layout, or removes the group when the layer is empty. New or edited junctions
' that have no name get a unique one. Using the parent geometry's rivers and cross sections, the
' layer finds the cross section nearest the junction on each connected river, and it groups nearby
' river endpoints into candidate junctions.
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports Geospatial.GDALAssist
Imports Geospatial.Vectors
Imports H5Assist.VB

Public Class RASJunction
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    ''' <summary>
    ''' These keys name the attribute columns created in LoadDefaultAttributeColumns, and the
    ''' getters and setters below use them to read and write table cells, so renaming one breaks
    ''' both ends and any stored files keyed on it.
    ''' </summary>
    Public Const _
        sDescription As String = "Description", _
        sMomentum As String = "Use Momentum", _
        sAddWeight As String = "Add Weight", _
        sAddFriction As String = "Add Friction", _
        sUnsteadyEnergy As String = "Unsteady Energy"

    ''' <summary>
    ''' A candidate junction built by ComputePotentialJunctions, holding indices into
    ''' Geometry.River. A river with both ends in one group appears in both lists, which HasRiver
    ''' treats as a single match.
    ''' </summary>
    Private Class JunctionShell
        Public UpstreamRivers As List(Of Integer)
        Public DownstreamRivers As List(Of Integer)
        Public Centroid As PointM
        Public Sub New()
            UpstreamRivers = New List(Of Integer)
            DownstreamRivers = New List(Of Integer)
        End Sub

        Public Function HasRiver(rivID As Integer) As Boolean
            Return UpstreamRivers.Contains(rivID) OrElse DownstreamRivers.Contains(rivID)
        End Function
    End Class

    ''' <summary>
    ''' Current files keep data under Points and Attributes below this group. Older files use Point
    ''' and Names instead.
    ''' </summary>
    Private Const HDFGroupName As String = "Geometry/Junctions"

    Private _Geometry As RASGeometry
    Private _ForwardEditRequestsToParent As Boolean = True
    Public ReadOnly Property Geometry() As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get

    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Junction"

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Junctions"
        End Get
    End Property

    Private ReadOnly Property IGeometryLayer_HDFGroupName() As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    ''' <summary>
    ''' Only this constructor sets Geometry. After the parameterless one, Geometry stays Nothing, so
    ''' ComputePotentialJunctions, XSsAroundJunction and EnsureValidJunctionName cannot be used.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Junctions", geometry.SourceFilename)
        _Geometry = geometry

    End Sub

    Public Sub New()
        MyBase.New("Junctions")

    End Sub

    ''' <summary>
    ''' Name is shown grayed out and the other columns can be edited freely. The Momentum column
    ''' passes a shorter second name than its key, so the table key is "Use Momentum" while the
    ''' second argument is "Momentum".
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.GrayedOut, False)
        AddManagedAttributeColumn(sDescription, sDescription, GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sMomentum, "Momentum", GetType(Boolean), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sAddWeight, sAddWeight, GetType(Boolean), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sAddFriction, sAddFriction, GetType(Boolean), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sUnsteadyEnergy, sUnsteadyEnergy, GetType(Boolean), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    ''' <summary>
    ''' If the Attributes dataset is present, the file uses the current layout, with points under
    ''' "/Points" and every managed column. If it is absent, the file uses the older layout, with
    ''' points under "/Point" and only names. If the group itself is missing, nothing is loaded.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Reader)
        If hr.ExistsAsGroup(HDFGroupName) Then
            Const attsDS = HDFGroupName & "/Attributes"
            If hr.ExistsAsDataset(attsDS) Then
                HDF5Storage.ReadPointFeatures(Me, hr, HDFGroupName & "/Points")
                ReadManagedColumns(hr, attsDS)
            Else
                HDF5Storage.ReadPointFeatures(Me, hr, HDFGroupName & "/Point")
                HDFLoadFeatureTable_504(hr)
            End If
        End If
    End Sub

    Private Sub IGeometryLayer_HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDFLoadFeatureTable(hr)
    End Sub

    ''' <summary>
    ''' Deleting the group when the table is empty keeps stale junctions from staying in the file.
    ''' Any file loaded in the older layout is rewritten in the current layout on save.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Writer)
        If FeatureTable().Rows.Count = 0 Then
            hw.Delete(HDFGroupName)
        Else
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePointFeatures(Me, hw, HDFGroupName & "/Points")
            WriteManagedColumns(hw, HDFGroupName & "/Attributes")
        End If
    End Sub

    Private Sub IGeometryLayer_HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        HDFSaveFeatureTable(hw)
    End Sub

    ''' <summary>
    ''' Reads data from pre 5.0.4 versions of RASMapper
    ''' </summary>
    Private Sub HDFLoadFeatureTable_504(hr As H5Reader)
        ' Only the Name column exists in this layout, so the description and the four flags keep
        ' their column defaults.
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName & "/Names", "Name", Nothing)
    End Sub
    ''' <summary>
    ''' The format is an Int32 count, then for each feature its point followed by its name. The
    ''' shared Stream below reads the same order back, so both methods must change together.
    ''' </summary>
    Public Sub Stream(bw As BinaryWriter)
        bw.Write(FeatureCount())
        For i = 0 To FeatureCount() - 1
            Point(i).Stream(bw)
            Utility.Systems.Pipe.WriteString(bw, GetFeatureName(i))
        Next
    End Sub

    Public Shared Function Stream(br As BinaryReader, geom As RASGeometry) As RASJunction
        Dim jxn As New RASJunction(geom)
        ' Reload and feature-changed suppression are switched on before any feature is added and
        ' are not switched off here, so the returned layer still has them on.
        jxn.InitializeEmptyFeatureTable()
        jxn.SuppressTableReload(True)
        jxn.SuppressFeatureChanged(True)

        Dim fCount = br.ReadInt32()
        For fid = 0 To fCount - 1
            Dim p = RasMapperLib.Point.Stream(br)
            jxn.AddFeature(p)
            ' fid is used as the row index, which relies on the table starting empty from
            ' InitializeEmptyFeatureTable.
            jxn.SetFeatureName(fid, Utility.Systems.Pipe.ReadString(br))
        Next
        Return jxn
    End Function

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        ' Only added features and features entering an edit are checked. The base handler runs
        ' first, and named features keep their names.
        If args.ChangeType = FeatureChangedType.FeatureAdded OrElse args.ChangeType = FeatureChangedType.StartEdit Then
            'Give every new or edited junction without a name a unique name.
            For Each fid In args.FeatureIndicesChanged
                If String.IsNullOrEmpty(GetFeatureName(fid)) Then
                    SetFeatureName(fid, GetUniqueFeatureName())
                End If
            Next
        End If
    End Sub

    Private Sub ReevaluateConnections(jxnIdx As Integer)
        Dim min As Double = 100

        Dim pt = Point(jxnIdx).PointM
        Dim rivLyr = Geometry.River
        For j = 0 To rivLyr.FeatureCount - 1
            Dim pl = rivLyr.GetPolyline(j)
            If pl Is Nothing OrElse pl.Count < 2 Then
                Continue For
            End If
            Dim pt0 = pl.FirstPointM
            Dim pt1 = pl.LastPointM
            Dim d0 = pt0.DistanceTo(pt)
            Dim d1 = pt1.DistanceTo(pt)
            If d0 < d1 AndAlso d0 < min Then
                'lower reach downstream connection
            ElseIf d1 < d0 Then
                'upstream connection
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each river with at least two points adds two entries to a neighborhood index built with the
    ''' 100 held in min: its first point, flagged True, and its last point, flagged False. Each
    ''' neighborhood the index forms becomes one shell. A first point puts its river in
    ''' DownstreamRivers and a last point puts it in UpstreamRivers. The centroid is the mean of the
    ''' endpoints; for example, endpoints at (0,0), (10,0) and (5,15) give (5,5). With no rivers,
    ''' the result is an empty list.
    ''' </summary>
    Private Function ComputePotentialJunctions() As List(Of JunctionShell)
        Dim min As Double = 100
        Dim jxns As New List(Of JunctionShell)

        Dim rivLyr = Geometry.River
        If rivLyr.FeatureCount = 0 Then
            Return jxns
        End If
        Dim idx = New Geospatial.DataStructures.NeighborhoodSpatialIndex(Of Tuple(Of Integer, Boolean))(min)
        For j = 0 To rivLyr.FeatureCount - 1
            Dim pl = rivLyr.GetPolyline(j)
            If pl Is Nothing OrElse pl.Count < 2 Then
                Continue For
            End If
            Dim first = pl.FirstPointM
            Dim last = pl.LastPointM
            idx.Add(New Geospatial.Vectors.Point(first.X, first.Y), New Tuple(Of Integer, Boolean)(j, True))
            idx.Add(New Geospatial.Vectors.Point(last.X, last.Y), New Tuple(Of Integer, Boolean)(j, False))
        Next

        For Each hood In idx.Neighborhoods
            Dim js As New JunctionShell
            Dim x As Double = 0.0
            Dim y As Double = 0.0
            For Each pt In hood.Items
                x += pt.Item1.X
                y += pt.Item1.Y
                If pt.Item2.Item2 = True Then
                    js.DownstreamRivers.Add(pt.Item2.Item1)
                Else
                    js.UpstreamRivers.Add(pt.Item2.Item1)
                End If
            Next
            Dim cnt = hood.Items.Count
            js.Centroid = New PointM(x / cnt, y / cnt)
            jxns.Add(js)
        Next
        Return jxns
    End Function

    ''' <summary>
    ''' For every river naming this junction as its upstream end, the method takes the river's first
    ''' cross-section crossing and the river points before it, in reversed order, and records the
    ''' entry with False. For every river naming it as its downstream end, it takes the last
    ''' crossing and the points after it, and records the entry with True. A river whose two ends
    ''' both name this junction adds two entries. An unnamed junction returns an empty list.
    ''' </summary>
    Public Function XSsAroundJunction(junctionID As Integer) As List(Of XStoJunction)
        Dim xsRiverList As New List(Of XStoJunction)

        Dim junctionName = GetFeatureName(junctionID)
        If String.IsNullOrEmpty(junctionName) Then Return xsRiverList
        Dim junctionPt = Points()(junctionID).PointM
        Dim geom = Geometry
        Dim riverLyr = geom.River
        Dim xsLyr = geom.XS

        Dim pts As New PointMs

        For i = 0 To riverLyr.FeatureCount - 1

            ' Rivers are matched to the junction by name, not by distance.
            If riverLyr.GetUpstreamJunction(i) = junctionName Then
                Dim pois = geom.RiverXSIntersections(i)
                If pois.Count > 0 Then
                    Dim firstPoi = pois.First
                    Dim xsID = firstPoi.BPolylineIndex
                    Dim xs = xsLyr.GetPolyline(xsID)
                    Dim riv = riverLyr.GetPolyline(i)
                    riv.PointsBeforePoP(firstPoi.APointOnPolyline, pts)
                    pts.Reverse()
                    xsRiverList.Add(New XStoJunction(i, firstPoi, xsID, xs, False, pts, junctionPt))
                End If

            End If

            If riverLyr.GetDownstreamJunction(i) = junctionName Then
                Dim pois = geom.RiverXSIntersections(i)
                If pois.Count > 0 Then
                    'xss on the river before the junction are what need to be included in the vicinity to the junction
                    Dim lastPoi = pois.Last
                    Dim xsID = lastPoi.BPolylineIndex
                    Dim xs = xsLyr.GetPolyline(xsID)
                    Dim riv = riverLyr.GetPolyline(i)
                    riv.PointsAfterPoP(lastPoi.APointOnPolyline, pts)
                    xsRiverList.Add(New XStoJunction(i, lastPoi, xsID, xs, True, pts, junctionPt))
                End If
            End If
        Next
        If xsRiverList.Count > 0 Then
            ' sort xs in clockwise order
            xsRiverList.Sort(AddressOf XStoJunction.CompareBearing)
        End If
        Return xsRiverList
    End Function

    ''' <summary>
    '''Assures the provided junction is has a name.
    ''' </summary>
    Public Function EnsureValidJunctionName(jxnName As String) As String
        Dim newJxnName = jxnName
        'first ensure the string is 16 characters long.
        If (jxnName.Length > 16) Then newJxnName = Trim(newJxnName.Substring(0, 16))

        'Then ensure the name is unique
        Dim jxnLayer = Geometry.Junctions
        If jxnLayer.ContainsFeatureName(newJxnName) Then
            newJxnName = jxnLayer.GetUniqueFeatureName()
        End If
        Return newJxnName

    End Function

    ''' <summary>
    ''' Copies the name, the description and the four flags, but not the point location. The private
    ''' setters can be called because otherLayer is the same class.
    ''' </summary>
    Public Sub TransferJunctionTo(otherLayer As RASJunction, curFID As Integer, otherFID As Integer)
        otherLayer.SetFeatureName(otherFID, GetFeatureName(curFID))
        otherLayer.SetDescription(otherFID, GetDescription(curFID))
        otherLayer.SetMomentum(otherFID, GetMomentum(curFID))
        otherLayer.SetAddWeight(otherFID, GetAddWeight(curFID))
        otherLayer.SetAddFriction(otherFID, GetAddFriction(curFID))
        otherLayer.SetUnsteadyEnergy(otherFID, GetUnsteadyEnergy(curFID))
    End Sub

    ''' <summary>
    ''' The xsid parameters here and below are row indices into this layer's feature table. A
    ''' missing description reads as an empty string.
    ''' </summary>
    Public Function GetDescription(xsid As Integer) As String
        Return FeatureTable().GetString(xsid, sDescription, "")
    End Function

    Private Sub SetDescription(xsid As Integer, sta As String)
        FeatureRow(xsid).Item(sDescription) = sta
    End Sub

    Public Function GetMomentum(xsid As Integer) As Boolean
        Return FeatureTable().GetBoolean(xsid, sMomentum)
    End Function

    Private Sub SetMomentum(xsid As Integer, m As Boolean)
        FeatureRow(xsid).Item(sMomentum) = m
    End Sub

    Public Function GetAddWeight(xsid As Integer) As Boolean
        Return FeatureTable().GetBoolean(xsid, sAddWeight)
    End Function

    Private Sub SetAddWeight(xsid As Integer, m As Boolean)
        FeatureRow(xsid).Item(sAddWeight) = m
    End Sub

    Public Function GetAddFriction(xsid As Integer) As Boolean
        Return FeatureTable().GetBoolean(xsid, sAddFriction)
    End Function

    Private Sub SetAddFriction(xsid As Integer, m As Boolean)
        FeatureRow(xsid).Item(sAddFriction) = m
    End Sub

    Public Function GetUnsteadyEnergy(xsid As Integer) As Boolean
        Return FeatureTable().GetBoolean(xsid, sUnsteadyEnergy)
    End Function

    Private Sub SetUnsteadyEnergy(xsid As Integer, m As Boolean)
        FeatureRow(xsid).Item(sUnsteadyEnergy) = m
    End Sub

End Class
