Imports System.Runtime.CompilerServices

Namespace Structures
''' <summary>
''' What the group layers of structures (culvert groups, gate groups, pump groups) share.
''' </summary>
Public Module IGroupLayerExtensions

    ''' <summary>
    ''' Adds a group to the structure. Its polygon is derived from the openings later, so it starts
    ''' as a null polygon. Without a name the group is named by its type and number.
    ''' </summary>
    <Extension()>
    Public Function AddNewGroup(Of T As {PolygonFeatureLayer, IGroupLayer})(lyr As T, parentStructureIndex As Integer, Optional groupName As String = "") As Integer
        lyr.AddFeature(Polygon.NullPolygon())
        Dim fid = lyr.FeatureCount - 1
        lyr.SetAssociatedStructure(fid, parentStructureIndex)
        If String.IsNullOrEmpty(groupName) Then groupName = $"{lyr.SimpleFeatureTypeName} #{fid + 1}"
        lyr.SetFeatureName(fid, groupName)
        Return fid
    End Function

    ''' <summary>
    ''' The group's polygon: the union of its openings' centerlines, each widened by the opening's
    ''' width. A group without openings gets a null polygon.
    ''' </summary>
    <Extension()>
    Public Function RecomputeGroupPolygon(lyr As IGroupLayer, openings As PolylineFeatureLayer, fid As Integer) As Polygon
        Dim opLayer = CType(openings, IOpeningLayer)
        Dim parts As New List(Of Polygon)
        For i = 0 To openings.FeatureCount - 1
            If opLayer.TryGetGroupIndex(i) <> fid Then Continue For
            Dim line = openings.Polyline(i)
            If line Is Nothing OrElse line.Count < 2 Then Continue For
            Dim w = opLayer.GetWidth(i)
            If Single.IsNaN(w) OrElse w <= 0 Then w = 1
            Dim part = GeoProcessing.BufferLine(line, w / 2)
            If part IsNot Nothing Then parts.Add(part)
        Next
        If parts.Count = 0 Then Return Polygon.NullPolygon()
        Return If(GeoProcessing.MergePolygons(parts), Polygon.NullPolygon())
    End Function
End Module
End Namespace
