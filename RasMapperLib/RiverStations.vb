' Holds river station marker points for a RAS geometry, each with a user-entered station plus the
' river, reach and distance along reach it is associated with. The geometry computes those
' associations: for all markers after an HDF load, and for each changed marker through
' OnFeatureChanged. HDF storage under Geometry/River Stationing keeps only the points and the
' Station column, so river, reach and distance are rebuilt on load. The binary Stream pair carries
' every column, and its reader and writer must keep the same field order.
Imports System.ComponentModel
Imports System.IO
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Extensions
Imports Utility.Extensions.DataRowExtensions
Imports Utility.Systems

Public Class RiverStations
    Inherits PointFeatureLayer
    Implements IGeometryLayer

    Private Const sStation = "Station"
    Private Const sDistanceAlongRiver = "Distance along Reach"
    Private Const GroupName = "Geometry/River Stationing"

    ''' <summary>
    ''' The owning geometry is set once in the constructor, and its source file also serves as this
    ''' layer's source file.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "River Station Markers"
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return GroupName
        End Get
    End Property

    Public Sub New(geometry As RASGeometry)
        MyBase.New("River Station Markers", geometry.SourceFilename)
        Me.Geometry = geometry
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddAttributeColumn(sStation, GetType(Single))
        AddAttributeColumn("River", GetType(String), , DataColumnViewState.GrayedOut)
        AddAttributeColumn("Reach", GetType(String), , DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDistanceAlongRiver, GetType(Single), , DataColumnViewState.GrayedOut)
    End Sub

    ''' <summary>
    ''' Points are read before the Stations column so that the rows exist to receive values.
    ''' Associations are then recomputed for every marker because they are not stored.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadPointFeatures(Me, hr, "Geometry/River Stationing/Points")
        HDF5Storage.ReadColumns(Me, hr, "Geometry/River Stationing/Stations", sStation)
        Geometry.UpdateRiverStationingAssociations()
    End Sub
    ''' <summary>
    ''' With no markers the whole group is deleted instead of writing empty datasets, so no earlier
    ''' markers remain in the file.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        If Me.FeatureCount = 0 Then
            hw.Delete(HDFGroupName)
            Return
        End If
        hw.CreateGroup(GroupName)
        HDF5Storage.WritePointFeatures(Me, hw, "Geometry/River Stationing/Points")
        HDF5Storage.WriteColumns(Me, hw, "Geometry/River Stationing/Stations", sStation)
    End Sub

    ''' <summary>
    ''' Writes the marker count as Int32, then for each marker its point, user station, river, reach
    ''' and distance along reach. The shared Stream reader below reads the same fields in the same
    ''' order.
    ''' </summary>
    Public Overloads Sub Stream(bw As BinaryWriter)
        bw.Write(FeatureCount)
        For fid = 0 To FeatureCount - 1
            Point(fid).Stream(bw)
            bw.Write(GetUserStation(fid))
            Pipe.WriteString(bw, GetRiver(fid))
            Pipe.WriteString(bw, GetReach(fid))
            bw.Write(GetDistanceAlongReach(fid))
        Next
    End Sub

    Public Shared Overloads Function Stream(br As BinaryReader, geom As RASGeometry) As RiverStations
        Dim stations As New RiverStations(geom)
        ' Starting from an empty table makes each AddFeature take the next index, matching the
        ' loop's fid. Feature-changed events are suppressed while filling so that OnFeatureChanged
        ' does not recompute the associations being read from the stream.
        stations.InitializeEmptyFeatureTable()
        stations.SuppressTableReload(True)
        stations.SuppressFeatureChanged(True)
        Dim stationCount = br.ReadInt32()
        For fid = 0 To stationCount - 1
            Dim stationPoint = RasMapperLib.Point.Stream(br)
            ' The feature must be added before SetRiver and SetUserStation, which write into its
            ' row.
            stations.AddFeature(stationPoint)
            Dim station = br.ReadSingle
            Dim river = Pipe.ReadString(br)
            Dim reach = Pipe.ReadString(br)
            Dim actualStation = br.ReadSingle
            stations.SetRiver(fid, river, reach, actualStation)
            stations.SetUserStation(fid, station)
        Next
        ' Table reload stays suppressed, as for the other streamed layers, so the streamed rows
        ' are not replaced by a reload from the source file.
        stations.SuppressFeatureChanged(False)
        Return stations
    End Function

    Public Sub SetRiver(fid As Integer, riv As String, reach As String, actualStation As Single)
        With FeatureRow(fid)
            .Item("River") = riv
            .Item("Reach") = reach
            .Item(sDistanceAlongRiver) = actualStation
        End With
    End Sub
    Public Function GetRiver(fid As Integer) As String
        ' TryCast gives Nothing when the cell is DBNull or holds something other than a string.
        Return TryCast(FeatureRow(fid).Item("River"), String)
    End Function
    Public Function GetReach(fid As Integer) As String
        Return TryCast(FeatureRow(fid).Item("Reach"), String)
    End Function
    Public Function GetUserStation(fid As Integer) As Single
        ' An empty Station cell reads as NaN.
        Return FeatureTable.GetSingle(fid, sStation, Single.NaN)
    End Function
    Public Sub SetUserStation(fid As Integer, value As Single)
        FeatureRow(fid).Item(sStation) = value
    End Sub

    Public Function GetDistanceAlongReach(fid As Integer) As Single
        ' The stored cell is converted directly, without the NaN default that GetUserStation uses.
        Return CType(FeatureRow(fid).Item(sDistanceAlongRiver), Single)
    End Function

#Region " FeatureChange Events "
    ''' <summary>
    ''' Deletions are passed to the base only. For other changes, each changed index is handed to
    ''' the geometry to update that marker's stationing associations.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureDeleted Then Return
        For Each fid In args.FeatureIndicesChanged
            Me.Geometry.UpdateRiverStationingAssociations(fid)
        Next
    End Sub
#End Region

End Class
