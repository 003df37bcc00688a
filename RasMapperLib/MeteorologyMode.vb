''' <summary>
''' Meteorology input modes and the sources available for gridded and point data.
''' </summary>
Public Enum MeteorologyMode
    Point
    Gridded
    Constant
    Unknown
End Enum

Public Enum MeteorologyGriddedSource
    DSS
    SingleRaster
    MultipleRaster
    Unknown
End Enum

Public Enum MeteorologyPointSource
    DSS
    Table
    Unknown
End Enum
