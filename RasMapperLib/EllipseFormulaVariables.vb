''' <summary>
''' Plain holder with public mutable Single fields; each one starts at zero until a caller assigns
''' it.
''' </summary>
Public Class EllipseFormulaVariables
    ' Parameters of Ellipse Formula
    Public DX As Single
    Public DY As Single
    Public RX As Single
    Public RY As Single
    Public A, B, C, D, E, F As Single

End Class
