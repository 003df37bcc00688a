''' <summary>
''' Serves a Profile held in memory through IProfileInfo and adds a stationing offset on the way
''' out. FirstStation and LastStation add the offset to the end points' X values. GetProfile applies
''' the offset to the result of Clone, leaving the stored profile's stationing unchanged. A Nothing
''' profile reads as zero points. InMemoryVolumeElevationInfo wraps a Point2DCollection and hands
''' back that same instance.
''' </summary>
Public Class InMemoryProfileInfo
    Implements IProfileInfo

    ''' <summary>
    ''' Starts at zero, so stations match the profile's X values until SetStationingOffset is
    ''' called.
    ''' </summary>
    Private _stationOffset As Single = 0.0
    Private _profile As Profile
    Public Sub New(pf As Profile)
        _profile = pf
    End Sub

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            If _profile Is Nothing Then Return 0
            Return _profile.Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            If _profile Is Nothing OrElse _profile.Count = 0 Then Return 0.0
            ' With a first X of 10 and an offset of -10, this returns 0.
            Return _profile.First.X + _stationOffset
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            If _profile Is Nothing OrElse _profile.Count = 0 Then Return 0.0
            Return _profile.Last.X + _stationOffset
        End Get
    End Property

    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean Implements IProfileInfo.ShouldAdjustToZeroStationing
        Get
            Return True
        End Get
    End Property

    Public Sub SetStationingOffset(offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        ' Replaces the offset rather than adding to it: setting 5 and then 3 leaves 3.
        _stationOffset = offsetValue
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        If _profile Is Nothing Then Return Nothing
        ' AdjustStationing runs on the clone, never on _profile, so repeated calls do not compound
        ' the offset.
        Dim pf = _profile.Clone
        If _stationOffset <> 0 Then pf.AdjustStationing(_stationOffset)
        Return pf
    End Function

    Public Overrides Function ToString() As String
        Return "(" & Count.ToString & " Points)"
    End Function
End Class

Public Class InMemoryVolumeElevationInfo
    Implements IVolumeElevationInfo

    Private _table As Point2DCollection

    Public Sub New(table As Point2DCollection)
        _table = table
    End Sub

    Public Sub New(points As IList(Of Point2D))
        ' Wraps the given list in a new Point2DCollection.
        _table = New Point2DCollection(points)
    End Sub

    Public Overrides Function ToString() As String
        Return "(" & _table.Count.ToString & " Points)"
    End Function

    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        ' Returns the stored collection itself, so changes made by a caller are seen by later
        ' calls.
        Return _table
    End Function
End Class
