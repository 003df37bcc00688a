''' <summary>
''' A feature made of a list of points: a point set itself, and the base of polylines, polygons
''' and TINs, which keep their vertices in _pointM. The extent is computed on demand and dropped
''' whenever the points change (PointDataChanged).
''' </summary>
Public Class MultiPoint
    Inherits Feature
    Implements IPoints

    Protected _pointM As IList(Of PointM)
    Protected _extent As Extent

    Protected Sub New()
        _pointM = New PointMs
    End Sub

    Public Sub New(points As IList(Of PointM))
        _pointM = If(points Is Nothing, New PointMs, New PointMs(points))
    End Sub

    Public Sub New(points As IEnumerable(Of PointM))
        _pointM = New PointMs(points)
    End Sub

    ''' <summary>
    ''' Replaces the point buffer (kept by reference) and resets what was derived from it.
    ''' </summary>
    Protected Overloads Sub OverrideBuffersAndReinitialize(points As IList(Of PointM))
        _pointM = If(points, New PointMs)
        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Called after the points change; derived classes drop their cached values here.
    ''' </summary>
    Protected Overridable Sub PointDataChanged()
        _extent = Nothing
        _pointSpatialIndex = Nothing
    End Sub

    Public Overridable ReadOnly Property UsingQuadTree As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Points"
    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _pointM.Count
        End Get
    End Property

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return _pointM.Count
    End Function

    Public Function PointM(index As Integer) As PointM Implements IPoints.PointM
        Return _pointM(index)
    End Function

    Default Public ReadOnly Property Item(index As Integer) As PointM
        Get
            Return _pointM(index)
        End Get
    End Property

    Public Function First() As PointM
        Return _pointM(0)
    End Function

    Public Function Last() As PointM
        Return _pointM(_pointM.Count - 1)
    End Function

    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM
        Return _pointM(0)
    End Function

    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        Return _pointM(_pointM.Count - 1)
    End Function

    Public Function X(index As Integer) As Double
        Return _pointM(index).X
    End Function

    Public Function Y(index As Integer) As Double
        Return _pointM(index).Y
    End Function

    Public Function Z(index As Integer) As Double
        Return _pointM(index).Z
    End Function

    Public Function M(index As Integer) As Double
        Return _pointM(index).M
    End Function

    ''' <summary>
    ''' The points themselves (not a copy).
    ''' </summary>
    Public Function Points() As IList(Of PointM)
        Return _pointM
    End Function

    Public Overloads Sub CopyTo(pointMs As PointMs)
        pointMs.AddRange(_pointM)
    End Sub

    Public Function CopyPoints() As PointMs
        Return New PointMs(_pointM)
    End Function

    ''' <summary>
    ''' A copy of the points that editable views change in place.
    ''' </summary>
    Public Function CopyPointList() As PointMs
        Return CopyPoints()
    End Function

    ''' <summary>
    ''' Inserts the points, in order, starting at startIdx (editable views only).
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(startIdx As Integer, points As IList(Of PointM))
        For i = 0 To points.Count - 1
            _pointM.Insert(startIdx + i, points(i))
        Next
    End Sub

    ''' <summary>
    ''' Inserts points(k) so that it ends up at sortedIndexes(k), the indexes ascending.
    ''' </summary>
    Protected Sub InsertPoints_InternalMutable(sortedIndexes As IList(Of Integer), points As IList(Of PointM))
        For k = 0 To sortedIndexes.Count - 1
            _pointM.Insert(sortedIndexes(k), points(k))
        Next
    End Sub
#End Region

    Private Shared ReadOnly _nullPoints As New MultiPoint(New PointMs)

    Public Shared Function NullPoints() As MultiPoint
        Return _nullPoints
    End Function

    Public Shared Function GetAvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return Point.GetAvailablePlotOptions(debugMode)
    End Function

    Private _pointSpatialIndex As SpatialIndex(Of Integer)

    ''' <summary>
    ''' Spatial index of the point indexes, built on first use and dropped when the points change.
    ''' </summary>
    Public Function GetPointSpatialIndex() As SpatialIndex(Of Integer)
        If _pointSpatialIndex Is Nothing AndAlso Count > 0 Then _pointSpatialIndex = SpatialIndex.GetPointSpatialIndex(Me)
        Return _pointSpatialIndex
    End Function

    ''' <summary>
    ''' These point sets index their points with GetPointSpatialIndex (UsingQuadTree is False), so
    ''' there is no quad tree.
    ''' </summary>
    Public Function GetPointQuadTree() As Geospatial.DataStructures.QuadTree(Of Integer)
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the points inside ext in the open feature: SelectNew replaces the selection,
    ''' Append adds, Toggle flips and Deselect removes; with SelectSingle only the first point
    ''' inside counts.
    ''' </summary>
    Public Sub SelectPoints(ext As Extent, mode As SelectionMode, range As SelectionRange, open As SelectedFeature)
        Dim hits = Enumerable.Range(0, Count).Where(Function(i) ext.Contains(_pointM(i))).ToList()
        If range = SelectionRange.SelectSingle AndAlso hits.Count > 1 Then hits = hits.Take(1).ToList()
        Select Case mode
            Case SelectionMode.SelectNew
                open.ClearSelection()
                open.SelectPoints(hits)
            Case SelectionMode.Append
                open.SelectPoints(hits)
            Case SelectionMode.Toggle
                For Each i In hits
                    open.TogglePoint(i)
                Next
            Case SelectionMode.Deselect
                For Each i In hits
                    open.RemovePoint(i)
                Next
        End Select
    End Sub

#Region "Extent"
    Public Function ComputeExtent() As Extent Implements IPoints.ComputeExtent
        If _extent Is Nothing Then _extent = New Extent(_pointM)
        Return _extent
    End Function

    Public Overrides ReadOnly Property MaxX As Double
        Get
            Return ComputeExtent().MaxX
        End Get
    End Property
    Public Overrides ReadOnly Property MinX As Double
        Get
            Return ComputeExtent().MinX
        End Get
    End Property
    Public Overrides ReadOnly Property MaxY As Double
        Get
            Return ComputeExtent().MaxY
        End Get
    End Property
    Public Overrides ReadOnly Property MinY As Double
        Get
            Return ComputeExtent().MinY
        End Get
    End Property
    Public ReadOnly Property MaxZ As Double
        Get
            Return ComputeExtent().MaxZ
        End Get
    End Property
    Public ReadOnly Property MinZ As Double
        Get
            Return ComputeExtent().MinZ
        End Get
    End Property
    Public ReadOnly Property MaxM As Double
        Get
            Return ComputeExtent().MaxM
        End Get
    End Property
    Public ReadOnly Property MinM As Double
        Get
            Return ComputeExtent().MinM
        End Get
    End Property

    Public Overrides ReadOnly Property MaxMinXYDefined As Boolean
        Get
            Return _pointM.Count > 0 AndAlso ComputeExtent().MaxMinXYDefined
        End Get
    End Property

    ''' <summary>
    ''' True when any point has a Z value.
    ''' </summary>
    Public Overrides ReadOnly Property HasZ As Boolean
        Get
            Return ComputeExtent().HasZ
        End Get
    End Property

    Public Overrides ReadOnly Property HasM As Boolean
        Get
            Return ComputeExtent().HasM
        End Get
    End Property

    ''' <summary>
    ''' True when any point lies inside the extent.
    ''' </summary>
    Public Overrides Function Intersects(extent As Extent) As Boolean
        If Not extent.MBROverlaps(Me) Then Return False
        For Each p In _pointM
            If extent.Contains(p) Then Return True
        Next
        Return False
    End Function

    Public Overrides Function Intersects(pt As PointM, nearDistance As Double) As Boolean
        For Each p In _pointM
            If p.DistanceTo(pt) <= nearDistance Then Return True
        Next
        Return False
    End Function
#End Region

#Region "Feature"
    Public Overrides Function ToString() As String
        Return "MultiPoint" & PointLabel(HasZ, HasM)
    End Function

    Public Overrides ReadOnly Property SummaryText As String
        Get
            Return $"{Count} points"
        End Get
    End Property

    ''' <summary>
    ''' Points separated by pointSeparatorCharacter, coordinates by separatorCharacter.
    ''' </summary>
    Protected Overridable Function ToSString(separatorCharacter As String, pointSeparatorCharacter As String,
                                             xyFormat As String, zmFormat As String) As String
        Return String.Join(pointSeparatorCharacter, _pointM.Select(Function(p) p.ToSString(separatorCharacter, xyFormat, zmFormat, True, True)))
    End Function

    Public Overrides Function LabelPoint(layer As FeatureLayer) As PointM
        Return If(Count > 0, FirstPointM(), RasMapperLib.PointM.NullPoint())
    End Function

    ''' <summary>
    ''' Same type, same number of points and equal X and Y point by point.
    ''' </summary>
    Public Overrides Function EqualXY(feature As Feature) As Boolean
        Dim other = TryCast(feature, MultiPoint)
        If other Is Nothing OrElse other.GetType() IsNot Me.GetType() OrElse other.Count <> Count Then Return False
        For i = 0 To Count - 1
            If Not _pointM(i).EqualXY(other._pointM(i)) Then Return False
        Next
        Return True
    End Function

    Public Overrides Function AvailablePlotOptions(debugMode As Boolean) As List(Of PlotOption)
        Return Point.GetAvailablePlotOptions(debugMode)
    End Function

    Public Overrides ReadOnly Property UsesPointSymbol As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property UsesPen As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UsesBrush As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function GetZPerVertex() As IList(Of Double)
        Return _pointM.Select(Function(p) p.Z).ToArray()
    End Function

    Public Overrides Function GetMPerVertex() As IList(Of Double)
        Return _pointM.Select(Function(p) p.M).ToArray()
    End Function

    ''' <summary>
    ''' A copy of this feature (same type and parts) holding the given points.
    ''' </summary>
    Protected Overridable Function WithPoints(pts As PointMs) As Feature
        Dim copy = DirectCast(MemberwiseClone(), MultiPoint)
        copy.OverrideBuffersAndReinitialize(pts)
        Return copy
    End Function

    Public Overrides Function SetZPerVertex(zs As IList(Of Double)) As Feature
        Dim pts = CopyPoints()
        For i = 0 To pts.Count - 1
            Dim p = pts(i)
            p.Z = zs(i)
            pts(i) = p
        Next
        Return WithPoints(pts)
    End Function

    Public Overrides Function SetMPerVertex(ms As IList(Of Double)) As Feature
        Dim pts = CopyPoints()
        For i = 0 To pts.Count - 1
            Dim p = pts(i)
            p.M = ms(i)
            pts(i) = p
        Next
        Return WithPoints(pts)
    End Function

    Public Overrides Function SetZAll(newZ As Double) As Feature
        Dim pts = CopyPoints()
        pts.SetZ(newZ)
        Return WithPoints(pts)
    End Function

    Public Overrides Function SetMAll(newM As Double) As Feature
        Dim pts = CopyPoints()
        pts.SetM(newM)
        Return WithPoints(pts)
    End Function

    Public Overrides Sub MD5HashAppend(hash As Utilities.Hash)
        For Each p In _pointM
            hash.Add(p.X, p.Y, p.Z, p.M)
        Next
    End Sub

    Public Overrides Function GetMutableView() As IEditableFeature
        Return Nothing ' point sets are not edited point by point
    End Function
#End Region

End Class
