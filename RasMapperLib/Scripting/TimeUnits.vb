' Time unit codes for scripting, with zero meaning no unit.
Namespace Scripting
    Public Enum TimeUnits
        None = 0
        Hours = 1
        Days = 2
    End Enum
End Namespace
