''' <summary>
''' A wind layer that blows the same velocity (vx, vy) everywhere and at all times.
''' </summary>
Public Class ConstantWindLayer
    Inherits WindLayer

    Public ReadOnly Property Vx As Single
    Public ReadOnly Property Vy As Single

    Public Sub New(name As String, vx As Single, vy As Single)
        SetDisplayName(name)
        Me.Vx = vx
        Me.Vy = vy
    End Sub
End Class
