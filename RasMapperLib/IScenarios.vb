''' <summary>
''' Meteorology layer contracts. The base interface sets the raster interpolation mode and a ratio,
''' rasterizes data to an HDF file, and returns point time series through ByRef arrays with a
''' Boolean success flag. The wind layer adds magnitude and direction series.
''' </summary>
Public Interface IMeteorologyLayer

    Property RasterInterpMode() As Geospatial.Rasters.InterpolationMode
    Property Ratio() As Single
    Function RasterizeSaveData(ByVal hdfFilename As String, ByVal folder As String, ByVal res As RASResults, Optional ByVal prog As Utility.Progress.ProgressReporter = Nothing) As Boolean
    Function GetTimeSeries(ByVal pt As PointM, ByRef values() As Single, ByRef times() As DateTime) As Boolean
    Sub AlertTimeWindowChanged(ByVal startDt As DateTime, ByVal endDt As DateTime)

End Interface


Public Interface IWindLayer
    Inherits IMeteorologyLayer

    Function GetWindTimeSeries(ByVal pt As PointM, ByRef magnitudes() As Single, ByRef directions() As Single, ByRef times() As DateTime) As Boolean

End Interface
