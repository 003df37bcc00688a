''' <summary>
''' Each GetTable call returns a new, empty Point2DCollection.
''' </summary>
Public Class EmptyVolumeElevationInfo
    Implements IVolumeElevationInfo

    Public Function GetTable() As Point2DCollection Implements IVolumeElevationInfo.GetTable
        Return New Point2DCollection
    End Function

End Class
