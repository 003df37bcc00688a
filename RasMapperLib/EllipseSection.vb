''' <summary> Partial of the wireframe/mesh to render.</summary>
Public Enum EllipseSection
    [Top]
    [Bottom]
    ''' <summary>
    ''' All is 2, and Top is the default.
    ''' </summary>
    [All]
End Enum
