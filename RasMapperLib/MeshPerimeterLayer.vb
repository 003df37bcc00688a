''' <summary>
''' Polygon layer holding the perimeters of 2D flow areas, linked to an RASD2FlowArea that serves as
''' its source layer. The constructor reads the geometry from that flow area, so it must not be
''' Nothing. Saving goes through HDFSaveFeatureTable_503, which writes polygons to "Geometry/2D Flow
''' Areas" without the managed attribute columns. When features are added, each one gets a unique
''' name and is marked as default-named. When points change, the geometry's D2FlowArea is told which
''' feature indices changed. Renaming writes the Name column directly and clears the default-name
''' flag, so a renamed perimeter no longer counts as default-named.
''' </summary>
Public Class MeshPerimeterLayer
    Inherits MeshPolygonLayer : Implements IVirtualFeatureLayer

    Const sPerimeter As String = "Perimeter"

    Private _HDFGroupName As String = "Geometry/2D Flow Areas"
    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

#Region "IGeometryLayer interface"
    Private _SimpleFeatureTypeName As String = "Perimeter"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property
#End Region

#Region "IVirtualFeatureLayer"
    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Perimeters"
        End Get
    End Property

    Private _meshLayer As RASD2FlowArea
    Public ReadOnly Property Layer As FeatureLayer
        Get
            Return Me
        End Get
    End Property
    Public ReadOnly Property SourceLayer As FeatureLayer Implements IVirtualFeatureLayer.SourceLayer
        Get
            Return _meshLayer
        End Get
    End Property
#End Region
    Public Overrides ReadOnly Property FeatureColumnName As String
        Get
            Return sPerimeter
        End Get
    End Property
    Public ReadOnly Property CountAttributeName As String Implements IVirtualFeatureLayer.CountAttributeName
        Get
            Return ""
        End Get
    End Property
    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True

    Sub New(meshLyr As RASD2FlowArea)
        MyBase.New("Perimeters", meshLyr.Geometry)
        _meshLayer = meshLyr
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        AddAttributeColumn(sPerimeter, GetType(Polygon), Nothing, DataColumnViewState.FreeRange)

    End Sub

    Public Overrides Sub HDFSaveFeatureTable(hw As H5Assist.VB.H5Writer)
        HDFSaveFeatureTable_503(hw)
    End Sub

    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            'ensure that this perimeter has a unique name
            For Each fid As Integer In args.FeatureIndicesChanged
                SetupNewPerimeter(fid)
            Next
        ElseIf args.ChangeType = FeatureChangedType.PointsChanged Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(fid)
            Next
        End If
    End Sub

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        MyBase.ResetFeatureAttributes(fid)
    End Sub

    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid).Item("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

    Private Sub SetupNewPerimeter(fid As Integer)
        SetUniqueFeatureName(fid)
        SetIsDefaultName(fid, True)
    End Sub
End Class
