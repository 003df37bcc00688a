''' <summary>
''' Stores triangle features in an HDF5 file. Loading reads the triangle geometry from a dataset
''' under HDFGroup, then reads managed attribute columns from the group's Attributes dataset. Saving
''' writes the geometry, the attributes and a type attribute on the group. Every path is built from
''' HDFGroup, so a subclass overriding it moves geometry and attributes together, and each
''' constructor sets the simple feature type name to TriangleType.
''' </summary>
Public Class TriangleFeatureLayer
    Inherits AffineFeatureLayer

    Public Const TriangleType As String = "Triangle"

    Private _HDFGroup As String = "/Triangles"
    ''' <summary>
    ''' Never changed here, so the layer cannot be exported as a shapefile.
    ''' </summary>
    Private _CanExportAsShapefile As Boolean = False

    Private _SimpleFeatureTypeName As String

    Public Overridable Shadows ReadOnly Property HDFGroup As String
        Get
            Return _HDFGroup
        End Get
    End Property

    ''' <summary>
    ''' Built from HDFGroup each time it is read, so with the defaults it is "/Triangles/Triangles".
    ''' </summary>
    Public Overridable Shadows ReadOnly Property HDFDataset As String
        Get
            Return HDFGroup & "/Triangles"
        End Get
    End Property

    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean
        Get
            Return _CanExportAsShapefile
        End Get
    End Property

    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Public Sub New()
        MyBase.New("Triangle Layer")
        Me.SimpleFeatureTypeName = TriangleType
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name)
        Me.SimpleFeatureTypeName = TriangleType
    End Sub

    Public Sub New(ByVal name As String, filename As String)
        MyBase.New(name, filename)
        Me.SimpleFeatureTypeName = TriangleType
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' A missing file or missing group returns quietly with an empty table and no error
        ' message. Only an exception sets ErrorMessage.
        If Not String.IsNullOrEmpty(SourceFilename) Then

            If Not SourceFileExists() Then
                Exit Sub
            End If

            Try
                Using hd = New H5Assist.VB.H5Reader(SourceFilename)
                    If Not hd.ExistsAsGroup(HDFGroup) Then
                        Exit Sub
                    End If
                    HDF5Storage.ReadTriangleFeatures(Me, hd, HDFDataset)

                    ' Geometry is already loaded at this point, so a file without an attributes
                    ' dataset still yields triangles, just without managed columns.
                    Dim attPath = HDFGroup & "/Attributes"
                    If Not hd.ExistsAsDataset(attPath) Then
                        Exit Sub
                    End If

                    ReadManagedColumns(hd, attPath)

                End Using
            Catch e As Exception
                ErrorMessage = "Could not load layer: " & e.Message
            End Try
        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean

        If Not IsFeatureTableLoaded() Then
            Return False
        End If

        If String.IsNullOrEmpty(SourceFilename) Then
            Return False
        End If

        ' This changes the layer's own source file name, so "mesh" becomes "mesh.hdf" and later
        ' loads use that name.
        If Not Utility.Extensions.StringExtensions.RoughlyEndsWith(SourceFilename, ".hdf") Then
            SourceFilename &= ".hdf"
        End If

        ' An empty layer with no file on disk counts as saved without creating a file. If the file
        ' already exists, the empty set still goes through the write below.
        If FeatureCount() = 0 AndAlso Not SourceFileExists() Then
            Return True
        End If

        Try

            Using hd = New H5Assist.VB.H5Writer(SourceFilename)

                HDF5Storage.WriteTriangleFeatures(Me, hd, HDFDataset)

                Dim attPath = HDFGroup & "/Attributes"
                WriteManagedColumns(hd, attPath)

                ' Tags the group with TriangleType under the XML type attribute name.
                hd.WriteAttribute(HDFGroup, XMLTypeAttr, TriangleType)

            End Using

        Catch e As Exception
            ' Failures are reported through ErrorMessage and a False return rather than by
            ' rethrowing.
            ErrorMessage = "Could not save layer: " & e.Message
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Return MyBase.GetStaticPlotOptions()
    End Function

    ''' <summary>
    ''' This is the default property, so layer(i) returns the triangle with feature id i.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Triangle
        Get
            Return Triangle(index)
        End Get
    End Property

    ''' <summary>
    ''' This overload restricts added features to triangles.
    ''' </summary>
    Public Overloads Function AddFeature(ByVal tri As Triangle) As DataRow
        Return MyBase.AddFeature(tri)
    End Function

    Public Function Triangle(ByVal fid As Integer) As Triangle
        Return CType(Feature(fid), Triangle)
    End Function

    Public Function GetWidth(ByVal fid As Integer) As Double
        Return Triangle(fid).Width
    End Function

    Public Function GetHeight(ByVal fid As Integer) As Double
        Return Triangle(fid).Height
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return {GetType(RasMapperLib.Triangle)}.ToList()
    End Function

    Public Iterator Function Triangles() As IEnumerable(Of Triangle)
        ' Walks feature ids 0 through FeatureCount - 1 and casts each one, so a non-triangle
        ' feature makes CType throw instead of being skipped.
        For ff = 0 To FeatureCount() - 1
            Yield Triangle(ff)
        Next
    End Function

End Class
