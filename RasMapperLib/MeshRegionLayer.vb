' Holds the mesh refinement-region polygons and supplies the column names that breakline-style
' spacing enforcement reads. The table name and the on-disk name are kept separately for each
' setting. The layer is stored under a fixed HDF group, which Migrate copies whole from a reader
' file to a writer file. Feature change events drive mesh invalidation: each added, reshaped or
' deleted polygon is passed to the attached geometry's 2D flow area. Newly added regions are first
' given a unique default name and the one-cell protection radius flag, and an explicit rename
' clears the default-name flag.
Imports Geospatial.VectorFeatures
Imports Geospatial.GDALAssist.Vector
Imports H5Assist.VB

Public Class MeshRegionLayer
    Inherits MeshPolygonLayer
    Implements IEnforceBreaklineLayer

    ''' <summary>
    ''' Attribute column names shared by the breakline-enforcement properties below.
    ''' </summary>
    Public Const sPerimeterSpacing As String = "Perimeter Spacing"
    Public Const sNearRepeats As String = "Near Repeats"
    Public Const sFarSpacing As String = "Far Spacing"

    Public Const DefaultHDFGroupName As String = "Geometry/2D Flow Area Refinement Regions"

    Private _HDFGroupName As String = DefaultHDFGroupName
    Public Overrides ReadOnly Property HDFGroupName As String
        Get
            Return _HDFGroupName
        End Get
    End Property

    Private _ForwardEditRequestsToParent As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent() As Boolean
        Get
            Return _ForwardEditRequestsToParent
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String = "Region"

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Refinement Regions"
        End Get
    End Property

    Private _NearSpacingColumnName As String = sPerimeterSpacing
    Public ReadOnly Property NearSpacingColumnName As String Implements IEnforceBreaklineLayer.NearSpacingColumnName
        Get
            Return _NearSpacingColumnName
        End Get
    End Property

    Private _NearSpacingDiskName As String = sPerimeterSpacing
    Public ReadOnly Property NearSpacingDiskName As String Implements IEnforceBreaklineLayer.NearSpacingDiskName
        Get
            Return _NearSpacingDiskName
        End Get
    End Property

    Private _FarSpacingColumnName As String = sFarSpacing
    Public ReadOnly Property FarSpacingColumnName As String Implements IEnforceBreaklineLayer.FarSpacingColumnName
        Get
            Return _FarSpacingColumnName
        End Get
    End Property

    Private _FarSpacingDiskName As String = sFarSpacing
    Public ReadOnly Property FarSpacingDiskName As String Implements IEnforceBreaklineLayer.FarSpacingDiskName
        Get
            Return _FarSpacingDiskName
        End Get
    End Property

    Private _NearRepeatsColumnName As String = sNearRepeats
    Public ReadOnly Property NearRepeatsColumnName As String Implements IEnforceBreaklineLayer.NearRepeatsColumnName
        Get
            Return _NearRepeatsColumnName
        End Get
    End Property

    ''' <summary>
    ''' Only the near-repeats pair uses a disk name that differs from its table column name, so
    ''' reads and writes of that setting must use the matching property.
    ''' </summary>
    Private _NearRepeatsDiskName As String = "Near Spacing Repeats"
    Public ReadOnly Property NearRepeatsDiskName As String Implements IEnforceBreaklineLayer.NearRepeatsDiskName
        Get
            Return _NearRepeatsDiskName
        End Get
    End Property

    Public Overrides Property FeaturesRequireUniqueNames As Boolean = True

    Public Sub New(geometry As RASGeometry)
        MyBase.New("Refinement Regions", geometry)
    End Sub

    ''' <summary>
    ''' Works on a copy of the given table, so later edits to the layer do not change the caller's
    ''' DataTable.
    ''' </summary>
    Public Sub New(overrideDT As DataTable)
        MyBase.New("Refinement Regions")
        OverrideFeatureTable(overrideDT.Copy)
    End Sub

    ''' <summary>
    ''' Builds the new layer from this layer's table, then overwrites each editable feature at the
    ''' same index with its saved form; features that are not IEditableFeature are not set
    ''' explicitly.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim newLayer As New MeshRegionLayer(Me.FeatureTable)

        For i = 0 To FeatureCount() - 1
            Dim feat = Feature(i)
            If TypeOf feat Is IEditableFeature Then
                newLayer.SetFeature(i, DirectCast(feat, IEditableFeature)?.Save())
            End If
        Next
        Return newLayer
    End Function

    ''' <summary>
    ''' Does nothing when the reader has no region group. Otherwise any existing group in the writer
    ''' is deleted first, so the copy replaces it instead of colliding with it.
    ''' </summary>
    Public Shared Sub Migrate(h5r As H5Reader, h5w As H5Writer)
        If h5r.ExistsAsGroup(DefaultHDFGroupName) Then
            If h5w.ExistsAsGroup(DefaultHDFGroupName) Then
                h5w.Delete(DefaultHDFGroupName)
            End If
            h5r.CopyTo(h5w, DefaultHDFGroupName, DefaultHDFGroupName)
        End If
    End Sub

    ''' <summary>
    ''' Base columns are added before the breakline columns.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.InitializeBreaklineColumns()
    End Sub

    ''' <summary>
    ''' The base handler runs first, then the flow-area mesh is told which polygons affect its
    ''' inputs, according to the kind of change.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        If args.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each idx As Integer In args.FeatureIndicesChanged
                ' Naming and flags are set before the notification, so the region already carries
                ' them when the flow area sees it.
                SetupNewRegion(idx)
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(Polygon(idx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.Unknown OrElse args.ChangeType = FeatureChangedType.PointsChanged Then
            For Each idx As Integer In args.FeatureIndicesChanged
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(Polygon(idx))
            Next
        ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
            ' Deleted features come from the event arguments because their indices no longer refer
            ' to rows in the layer; a non-polygon feature reaches NotifyMeshInputsChanged as
            ' Nothing through TryCast.
            For Each f As Feature In args.FeaturesDeleted
                Geometry?.D2FlowArea.NotifyMeshInputsChanged(TryCast(f, Polygon))
            Next
        End If
    End Sub

    Private Sub SetupNewRegion(idx As Integer)
        Me.SetUniqueFeatureName(idx)
        Me.SetIsDefaultName(idx, True)
        Me.SetEnforceOneCellProtectionRadius(idx, True)
    End Sub


    ''' <summary>
    ''' Writes the Name column directly and marks the name as no longer a default one.
    ''' </summary>
    Public Overrides Sub SetFeatureName(fid As Integer, newName As String)
        FeatureRow(fid)("Name") = newName
        SetIsDefaultName(fid, False)
    End Sub

End Class
