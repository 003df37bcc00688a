''' <summary>
''' Choices for how a raster map refreshes its displayed values.
''' </summary>
Public Enum RasterMapBehavior
    Dynamic
    Fixed
    DynamicLag
    Other
End Enum
