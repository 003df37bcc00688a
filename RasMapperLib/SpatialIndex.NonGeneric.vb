' Builds spatial indexes over points, polyline segments, feature extents, TIN perimeter edges and
' polygon extents. Each builder first finds the combined extent of its inputs and builds a
' SpatialIndex over it, sized by ReasonableBinCount from the number of items. It then adds each
' item keyed by its position in the input, or by a tuple of positions for nested inputs. Two
' private builders return DefaultSpatialIndex when the extent is null or infinite. The list-based
' segment, edge and polygon builders return Nothing for a null or empty list.
Option Strict On
Option Explicit On
Option Infer On

Imports Geospatial
Imports Utility.Extensions

<System.Runtime.InteropServices.ComVisible(False)>
Public MustInherit Class SpatialIndex

#Region "Construction"

    ''' <summary>
    ''' One bin per 32 values, clamped to 1..4096. For example, 1000 values give CInt(31.25) = 31
    ''' bins, 10 values give 0, which is raised to 1, and 200000 values give 6250, which is capped
    ''' at 4096.
    ''' </summary>
    Public Shared Function ReasonableBinCount(numValues As Integer) As Integer
        ReasonableBinCount = Math.Max(1, Math.Min(4096, CInt(numValues / 32)))
    End Function

    ''' <summary>
    ''' Four times the point-based count, so 1000 values give 124 bins and the cap becomes 16384.
    ''' </summary>
    Public Shared Function ReasonableSegmentBinCount(numValues As Integer) As Integer
        ReasonableSegmentBinCount = ReasonableBinCount(numValues) * 4
    End Function

    ''' <summary>
    ''' Each point is keyed by its position in the MultiPoint, and the extent is taken as returned
    ''' by ComputeExtent.
    ''' </summary>
    Public Shared Function GetPointSpatialIndex(pts As MultiPoint) As SpatialIndex(Of Integer)
        Dim allPtsExtent = pts.ComputeExtent()
        Dim newIndex As New SpatialIndex(Of Integer)(allPtsExtent, ReasonableBinCount(pts.Count))
        For pointIndex = 0 To pts.Count - 1
            newIndex.Add(pts.PointM(pointIndex), pointIndex)
        Next

        Return newIndex

    End Function

    ''' <summary>
    ''' Point layers index each Point feature's PointM by its position among the exact-type Point
    ''' features. Every other layer indexes each feature's extent by its position in Features.
    ''' </summary>
    Public Shared Function GetAppropriateSpatialIndex(ftl As FeatureLayer) As SpatialIndex(Of Integer)
        If TypeOf ftl Is PointFeatureLayer Then
            Return GetPointSpatialIndex(ftl.FeaturesOfExactType(Of Point).Select(Function(pt) pt.PointM).ToList)
        Else
            Return GetFeatureSpatialIndex(ftl.Features.ToList)
        End If

    End Function

    Private Shared Function GetPointSpatialIndex(ptms As List(Of PointM)) As SpatialIndex(Of Integer)
        Dim allPtsExtent = New Extent(ptms)
        Dim newIndex As New SpatialIndex(Of Integer)(allPtsExtent, ReasonableBinCount(ptms.Count))
        ' An empty list or a degenerate extent gives the shared default index, and no points are
        ' added to it.
        If Extent.IsNullOrInfinite(allPtsExtent) Then Return SpatialIndex(Of Integer).DefaultSpatialIndex(Of Integer)
        For pointIndex = 0 To ptms.Count - 1
            newIndex.Add(ptms(pointIndex), pointIndex)
        Next

        Return newIndex

    End Function

    Public Shared Function GetSegmentSpatialIndex(polyline As Polyline) As SpatialIndex(Of Integer)
        Dim allPtsExtent = polyline.ComputeExtent
        Dim newIndex As New SpatialIndex(Of Integer)(allPtsExtent, ReasonableBinCount(polyline.SegmentCount))
        For segmentIndex = 0 To polyline.SegmentCount - 1
            newIndex.Add(polyline.Segment(segmentIndex), segmentIndex)
        Next

        Return newIndex

    End Function

    ''' <summary>
    ''' Null features and point features with zero points are left out of the combined extent. They
    ''' are still counted when sizing bins, and keys stay positions in feats.
    ''' </summary>
    Private Shared Function GetFeatureSpatialIndex(feats As List(Of Feature)) As SpatialIndex(Of Integer)
        If feats.IsNullOrEmpty Then Return SpatialIndex(Of Integer).DefaultSpatialIndex(Of Integer)
        Dim allFeaturesExtent As Extent = Nothing
        For Each f In feats
            If f Is Nothing Then Continue For
            If TypeOf f Is IPoints Then
                If DirectCast(f, IPoints).PointMCount = 0 Then Continue For
            End If

            If allFeaturesExtent Is Nothing Then
                allFeaturesExtent = f.GetExtent
            Else
                allFeaturesExtent = f.GetExtent.UnionXY(allFeaturesExtent)
            End If
        Next

        ' With no usable feature at all, allFeaturesExtent stays Nothing and the default index is
        ' returned.
        If Extent.IsNullOrInfinite(allFeaturesExtent) Then Return SpatialIndex(Of Integer).DefaultSpatialIndex(Of Integer)
        Dim newIndex As New SpatialIndex(Of Integer)(allFeaturesExtent, ReasonableBinCount(feats.Count))
        For index = 0 To feats.Count - 1
            If feats(index) Is Nothing Then Continue For
            Dim ext As Extent = feats(index).GetExtent
            ' Only finite extents are added, so a feature with an empty or infinite extent is
            ' never found by a spatial query.
            If ext.IsFinite Then

                newIndex.Add(ext, index)
            End If
        Next

        Return newIndex

    End Function

    ''' <summary>
    ''' When ext is omitted, at least one entry must be non-null because First needs a match. The
    ''' extent is the union of all non-null TIN extents. If any bound is NaN, a fixed fallback
    ''' extent replaces it.
    ''' </summary>
    Public Shared Function GetPerimeterEdgeSpatialIndex(tins As List(Of Tin), Optional ext As Extent = Nothing) As SpatialIndex(Of Tuple(Of Integer, Integer, Integer))
        If tins.IsNullOrEmpty Then Return Nothing
        If ext Is Nothing Then
            ext = tins.First(Function(t) t IsNot Nothing).ComputeExtent
            For Each rv In tins
                If rv Is Nothing Then Continue For
                ext = rv.ComputeExtent.UnionXY(ext)
            Next
            If Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MaxX) OrElse Double.IsNaN(ext.MinY) OrElse Double.IsNaN(ext.MaxY) Then
                ext = New Extent(1, 0, 1, 0)
            End If
        End If
        ' Bins are sized by the total edge count of the non-null TINs, though only perimeter edges
        ' are inserted.
        Dim edgeSpatialIndex As SpatialIndex(Of Tuple(Of Integer, Integer, Integer)) = New SpatialIndex(Of Tuple(Of Integer, Integer, Integer))(ext, ReasonableBinCount(tins.Sum(Function(t) If(t Is Nothing, 0, t.EdgeCount))))

        For tinIndex = 0 To tins.Count - 1
            Dim currentTin As Tin = tins(tinIndex)
            If currentTin Is Nothing Then Continue For
            For triIndex = 0 To currentTin.TriangleCount - 1
                Dim tri As TinHelpers.TriangleStruct = currentTin.Triangle(triIndex)

                For edgeIndex = 0 To 2
                    Dim ti0 As Integer = tri.EdgePoint0(edgeIndex)
                    Dim ti1 As Integer = tri.EdgePoint1(edgeIndex)
                    If currentTin.IsEdgePerimeterAndUncoincident(triIndex, ti0, ti1) Then
                        'do not try to put edge doubly into index if it is re-encountered due to coincident point
                        Dim seg As New SegmentM(currentTin.PointM(ti0), currentTin.PointM(ti1))
                        ' The key (tinIndex, triIndex, edgeIndex) lets a caller get back to the
                        ' exact triangle edge a hit came from.
                        edgeSpatialIndex.Add(seg, New Tuple(Of Integer, Integer, Integer)(tinIndex, triIndex, edgeIndex))
                    End If
                Next
            Next
        Next
        Return edgeSpatialIndex
    End Function

    ''' <summary>
    ''' This works the same way as the TIN edge index: extent union with NaN fallback, and a
    ''' non-null entry is required when ext is omitted. Each segment is keyed by (polylineIndex,
    ''' segmentIndex).
    ''' </summary>
    Public Shared Function GetSegmentSpatialIndex(polylines As List(Of Polyline), Optional ext As Extent = Nothing) As SpatialIndex(Of Tuple(Of Integer, Integer))
        If polylines.IsNullOrEmpty Then Return Nothing
        If ext Is Nothing Then
            ext = polylines.First(Function(pl) pl IsNot Nothing).ComputeExtent
            For Each rv In polylines
                If rv Is Nothing Then Continue For
                ext = rv.ComputeExtent.UnionXY(ext)
            Next
            If Double.IsNaN(ext.MinX) OrElse Double.IsNaN(ext.MaxX) OrElse Double.IsNaN(ext.MinY) OrElse Double.IsNaN(ext.MaxY) Then
                ext = New Extent(1, 0, 1, 0)
            End If
        End If
        Dim segmentSpatialIndex As SpatialIndex(Of Tuple(Of Integer, Integer)) = New SpatialIndex(Of Tuple(Of Integer, Integer))(ext, ReasonableBinCount(polylines.Sum(Function(pl) If(pl Is Nothing, 0, pl.SegmentCount))))

        For polylineIndex = 0 To polylines.Count - 1
            Dim currentPolyline As Polyline = polylines(polylineIndex)
            If currentPolyline Is Nothing Then Continue For
            For segmentIndex = 0 To currentPolyline.SegmentCount - 1
                segmentSpatialIndex.Add(currentPolyline.Segment(segmentIndex), New Tuple(Of Integer, Integer)(polylineIndex, segmentIndex))
            Next
        Next
        Return segmentSpatialIndex

    End Function

    ''' <summary>
    ''' Entries must be non-null here, since none are skipped. The bin count follows the total
    ''' segment count, but each polygon is added once by its whole extent, keyed by its list
    ''' position.
    ''' </summary>
    Public Shared Function GetPolygonSpatialIndex(polygons As List(Of Polygon)) As SpatialIndex(Of Integer)
        If polygons.IsNullOrEmpty Then Return Nothing
        Dim ext As Extent = polygons.First.ComputeExtent
        For Each rv In polygons

            ext = rv.ComputeExtent.UnionXY(ext)
        Next

        Dim polygonSpatialIndex As SpatialIndex(Of Integer) = New SpatialIndex(Of Integer)(ext, ReasonableBinCount(polygons.Sum(Function(pl) pl.SegmentCount)))

        For polygonIndex = 0 To polygons.Count - 1
            Dim currentPolygon As Polygon = polygons(polygonIndex)
            polygonSpatialIndex.Add(currentPolygon.ComputeExtent, polygonIndex)
        Next
        Return polygonSpatialIndex

    End Function

#End Region

End Class
