''' <summary>
''' Lists the three ways an arrival-time calculation can pick its starting time.
''' </summary>
Public Enum ArrivalStartModes
    AtBeginning
    UseSimTime
    UseAbsDateTime
End Enum
