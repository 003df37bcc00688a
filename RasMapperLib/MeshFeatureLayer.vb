''' <summary>
''' Feature layer of 2D mesh features (MeshFV2D) that adds grayed-out cell, face and facepoint count
''' columns and refills them from each mesh in ResetFeatureAttributes. Mesh(fid) falls back to a
''' null mesh for any feature that is not a MeshFV2D, so the indexer and the attribute refresh
''' always get a mesh object. Shapefile export, point export and feature copying are all turned off.
''' </summary>
Public Class MeshFeatureLayer
    Inherits FeatureLayer

    Private Const sCellCount As String = "Cells"
    Private Const sFaceCount As String = "Faces"
    Private Const sFacePointCount As String = "Facepoints"

    Private _SimpleFeatureTypeName As String = "2D Area"
    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanExportAsPoints As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanFeaturesBeCopied As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property MeshCount As Integer
        Get
            ' Counts every feature in the layer, including any that are not MeshFV2D.
            Return FeatureCount()
        End Get
    End Property

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' Integer columns shown grayed out and filled by ResetFeatureAttributes.
        Me.AddAttributeColumn(sCellCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sFaceCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sFacePointCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim locs = MyBase.GetStaticPlotOptions()
        ' Appends the mesh plot options, whose set depends on the debug mode flag.
        locs.AddRange(MeshFV2D.GetAvailablePlotOptions(SharedData.DebugMode))
        Return locs
    End Function

    Public Function Mesh(fid As Integer) As MeshFV2D
        Dim sloc = TryCast(Feature(fid), MeshFV2D)
        ' A feature that is Nothing or not a MeshFV2D yields MeshFV2D.NullMesh() instead of
        ' Nothing.
        If sloc Is Nothing Then Return MeshFV2D.NullMesh()
        Return sloc
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return (New Type() {GetType(MeshFV2D)}).ToList
    End Function

    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        ' Each count is read through Mesh(fid), so a non-mesh feature gets the null mesh's counts.
        FeatureRow(fid)(sCellCount) = Mesh(fid).CellCount
        FeatureRow(fid)(sFaceCount) = Mesh(fid).FaceCount
        FeatureRow(fid)(sFacePointCount) = Mesh(fid).FacePointCount
    End Sub
    Public Iterator Function Meshes() As IEnumerable(Of MeshFV2D)
        ' Unlike the indexer, this skips features that are not MeshFV2D rather than yielding a
        ' null mesh, so it can yield fewer items than MeshCount.
        For Each mesh As MeshFV2D In Me.FeaturesOfType(Of MeshFV2D)
            Yield mesh
        Next
    End Function

    Default Public Overloads ReadOnly Property Item(index As Integer) As MeshFV2D
        Get
            Return Mesh(index)
        End Get
    End Property

End Class
