' Elevation edit modes, each tagged with the name it is stored under.
Imports Utility.Extensions

Public Enum ElevationModificationType
    <DiskName("SetValue")> SetValue
    <DiskName("SetIfHigher")> TakeHigher
    <DiskName("SetIfLower")> TakeLower
    <DiskName("Add")> AddValue
End Enum
