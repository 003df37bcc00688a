''' <summary>
''' Point edits by index. One InsertPoints overload takes a start index and the other takes
''' indexes that must already be sorted.
''' </summary>
Public Interface IEditableFeature
    Sub TransformFeature(transformer As Transform)
    Sub TransformPoint(transformer As Transform, index As Integer)
    ''' <summary>
    ''' Note the capital F in TransFormPoints. Implementations must match this spelling.
    ''' </summary>
    Sub TransFormPoints(transformer As Transform, indexes As IList(Of Integer))
    ''' <summary>
    ''' Deletes either by an explicit index list or by a start and count range.
    ''' </summary>
    Sub DeletePoints(indexes As IList(Of Integer))
    Sub DeletePoints(start As Integer, count As Integer)
    Sub InsertPoint(point As PointM, index As Integer)
    Sub InsertPoints(startIdx As Integer, points As IList(Of PointM))
    Sub InsertPoints(sortedIndexes As IList(Of Integer), points As IList(Of PointM))
    Function Point(index As Integer) As PointM
    Function GetPoints(indices() As Integer) As PointM()
    ''' <summary>
    ''' Produces a Feature from the edited state.
    ''' </summary>
    Function Save() As Feature
End Interface

Public Interface IExtent
    ReadOnly Property MaxX As Double
    ReadOnly Property MinX As Double
    ReadOnly Property MaxY As Double
    ReadOnly Property MinY As Double
    ''' <summary>
    ''' Reports whether the four bounds above hold a defined extent.
    ''' </summary>
    ReadOnly Property MaxMinXYDefined As Boolean
End Interface

Public Interface IFeatureLayer
    Function FeatureTable() As DataTable
    ReadOnly Property LayerName As String
End Interface

Public Interface IHasRRRSLayer
    Property RiverStationDecimalPlaces As Integer
    Property UnitsRiverStation As SharedData.EnumRSUnits
End Interface

''' <summary>
''' A layer of land cover classification polygons: each feature's class name, and a hash of the
''' polygons and names (to see whether tables built from them are out of date).
''' </summary>
Public Interface ILandCoverClassificationLayer
    Function GetClassificationName(fid As Integer) As String
    Sub HashAppend(hash As Utilities.Hash)
End Interface
