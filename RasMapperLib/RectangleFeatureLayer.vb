' Keeps a layer of rectangle features stored in an HDF file. The geometry sits in a dataset under
' one HDF group, and the attribute table sits in an Attributes dataset beside it. LoadFeatureTable
' reads the rectangles first and the managed columns second, and stops quietly when the file, the
' group or the attributes dataset is absent. SaveFeatureTableInternal writes the same pieces back
' in the same order, then tags the group with a type attribute. Typed accessors cast the base
' layer's features to RectangleFeature by feature ID.
Imports RasMapperLib.HDF5Storage
Imports Geospatial.Rasters
Imports Utility.Extensions
Public Class RectangleFeatureLayer
    Inherits AffineFeatureLayer
    Public Const RectangleType As String = "Rectangle"

    Public Overridable ReadOnly Property HDFGroup As String = "/Rectangles"
    ''' <summary>
    ''' Built from HDFGroup on each read, so a subclass that overrides HDFGroup moves the geometry
    ''' dataset with it; by default the path is "/Rectangles/Rectangles".
    ''' </summary>
    Public Overridable ReadOnly Property HDFDataset As String
        Get
            Return HDFGroup & "/Rectangles"
        End Get
    End Property
    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False
    Public Overrides Property SimpleFeatureTypeName As String
    Public Sub New()
        MyBase.New("Rectangle Layer")
        Me.SimpleFeatureTypeName = RectangleType
    End Sub
    Public Sub New(name As String)
        MyBase.New(name)
        Me.SimpleFeatureTypeName = RectangleType
    End Sub
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        Me.SimpleFeatureTypeName = RectangleType
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' With no file to read, the table stays empty and no ErrorMessage is set.
        If String.IsNullOrEmpty(SourceFilename) OrElse Not SourceFileExists Then
            Return
        End If
        Try
            Using hr As New H5Assist.VB.H5Reader(SourceFilename)
                If Not hr.ExistsAsGroup(HDFGroup) Then Exit Sub
                ReadRectangleFeatures(Me, hr, HDFDataset)
                Dim attributesDSPath As String = HDFGroup & "/Attributes"
                If Not hr.ExistsAsDataset(attributesDSPath) Then Exit Sub
                Me.ReadManagedColumns(hr, attributesDSPath)
            End Using

        Catch ex As Exception
            ' Failures are reported through ErrorMessage instead of being thrown to the caller.
            Me.ErrorMessage = "Could not load layer: " & ex.Message
            Exit Sub
        End Try
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not Me.IsFeatureTableLoaded Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        ' Changes SourceFilename itself, so "layer" becomes "layer.hdf" for this save and every
        ' later load and save.
        If Not SourceFilename.RoughlyEndsWith(".hdf") Then SourceFilename &= ".hdf"
        ' An empty layer with no file on disk counts as saved, so no empty HDF file is created.
        If Me.FeatureCount = 0 AndAlso Not SourceFileExists Then Return True
        Try
            Using hw As New H5Assist.VB.H5Writer(SourceFilename)
                WriteRectangleFeatures(Me, hw, HDFDataset)

                Dim attributesDSPath As String = HDFGroup & "/Attributes"
                Me.WriteManagedColumns(hw, attributesDSPath)
                hw.WriteAttribute(HDFGroup, Me.XMLTypeAttr, RectangleType)
            End Using
        Catch ex As Exception
            Me.ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Return MyBase.GetStaticPlotOptions()
    End Function


    Default Public ReadOnly Property Item(index As Integer) As RectangleFeature
        Get
            Return Rectangle(index)
        End Get
    End Property

    Public Overloads Function AddFeature(rect As RectangleFeature) As DataRow
        Return MyBase.AddFeature(rect)
    End Function

    Public Function Rectangle(fid As Integer) As RectangleFeature
        ' DirectCast throws if the stored feature is not a RectangleFeature.
        Return DirectCast(Feature(fid), RectangleFeature)
    End Function

    Public Function GetWidth(fid As Integer) As Double
        Return Rectangle(fid).Width
    End Function

    Public Function GetHeight(fid As Integer) As Double
        Return Rectangle(fid).Height
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return New List(Of Type) From {GetType(RectangleFeature)}
    End Function

    ''' <summary>
    ''' Lazily yields IDs 0 through FeatureCount - 1, so it relies on feature IDs being contiguous
    ''' from zero.
    ''' </summary>
    Public Iterator Function Rectangles() As IEnumerable(Of RectangleFeature)
        For i As Integer = 0 To FeatureCount() - 1
            Yield Me.Rectangle(i)
        Next
    End Function
End Class
