''' <summary>
''' These enumerations should never change across releases for backward compatibility
''' </summary>
''' <remarks></remarks>
Public Enum GeometryErrorLevel
    ''' <summary>
    ''' Info=0, Warning=1, Fatal=2. Only append new members so stored values keep their meaning.
    ''' </summary>
    [Info]
    [Warning]
    [Fatal]
End Enum
