''' <summary>
''' How surface fill colors are spread across values: stretched, banded or discrete.
''' </summary>
Public Enum SurfaceFillType
    InterpolatedStretched
    InterpolatedDiscreteBands
    DiscreteValues
End Enum
