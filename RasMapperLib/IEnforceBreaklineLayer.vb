''' <summary>
''' Const strings for column names in PointFeatureLayer
''' </summary>
''' <remarks></remarks>
Public Interface IEnforceBreaklineLayer

    ''' <summary>
    ''' Each setting exposes a pair of names, a column name and a disk name. Keep each pair
    ''' together when adding settings.
    ''' </summary>
    ReadOnly Property NearSpacingColumnName() As String

    ReadOnly Property NearSpacingDiskName() As String

    ReadOnly Property FarSpacingColumnName() As String

    ReadOnly Property FarSpacingDiskName() As String

    ReadOnly Property NearRepeatsColumnName() As String

    ReadOnly Property NearRepeatsDiskName() As String

End Interface
