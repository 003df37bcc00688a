' Holds a single public RasterTimeSeries field, Rasters, and no other members.
Imports Geospatial
Imports Geospatial.Rasters

Public Class MetRasterTimeSeries

    Public Rasters As RasterTimeSeries

End Class
