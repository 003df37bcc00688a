''' <summary>
''' Whether times are relative to simulation start, absolute or processed.
''' </summary>
Public Enum TimeDataType
    SimulationStart
    Absolute
    Processed
End Enum
