' Holds a layer of pier shapes, each a Pier made of an optional body, top cap and bottom cap, and
' stores them in an HDF file. LoadFeatureTable reads the features from the dataset under HDFGroup
' and then the managed attribute columns from HDFGroup/Attributes. SaveFeatureTableInternal writes
' the same two pieces back and tags the group with the pier type. The query helpers derive a
' pier's width, body height and cap half-heights from whichever parts exist, reaching each feature
' through Pier. HDFGroup and HDFDataset are overridable, so a subclass that overrides HDFGroup
' moves the read and write paths together.
Imports Utility.Extensions

Public Class PierFeatureLayer : Inherits AffineFeatureLayer

    ''' <summary>
    ''' Set as the simple feature type name by each constructor, and written as the type attribute
    ''' on the HDF group when saving.
    ''' </summary>
    Public Const PierType As String = "Pier"

    ''' <summary>
    ''' Root group for both load and save; the dataset path and the attribute table path are both
    ''' built from it, and a file without it loads as empty.
    ''' </summary>
    Public Overridable ReadOnly Property HDFGroup As String = "/Piers"
    ''' <summary>
    ''' Built from HDFGroup each time it is read, so with the defaults it is
    ''' "/Piers/Piers".
    ''' </summary>
    Public Overridable ReadOnly Property HDFDataset As String
        Get
            Return HDFGroup & "/Piers"
        End Get
    End Property
    ''' <summary>
    ''' Nothing in this class assigns it after initialization, so CanExportAsShapefile reports
    ''' False.
    ''' </summary>
    Private _CanExportAsShapefile As Boolean = False
    Private _SimpleFeatureTypeName As String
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

    ''' <summary>
    ''' Each constructor hands its arguments to the base layer and then sets SimpleFeatureTypeName
    ''' to PierType, so the type name is the same however the layer is built.
    ''' </summary>
    Sub New()
        MyBase.New("Pier Layer")
        SimpleFeatureTypeName = PierType
    End Sub

    Sub New(ByVal name As String)
        MyBase.New(name)
        SimpleFeatureTypeName = PierType
    End Sub

    Sub New(ByVal name As String, ByVal filename As String)
        MyBase.New(name, filename)
        SimpleFeatureTypeName = PierType
    End Sub

    Sub New(ByVal name As String, ByVal useFeatureTable As DataTable)
        MyBase.New(name, useFeatureTable)
        SimpleFeatureTypeName = PierType
    End Sub

    Protected Overrides Sub LoadFeatureTable()
        ' With no source name, or a file that does not exist, nothing is read and the table is
        ' left as the base class has it.
        If Not String.IsNullOrEmpty(SourceFilename) AndAlso SourceFileExists Then
            Try
                Using reader As H5Assist.VB.H5Reader = New H5Assist.VB.H5Reader(SourceFilename)

                    ' A file without the pier group counts as holding no pier data rather than as
                    ' an error.
                    If Not reader.ExistsAsGroup(HDFGroup) Then
                        Exit Sub
                    End If

                    HDF5Storage.ReadPierFeatures(Me, reader, HDFDataset)

                    Dim attrHDFPath As String = HDFGroup & "/Attributes"
                    ' When the attribute dataset is absent, the features just read are kept
                    ' without any managed column data.
                    If Not reader.ExistsAsDataset(attrHDFPath) Then
                        Exit Sub
                    End If

                    Me.ReadManagedColumns(reader, attrHDFPath)


                End Using
            Catch ex As Exception
                ' Failures are recorded in ErrorMessage instead of being rethrown, so callers must
                ' check it to learn that the load failed.
                Me.ErrorMessage = "Could not load layer: " & ex.Message
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns False when nothing is loaded, when no filename is set, or when writing throws.
    ''' Returns True after a successful write, or when the write is skipped for an empty layer that
    ''' has no file.
    ''' </summary>
    Protected Overrides Function SaveFeatureTableInternal() As Boolean
        If Not Me.IsFeatureTableLoaded Then
            Return False ' There is nothing to save.
        End If
        If String.IsNullOrEmpty(Me.SourceFilename) Then
            Return False
        End If

        ' The name is changed in SourceFilename itself, so later loads and saves use the name with
        ' the extension added.
        If Not Me.SourceFilename.RoughlyEndsWith(".hdf") Then
            Me.SourceFilename &= ".hdf"
        End If

        If Me.FeatureCount() = 0 AndAlso Not Me.SourceFileExists Then
            'Don't create a file if there are no features to add and
            'the file did not exist on load.
            Return True
        End If

        Try
            Using writer As New H5Assist.VB.H5Writer(Me.SourceFilename)

                ' Writes the features first, then the managed attribute columns, then the type
                ' attribute on the group, all through one writer on the same file.
                HDF5Storage.WritePierFeatures(Me, writer, HDFDataset)

                Dim attrHDFPath As String = HDFGroup & "/Attributes"
                Me.WriteManagedColumns(writer, attrHDFPath)
                writer.WriteAttribute(HDFGroup, XMLTypeAttr, PierType)
            End Using
        Catch ex As Exception
            Me.ErrorMessage = "Could not save layer: " & ex.Message
            Return False
        End Try
        Return True

    End Function


    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        'No static plot options (for now).
        'Basically we need a way to write multiple "UseCustomPen"
        'values, but there currently is no mechanism for doing this
        Return MyBase.GetStaticPlotOptions()
    End Function

    ''' <summary>
    ''' Default property, so layer(i) returns the same Pier as Pier(i).
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Pier
        Get
            Return Me.Pier(index)
        End Get
    End Property


    ''' <summary>
    ''' The width comes from the first part present, checked in this order: body, then top cap, then
    ''' bottom cap. An ellipse cap gives twice RadiusX, so RadiusX 1.5 gives 3. A triangle cap gives
    ''' its Width. A pier with no parts gives 0, and any other cap type throws.
    ''' </summary>
    Public Function GetWidth(fid As Integer) As Double
        If Pier(fid).Body IsNot Nothing Then
            Return Pier(fid).Body.Width
        ElseIf Me.Pier(fid).TopCap IsNot Nothing Then
            If TypeOf Me.Pier(fid).TopCap Is Ellipse Then
                Return CType(Me.Pier(fid).TopCap, Ellipse).RadiusX * 2
            ElseIf TypeOf Me.Pier(fid).TopCap Is Triangle Then
                Return CType(Me.Pier(fid).TopCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported type for top cap")
            End If
        ElseIf Me.Pier(fid).BottomCap IsNot Nothing Then
            If TypeOf Me.Pier(fid).BottomCap Is Ellipse Then
                Return CType(Me.Pier(fid).BottomCap, Ellipse).RadiusX * 2
            ElseIf TypeOf Me.Pier(fid).BottomCap Is Triangle Then
                Return CType(Me.Pier(fid).BottomCap, Triangle).Width
            Else
                Throw New NotImplementedException("Unsupported type for bottom cap")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Only the body counts, so a pier with caps and no body reports a body height of 0.
    ''' </summary>
    Public Function GetBodyHeight(fid As Integer) As Double
        If Pier(fid).Body IsNot Nothing Then
            Return Pier(fid).Body.Height

        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the runtime type of the cap so callers can branch on Ellipse or Triangle; returns
    ''' Nothing when there is no top cap.
    ''' </summary>
    Public Function GetTopCapType(fid As Integer) As Type
        If Pier(fid).TopCap IsNot Nothing Then
            Return Pier(fid).TopCap.GetType
        Else
            Return Nothing
        End If
    End Function

    Public Function GetBotCapType(fid As Integer) As Type
        If Pier(fid).BottomCap IsNot Nothing Then
            Return Pier(fid).BottomCap.GetType
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gives a half-height for either cap shape. An ellipse returns RadiusY directly, and a
    ''' triangle returns Height / 2, so a triangle of height 4 gives 2. A missing cap gives 0.
    ''' </summary>
    Public Function GetTopCapRadiusY(fid As Integer) As Double
        If Pier(fid).TopCap IsNot Nothing Then
            If TypeOf Me.Pier(fid).TopCap Is Ellipse Then
                Return CType(Me.Pier(fid).TopCap, Ellipse).RadiusY
            ElseIf TypeOf Me.Pier(fid).TopCap Is Triangle Then
                Return CType(Me.Pier(fid).TopCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported type for top cap")
            End If
        Else
            Return 0
        End If
    End Function

    Public Function GetBottomCapRadiusY(fid As Integer) As Double
        If Pier(fid).BottomCap IsNot Nothing Then
            If TypeOf Me.Pier(fid).BottomCap Is Ellipse Then
                Return CType(Me.Pier(fid).BottomCap, Ellipse).RadiusY
            ElseIf TypeOf Me.Pier(fid).BottomCap Is Triangle Then
                Return CType(Me.Pier(fid).BottomCap, Triangle).Height / 2
            Else
                Throw New NotImplementedException("Unsupported type for bottom cap")
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Overload typed to Pier that forwards to the base AddFeature.
    ''' </summary>
    Public Overloads Function AddFeature(rect As Pier) As DataRow
        Return MyBase.AddFeature(rect)
    End Function

    ''' <summary>
    ''' Casts the stored feature with CType, so a feature that is not a Pier raises
    ''' InvalidCastException.
    ''' </summary>
    Public Function Pier(fid As Integer) As Pier
        Return CType(Me.Feature(fid), Pier)
    End Function


    Public Overrides Function AvailableFeatureTypes() As List(Of Type)

        Return {
            GetType(RectangleFeature)
        }.ToList()

    End Function

    ''' <summary>
    ''' Yields piers lazily by index. The For loop reads FeatureCount only once, at the start, so
    ''' features added during enumeration are not visited.
    ''' </summary>
    Public Iterator Function Piers() As IEnumerable(Of Pier)
        For i As Integer = 0 To Me.FeatureCount - 1
            Yield Me.Pier(i)
        Next
    End Function

End Class
