''' <summary>
''' Holds elevation control points, each with a Name and a Single Elevation attribute. Points are
''' stored either in a shapefile or in an HDF5 group, with the points under "/Points" and the
''' attributes under "/Attributes", depending on the source file's extension. GetElevation falls
''' back to a point's Z value when the Elevation attribute is NaN and writes that value into the
''' row, so later reads find it in the table. GetDataHash hashes XY coordinates and elevations
''' together. The third constructor stores two delegates as public fields.
''' </summary>
Public Class ElevationControlPointLayer
    Inherits PointFeatureLayer

    Public Const sElevation = "Elevation"
    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean = False
    Public Overrides ReadOnly Property CanRename As Boolean = False
    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean = True
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean = True
    Friend Overrides Property AllowZAndM As Boolean

    Public GetValueAtPoint As Func(Of PointM, Boolean, Single)
    Public GetElevationChangingPointOnAllPerimeters As Func(Of Integer, Dictionary(Of Integer, PointM))


    Public Overridable ReadOnly Property HDFGroup As String

    ''' <summary>
    ''' This layer owns its source file, handles edits itself and may be renamed.
    ''' </summary>
    Public Sub New()
        MyBase.New("Elevation Point Layer")
        Me.AllowZAndM = False

        Me.UsesParentSourceFilename = False
        Me.ForwardEditRequestsToParent = False
        Me._CanRename = True
    End Sub

    Public Sub New(ByVal layerName As String, ByVal fn As String)
        MyBase.New(layerName, fn)
        Me.AllowZAndM = False

        Me.UsesParentSourceFilename = False
        Me.ForwardEditRequestsToParent = False
        Me._CanRename = True
    End Sub

    ''' <summary>
    ''' When useParentSourceFileName is true, the layer uses its parent's file, forwards edits and
    ''' cannot be renamed; when it is false, the reverse holds. hdfPath becomes the group that is
    ''' read and written.
    ''' </summary>
    Public Sub New(ByVal layerName As String, hdfPath As String, useParentSourceFileName As Boolean,
                   getValueAtPoint As Func(Of PointM, Boolean, Single),
                   getElevationChangingPointOnAllPerimeters As Func(Of Integer, Dictionary(Of Integer, PointM)))
        MyBase.New(layerName)
        Me.AllowZAndM = False
        _HDFGroup = hdfPath
        Me.UsesParentSourceFilename = useParentSourceFileName
        Me.ForwardEditRequestsToParent = useParentSourceFileName
        _CanRename = Not useParentSourceFileName
        Me.GetValueAtPoint = getValueAtPoint
        Me.GetElevationChangingPointOnAllPerimeters = getElevationChangingPointOnAllPerimeters
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        AddManagedAttributeColumn("Name", "Name", GetType(String), Nothing, DataColumnViewState.FreeRange, False)
        AddManagedAttributeColumn(sElevation, sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange, False)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        If (Not String.IsNullOrEmpty(Me.SourceFilename) AndAlso Me.SourceFileExists) Then
            Try
                If IO.Path.GetExtension(SourceFilename).ToLowerInvariant = ".shp" Then

                    ShapefileStorage.LoadFeatureTable(SourceFilename, Me)
                Else

                    Using hr As New H5Assist.VB.H5Reader(SourceFilename)
                        ' A missing group leaves the table empty. A missing attributes dataset
                        ' keeps the points already read, but without their attributes.
                        If Not hr.ExistsAsGroup(HDFGroup) Then Return
                        HDF5Storage.ReadPointFeatures(Me, hr, HDFGroup & "/Points")
                        Dim attsPath = HDFGroup & "/Attributes"
                        If Not hr.ExistsAsDataset(attsPath) Then Return
                        Me.ReadManagedColumns(hr, attsPath)
                    End Using
                End If
            Catch ex As Exception
                Throw

            End Try

        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean

        If Not Me.IsFeatureTableLoaded Then
            Return False
        End If

        If String.IsNullOrEmpty(Me.SourceFilename) Then
            Return False
        End If
        ' With no features and no file on disk there is nothing to write or delete, so no file is
        ' created.
        If Me.FeatureCount() = 0 AndAlso Not Me.SourceFileExists Then
            Return True
        End If


        Using frs As New FeatureTableReloadSuppressor(Me)
            Select Case IO.Path.GetExtension(Me.SourceFilename).ToLowerInvariant
                Case ".shp"
                    Return ShapefileStorage.WriteShapefile(Me, Me.SourceFilename, "")
                Case ".h5", ".hdf"
                    Using hw As New H5Assist.VB.H5Writer(Me.SourceFilename)
                        ' An emptied layer deletes its whole HDF group instead of writing empty
                        ' datasets.
                        If Me.FeatureCount = 0 Then
                            hw.Delete(HDFGroup)
                            Return True
                        End If
                        Dim attsPath = HDFGroup & "/Attributes"
                        Me.WriteManagedColumns(hw, attsPath)
                        HDF5Storage.WritePointFeatures(Me, hw, HDFGroup & "/Points")
                    End Using

            End Select
        End Using

        ' Extensions other than .shp, .h5 and .hdf reach here without writing anything, and the
        ' function still reports success.
        Return True
    End Function

    Public Function GetDataHash() As Byte()
        Dim numpoints = FeatureCount()
        If numpoints = 0 Then Return New Byte(0) {}

        Dim h As New Utilities.Hash

        ' X and Y are interleaved: point i fills slots 2i and 2i+1, so 3 points need 6 doubles.
        Dim vals(numpoints * 2 - 1) As Double
        Dim campsZ(numpoints - 1) As Single

        For i = 0 To numpoints - 1
            Dim p = Point(i)
            vals(i * 2) = p.X
            vals(i * 2 + 1) = p.Y
            campsZ(i) = GetElevation(i)
        Next

        h.Add(Of Double)(vals)
        h.Add(Of Single)(campsZ)

        Return h.HashBytes
    End Function

    Public Function GetElevation(fid As Integer) As Single
        ' Example: Elevation NaN and point Z 101.5 stores 101.5 in the row and returns it. If both
        ' are NaN, the function returns NaN and the row is left unchanged.
        Dim elev = FeatureTable.GetSingle(fid, sElevation, Single.NaN)
        If Single.IsNaN(elev) AndAlso Not Single.IsNaN(CSng(Point(fid).Z)) Then
            Call SetElevation(fid, CSng(Point(fid).Z))
            Return FeatureTable.GetSingle(fid, sElevation, Single.NaN)
        Else
            Return elev
        End If
    End Function

    Public Sub SetElevation(fid As Integer, value As Single)
        FeatureRow(fid)(sElevation) = value
    End Sub

End Class
