''' <summary>
''' Groups the starting elevation, the increment and the slice counts for building hydraulic tables.
''' </summary>
Public Structure HydraulicTableParameters
    Public StartingElevation, ElevationIncrement As Single
    Public VerticalSlices, LOBSlices, ChannelSlices, ROBSlices As Integer
End Structure
