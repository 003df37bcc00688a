''' <summary>
''' Where the banks of a cross section lie: station, fraction along the cut line and the point on
''' it, for the left and the right bank, and the station where the section crosses the river.
''' A NaN station means no bank.
''' </summary>
Public Class BankProperties
    Public LeftBankStation As Single
    Public LeftBankFraction As Single
    Public LeftBankPoint As PointOnPolyline
    Public RightBankStation As Single
    Public RightBankFraction As Single
    Public RightBankPoint As PointOnPolyline
    Public CenterlineStation As Single = Single.NaN

    Public Sub New(leftStation As Single, leftFraction As Single, leftPoint As PointOnPolyline,
                   rightStation As Single, rightFraction As Single, rightPoint As PointOnPolyline)
        LeftBankStation = leftStation
        LeftBankFraction = leftFraction
        LeftBankPoint = leftPoint
        RightBankStation = rightStation
        RightBankFraction = rightFraction
        RightBankPoint = rightPoint
    End Sub

    ''' <summary>
    ''' The record of a section with no banks (all NaN).
    ''' </summary>
    Public Shared Function Empty() As BankProperties
        Return New BankProperties(Single.NaN, Single.NaN, PointOnPolyline.NullPointOnPolyline,
                                  Single.NaN, Single.NaN, PointOnPolyline.NullPointOnPolyline)
    End Function
End Class
