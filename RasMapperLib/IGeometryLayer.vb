''' <summary>
''' An interface is in place because point layer refuses to fit the GeometryLayer interface and can therefore no longer implement
''' it. Classes needing to check if a layer either has points, or is a points layer requires this interface.
''' </summary>
''' <remarks></remarks>
Public Interface IGeometryLayer

    ''' <summary>
    ''' RASGeometry of the layer. The HDF load and save members below use H5Assist reader and
    ''' writer types.
    ''' </summary>
    ReadOnly Property Geometry() As RASGeometry

    ''' <summary>
    ''' HDF group that holds the layer's features and Attributes table.
    ''' </summary>
    ReadOnly Property HDFGroupName As String

    ''' <summary>
    ''' Tabular load of non vector data
    ''' </summary>
    ''' <param name="hr"></param>
    ''' <remarks></remarks>
    Sub HDFLoadFeatureTable(ByVal hr As H5Assist.VB.H5Reader)

    ''' <summary>
    ''' Tabular output of non vector data
    ''' </summary>
    ''' <param name="hw"></param>
    ''' <remarks></remarks>
    Sub HDFSaveFeatureTable(ByVal hw As H5Assist.VB.H5Writer)

End Interface
