Public Interface IProvidePolyline
    Function GetPolyline(ByVal fid As Integer) As Polyline
End Interface

Public Interface IProvideWidth
    Function GetWidth(ByVal fid As Integer) As Single
End Interface

Public Interface IPrecipitationLayer
    Inherits IMeteorologyLayer
    ReadOnly Property BandTimes As IList(Of DateTime)
End Interface

''' <summary>
''' Signature should never change for serialization purposes.
''' </summary>
''' <remarks></remarks>
Public Enum FeatureChangedType
    ''' <summary>
    ''' The values 0 to 2 are implicit. Reordering or inserting members changes the numbers
    ''' already stored.
    ''' </summary>
    FeatureModified
    FeatureDeleted
    FeatureAdded
    FeatureGeometryChanged
    MovedVertex
    PointsChanged
    StartEdit
    Unknown
End Enum

''' <summary>
''' Returns True if a table of constant (no observed variation) data that fluctuates with time can be exported as a stage hydrograph
''' Used when a map layer is exported to a dss file
''' </summary>
Public Interface IFlowHydrograph

    ''' <summary>
    ''' Read the specified flowhydrograph segmented for each xsection
    ''' </summary>
    ''' <param name="fid">Xsection index</param>
    ''' <param name="outputBlock"></param>
    ''' <returns>float matrix with the first dimension being xsections and the second being times. At the same timestep the value will be the same</returns>
    Function ReadSegmentedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single(,)

    ''' <summary>
    ''' outputBlock defaults to an empty string, and the same applies to the other members of
    ''' this interface.
    ''' </summary>
    Function ReadAggregatedFlowHydrograph(fid As Integer, Optional outputBlock As String = "") As Single()

    Function GetOutputTimestepInSeconds(Optional outputBlock As String = "") As Single

End Interface

Public Interface IVirtualFeatureLayer
    ReadOnly Property SourceLayer() As FeatureLayer
    ReadOnly Property CountAttributeName() As String
End Interface

Public Interface IVolumeElevationInfo
    Function GetTable() As Point2DCollection
End Interface

''' <summary>
''' Expresses that the implementor is a raster layer
''' </summary>
''' <typeparam name="T"></typeparam>
''' <remarks></remarks>
<Runtime.InteropServices.ComVisible(False)>
Public Interface IRasterLayer(Of T As Structure)
    ''' <summary>
    ''' values is passed ByRef, so an implementation may replace the caller's array. The Boolean
    ''' result reports success.
    ''' </summary>
    Function Resample(ByVal raster As RasterM, ByRef values() As T) As Boolean
End Interface

''' <summary>
''' Needed on elevation map layers and points layers to the extent that they will expose an ability to modify their values
''' by another elevation map. They must support perimeter obstruction as well as random point obstruction
''' </summary>
<Runtime.InteropServices.ComVisible(False)>
Public Interface IElevationModificationLayer
    Inherits IFeatureLayer

    ''' <summary>
    ''' The array is passed ByVal but is still a reference, so element changes made here are
    ''' seen by the caller.
    ''' </summary>
    Sub ObstructRaster(ByVal raster As RasterM, ByVal values() As Single)
    Sub ObstructProfiles(ByVal polylines As IList(Of Polyline), ByVal profiles As IList(Of Profile))
    ''' <summary>
    ''' pointSpIdx is a spatial index keyed by point index into points.
    ''' </summary>
    Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer))

End Interface

Public Interface ISurfaceFill

    ''' <summary>
    ''' The members below cover style, XML persistence and layout for a surface fill.
    ''' </summary>
    Property SurfaceFillType() As SurfaceFillType
    Property Alpha() As Byte
    ReadOnly Property Values() As Double()
    ReadOnly Property UseDatasetMinMax() As Boolean

    Function Matches(ByVal other As ISurfaceFill) As Boolean

    Function XMLSave(ByVal doc As Xml.XmlDocument) As Xml.XmlElement
    ''' <summary>
    ''' Takes a base fill to compare against, unlike XMLSave.
    ''' </summary>
    Function XMLSaveIfDifferent(ByVal doc As Xml.XmlDocument, base As ISurfaceFill) As Xml.XmlElement
    Sub XMLLoad(ByVal ele As Xml.XmlElement)
    ''' <summary>
    ''' height is ByRef and may be changed by the implementation.
    ''' </summary>
    Sub ModifyGivenBackgroundRectangleVertical(ByRef height As Integer)
    Function GetStringFormat() As String

    ''' <summary>
    ''' The bounds come back as Object, so callers must cast them to the right type.
    ''' </summary>
    Sub GetMaxMin(ByRef minValue As Object, ByRef maxValue As Object)

End Interface
