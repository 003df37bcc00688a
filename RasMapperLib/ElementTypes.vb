''' <summary>
''' Classifies a model element as 1D, 2D, storage area or none.
''' </summary>
Public Enum ElementTypes
    OneDimensional
    TwoDimensional
    StorageArea
    NA
End Enum
