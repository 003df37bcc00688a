''' <summary>
''' Lists the three display states that a data column can take.
''' </summary>
Public Enum DataColumnViewState
    FreeRange
    GrayedOut
    Invisible
End Enum
