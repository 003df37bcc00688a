''' <summary>
''' Implements IProfileInfo for a profile with no points. Count, FirstStation and LastStation always
''' read zero, and any stationing offset is ignored.
''' </summary>
Public Class EmptyProfileInfo
    Implements IProfileInfo

    ''' <summary>
    ''' These fields are assigned only by their initializers, so every property built on them stays
    ''' at zero.
    ''' </summary>
    Private _Count As Integer = 0, _FirstStation As Single = 0.0, _LastStation As Single = 0.0

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            Return _FirstStation
        End Get
    End Property
    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return _LastStation
        End Get
    End Property

    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean Implements IProfileInfo.ShouldAdjustToZeroStationing
        Get
            Return True
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        'do nothing
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        ' Each call returns a new Profile, passing SharedData.LengthUnits for both unit arguments.
        Return New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
    End Function

    Public Overrides Function ToString() As String
        ' Always yields "(0 Points)", in the same format as InMemoryProfileInfo.
        Return "(" & Count.ToString & " Points)"
    End Function
End Class
