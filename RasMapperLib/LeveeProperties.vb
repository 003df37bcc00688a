''' <summary>
''' Holds public fields for left and right levees: an existence flag, M, station and elevation for
''' each side.
''' </summary>
Public Class LeveeProperties
    Public LeftExists As Boolean

    Public LeftM As Single

    Public LeftStation As Single

    Public LeftElevation As Single

    Public RightExists As Boolean

    Public RightM As Single

    Public RightStation As Single

    Public RightElevation As Single

End Class
