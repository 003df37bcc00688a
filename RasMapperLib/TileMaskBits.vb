''' <summary>
''' Bits of a terrain tile's data mask: whether a pixel has data.
''' </summary>
<Flags>
Public Enum TileMaskDataBits As Byte
    None = 0
    HasData = 1
End Enum

''' <summary>
''' Bits of a terrain tile's obstruction mask: pixels covered by data, and pixels on a stitch
''' between rasters.
''' </summary>
<Flags>
Public Enum TileMaskObstuctionBits As Byte
    None = 0
    Data = 1
    Stitch = 2
End Enum
