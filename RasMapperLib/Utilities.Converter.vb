Imports System.Runtime.CompilerServices
Imports GV = Geospatial.Vectors

Namespace Utilities

    ''' <summary>
    ''' Converts between this library's geometry (Extent, PointM, Polygon, RasterM) and the
    ''' Geospatial library's (Extent, Point, Polygon, RasterDefinition); also as x.Convert().
    ''' </summary>
    Public Module Converter

        <Extension()>
        Public Function Convert(ext As Extent) As GV.Extent
            If ext Is Nothing Then Return GV.Extent.NullExtent
            Return New GV.Extent(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
        End Function

        <Extension()>
        Public Function Convert(ext As GV.Extent) As Extent
            Return New Extent(ext.MaxX, ext.MinX, ext.MaxY, ext.MinY)
        End Function

        <Extension()>
        Public Function Convert(pt As PointM) As GV.Point
            Return New GV.Point(pt.X, pt.Y)
        End Function

        ''' <summary>
        ''' The same triangles over the same points (X and Y).
        ''' </summary>
        <Extension()>
        Public Function Convert(tin As Tin) As GV.Tin
            Dim tris(tin.TriangleCount() - 1, 2) As Integer
            For t = 0 To tin.TriangleCount() - 1
                tin.TrianglePoints(t, tris(t, 0), tris(t, 1), tris(t, 2))
            Next
            Return New GV.Tin(Convert(tin.Points()), tris)
        End Function

        <Extension()>
        Public Function Convert(pt As Point2Double) As GV.Point
            Return New GV.Point(pt.X, pt.Y)
        End Function

        <Extension()>
        Public Function Convert(pt As GV.Point) As PointM
            Return New PointM(pt.X, pt.Y)
        End Function

        <Extension()>
        Public Function Convert(points As IEnumerable(Of PointM)) As List(Of GV.Point)
            Return points.Select(Function(p) New GV.Point(p.X, p.Y)).ToList()
        End Function

        ''' <summary>
        ''' The Geospatial polygon holds one ring, so a multi-part polygon gives its first part.
        ''' </summary>
        <Extension()>
        Public Function Convert(pgon As Polygon) As GV.Polygon
            Return New GV.Polygon(pgon.PartPoints(0).Select(Function(p) New GV.Point(p.X, p.Y)).ToList())
        End Function

        <Extension()>
        Public Function Convert(pgon As GV.Polygon) As Polygon
            Return New Polygon(New PointMs(DirectCast(pgon, IList(Of GV.Point)).Select(Function(p) New PointM(p.X, p.Y))))
        End Function

        ''' <summary>
        ''' A polygon with holes: one part per ring, the outer ring first.
        ''' </summary>
        <Extension()>
        Public Function Convert(pgon As Geospatial.Vectors.ComplexPolygon) As Polygon
            Dim pts As New PointMs()
            Dim starts As New List(Of Integer)
            For Each ring In pgon.Rings
                starts.Add(pts.Count)
                pts.AddRange(DirectCast(ring, IList(Of GV.Point)).Select(Function(p) New PointM(p.X, p.Y)))
            Next
            Return New Polygon(pts, starts.ToArray())
        End Function

        ''' <summary>
        ''' The raster grid (upper-left corner, cell size, rows and columns).
        ''' </summary>
        <Extension()>
        Public Function Convert(raster As RasterM) As Geospatial.Rasters.RasterDefinition
            Return New Geospatial.Rasters.RasterDefinition(New GV.Point(raster.MinX, raster.MaxY), raster.CellSize, raster.Rows, raster.Cols)
        End Function

    End Module

End Namespace
