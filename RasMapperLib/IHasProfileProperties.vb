''' <summary>
''' Per-cross-section access to profiles and their profile info, keyed by xsid. The profile info
''' reports its point count, its first and last station, and whether it should shift to zero
''' stationing, and it can apply a stationing offset.
''' </summary>
Public Interface IHasProfileProperties

    Function GetProfile(xsid As Integer) As Profile

    Sub SetProfile(xsid As Integer, pf As Profile)

    Function GetProfileProperties(xsid As Integer) As IProfileInfo

    Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo)

End Interface

Public Interface IProfileInfo

    ReadOnly Property Count As Integer

    ReadOnly Property FirstStation As Single

    ReadOnly Property LastStation As Single

    ReadOnly Property ShouldAdjustToZeroStationing As Boolean

    Function GetProfile() As Profile

    Sub SetStationingOffset(offsetValue As Single)

End Interface
