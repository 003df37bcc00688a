' Byte-sized codes for hydraulic connection types, with zero meaning none.
Namespace Mesh
    Public Enum HydraulicConnection As Byte
        None = 0
        Backfill = 1
        DownhillDeep = 2
        DownhillIntermediate = 3
        DownhillShallow = 4
        Levee = 5
    End Enum
End Namespace
