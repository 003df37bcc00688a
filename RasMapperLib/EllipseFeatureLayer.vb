' Stores ellipse and circle features in an HDF5 file under a root group (HDFGroup, "/Circles"
' unless overridden), with geometry in a "Circles" subgroup and attribute columns in an
' "Attributes" dataset beside it. LoadFeatureTable reads the geometry through HDF5Storage and then
' the managed columns, and SaveFeatureTableInternal writes both in the same layout and tags the
' root group with the "Circle" type attribute. The accessors cast each feature to Ellipse, and any
' change other than a deletion rebuilds the changed features' axis-aligned modification bounding
' boxes.
Imports H5Assist.VB

Public Class EllipseFeatureLayer
    Inherits AffineFeatureLayer

    Public Overrides Property SimpleFeatureTypeName As String = "Ellipse"
    Public Const CircleType As String = "Circle"

    ''' <summary>
    ''' Gets the root HDF group where the important data (geometry, attributes, etc) is stored in the HDF file.
    ''' </summary>
    Public Overridable ReadOnly Property HDFGroup As String = "/Circles"


    Public Overrides ReadOnly Property CanExportAsShapefile As Boolean = False

    Public Sub New()
        MyBase.New("Ellipse Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists Then
            Try
                Using h5 As New H5Reader(SourceFilename)
                    Dim groupName As String = HDFGroup
                    ' Without the root group, the file holds no layer, so the table stays empty
                    ' and no error is recorded.
                    If Not h5.ExistsAsGroup(groupName) Then
                        Return
                    End If

                    'Group exists that contains our data
                    HDF5Storage.ReadEllipseFeatures(Me, h5, HDFGroup & "/Circles")

                    Dim attrGroupName As String = HDFGroup & "/Attributes"
                    ' Geometry is already read at this point, so a missing attributes dataset
                    ' leaves the features loaded without their managed columns.
                    If Not h5.ExistsAsDataset(attrGroupName) Then
                        Return
                    End If

                    ReadManagedColumns(h5, attrGroupName)
                End Using
            Catch ex As Exception
                ErrorMessage = "Could not load layer: " & ex.Message
            End Try
        End If
    End Sub

    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not IsFeatureTableLoaded() Then Return False
        If String.IsNullOrEmpty(SourceFilename) Then Return False
        ' The extension is appended to SourceFilename itself, so later loads and saves use the new
        ' name; "layer" becomes "layer.hdf".
        If Not SourceFilename.RoughlyEndsWith(".hdf") Then
            SourceFilename &= ".hdf"
        End If

        'If nothing exists and there are no features to add, don't write anything
        If FeatureCount() = 0 AndAlso Not SourceFileExists Then
            ' An empty layer with no file on disk counts as saved, and no file is created.
            Return True
        End If

        Try
            Using h5 As New H5Writer(SourceFilename)
                Dim groupName As String = HDFGroup & "/Circles"
                HDF5Storage.WriteEllipseFeatures(Me, h5, groupName)

                Dim attrGroupName As String = HDFGroup & "/Attributes"
                WriteManagedColumns(h5, attrGroupName)

                ' Tags the root group with "Circle" under XMLTypeAttr, after the geometry and
                ' attributes have been written.
                h5.WriteAttribute(HDFGroup, XMLTypeAttr, CircleType)
            End Using
        Catch ex As Exception
            ErrorMessage = "Could not save layer: " & ex.Message
            ' Any HDF failure returns False and leaves the message in ErrorMessage.
            Return False
        End Try

        Return True
    End Function


#Region "Plot Options"

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Return MyBase.GetStaticPlotOptions()
    End Function

#End Region

    Default Public ReadOnly Property Item(index As Integer) As Ellipse
        Get
            Return Ellipse(index)
        End Get
    End Property

#Region "Circle Collection"

    ''' <summary>
    ''' Evaluation is lazy and each feature is cast as it is yielded, so an empty layer yields
    ''' nothing and a non-Ellipse feature throws only when it is reached.
    ''' </summary>
    Public Iterator Function Circles() As IEnumerable(Of Ellipse)
        For i As Integer = 0 To FeatureCount() - 1
            Yield Ellipse(i)
        Next
    End Function

    Public Overloads Function AddFeature(circ As Ellipse) As DataRow
        Return MyBase.AddFeature(circ)
    End Function

    Public Function Ellipse(fid As Integer) As Ellipse
        Return CType(Feature(fid), Ellipse)
    End Function

#End Region

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return New List(Of Type) From {GetType(Ellipse)}
    End Function

    Private Sub UnusedLoadSaveCompoundCircles()
    End Sub

    ''' <summary>
    ''' Deleted features are skipped; for any other change, each changed fid has its bounding box
    ''' rebuilt around its current center after the base handler has run.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(ByVal args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        'Make axis aligned modification bounding box if feature has changed.
        If args.ChangeType <> FeatureChangedType.FeatureDeleted Then
            For Each fid As Integer In args.FeatureIndicesChanged
                Dim af As Ellipse = Ellipse(fid)
                af.MakeModificationBoundingBox(af.Center)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gets the RadiusX of the circle or the long radius of the ellipse
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function GetRadiusX(fid As Integer) As Double
        ' Ellipse(fid) uses CType, so a feature at fid that is not an Ellipse raises
        ' InvalidCastException here and in GetRadiusY.
        Return Ellipse(fid).RadiusX
    End Function

    ''' <summary>
    ''' Gets the RadiusY of the circle or the short radius of the ellipse
    ''' </summary>
    ''' <param name="fid"></param>
    ''' <returns></returns>
    Public Function GetRadiusY(fid As Integer) As Double
        Return Ellipse(fid).RadiusY
    End Function

End Class
