' Enumerations for how mapped values are aggregated, oriented and located on the mesh.
Namespace Mapping
    Public Enum Coverage
        [Average]
        Wet
        Dry
        Unknown
    End Enum
    Public Enum Orientation
        Scalar
        Normal
        Unknown
    End Enum
    Public Enum Location
        Cell
        Face
        SubCell
        SubFace
        Unknown
    End Enum
End Namespace
