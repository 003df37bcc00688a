''' <summary>
''' Holds 2D mesh computation points as multipoint features and tells the geometry's D2FlowArea
''' whenever its mesh inputs change. Adds and other non-point changes trigger a full notification.
''' Point edits pass only the affected points, or the deleted points' coordinates, when sub-feature
''' detail is present; if a changed feature has no such detail, it sends a full notification and
''' stops. On save, points are regrouped per perimeter: for perimeter i, every point inside that
''' perimeter's development TIN goes into stored feature i, so a point covered by two TINs is
''' written twice. Load reads the "/Cell" dataset back.
''' </summary>
Public Class MeshPointLayer
    Inherits MultiPointFeatureLayer : Implements IGeometryLayer

#Region "IGeometryLayer interface"
    Public ReadOnly Property HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return _HDFGroupName
        End Get
    End Property
    Private _HDFGroupName As String = "Geometry/2D Flow Areas"

    Private _SimpleFeatureTypeName As String = "Computation Points"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Private _Geometry As RASGeometry
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

#End Region
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Computation Points"
        End Get
    End Property

    Sub New(geometry As RASGeometry)
        MyBase.New("Computation Points", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            Geometry.D2FlowArea.NotifyMeshInputsChanged()
        ElseIf args.ChangeType = FeatureChangedType.PointsChanged Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Dim mp As MultiPoint = Points(fid)
                'now find out which points changed
                If args.SubFeatureChanged Is Nothing Then
                    Geometry.D2FlowArea.NotifyMeshInputsChanged()
                    Return
                Else
                    If args.SubFeatureChanged.ChangeType = FeatureChangedType.FeatureAdded Then
                        Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeatureIndicesChanged.Select(Function(fffid) mp(fffid)))
                    ElseIf args.SubFeatureChanged.ChangeType = FeatureChangedType.PointsChanged Then
                        Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeatureIndicesChanged.Select(Function(fffid) mp(fffid)))
                    Else
                        Geometry.D2FlowArea.NotifyMeshInputsChanged(args.SubFeatureChanged.FeaturesDeleted.Select(Function(delft) TryCast(delft, Point).PointM))
                    End If
                End If
            Next
        Else
            Geometry.D2FlowArea.NotifyMeshInputsChanged()
        End If
    End Sub

    Public Sub HDFLoadFeatureTable(hr As H5Assist.VB.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        HDF5Storage.ReadMultipointFeatures(Me, hr, HDFGroupName + "/Cell")
    End Sub

    Public Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        hw.CreateGroup(HDFGroupName)
        Dim sw As Stopwatch = Stopwatch.StartNew

        Dim cells As New MultiPointFeatureLayer("")

        Dim mperim As MeshPerimeterLayer = Me.Geometry.MeshPerimeters

        For i As Integer = 0 To mperim.FeatureCount - 1
            Dim poly As Polygon = mperim.Polygon(i)
            Dim tin As DevelopmentTin = mperim.GetDevelopmentTin(i)
            Dim cellCenters As New PointMs()
            For j As Integer = 0 To FeatureCount() - 1
                Dim mP As MultiPoint = Points(j)
                For k As Integer = 0 To mP.Count - 1
                    Dim pp As PointM = mP.PointM(k)
                    If tin.ContainsPoint(pp) Then
                        cellCenters.Add(pp)
                    End If
                Next
            Next
            cells.AddFeature(New MultiPoint(cellCenters))
        Next
        sw.Stop()
        HDF5Storage.WriteMultiPointFeatures(cells, hw, HDFGroupName + "/Cell")
    End Sub

    Public Function GetMeshEditingPoints() As MultiPoint
        Dim cnt As Integer = FeatureCount()
        If cnt = 0 Then
            Return New MultiPoint(New PointM() {})
        Else
            Return Points(0)
        End If
    End Function

End Class
