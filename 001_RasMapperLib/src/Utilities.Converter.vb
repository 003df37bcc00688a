Imports GV = Geospatial.Vectors

Namespace Utilities

    ''' <summary>
    ''' Converts between this library's geometry (Extent, PointM, Polygon, RasterM) and the
    ''' Geospatial library's (Extent, Point, Polygon, RasterDefinition).
    ''' </summary>
    Public Class Converter

        Public Shared Function Convert(ext As Extent) As GV.Extent
            If ext Is Nothing Then Return GV.Extent.NullExtent
            Return New GV.Extent(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
        End Function

        Public Shared Function Convert(ext As GV.Extent) As Extent
            Return New Extent(ext.MaxX, ext.MinX, ext.MaxY, ext.MinY)
        End Function

        Public Shared Function Convert(pt As PointM) As GV.Point
            Return New GV.Point(pt.X, pt.Y)
        End Function

        Public Shared Function Convert(pt As GV.Point) As PointM
            Return New PointM(pt.X, pt.Y)
        End Function

        Public Shared Function Convert(points As IEnumerable(Of PointM)) As List(Of GV.Point)
            Return points.Select(Function(p) New GV.Point(p.X, p.Y)).ToList()
        End Function

        ''' <summary>
        ''' The Geospatial polygon holds one ring, so a multi-part polygon gives its first part.
        ''' </summary>
        Public Shared Function Convert(pgon As Polygon) As GV.Polygon
            Return New GV.Polygon(pgon.PartPoints(0).Select(Function(p) New GV.Point(p.X, p.Y)).ToList())
        End Function

        Public Shared Function Convert(pgon As GV.Polygon) As Polygon
            Return New Polygon(New PointMs(DirectCast(pgon, IList(Of GV.Point)).Select(Function(p) New PointM(p.X, p.Y))))
        End Function

        ''' <summary>
        ''' The raster grid (upper-left corner, cell size, rows and columns).
        ''' </summary>
        Public Shared Function Convert(raster As RasterM) As Geospatial.Rasters.RasterDefinition
            Return New Geospatial.Rasters.RasterDefinition(New GV.Point(raster.MinX, raster.MaxY), raster.CellSize, raster.Rows, raster.Cols)
        End Function

    End Class

End Namespace
