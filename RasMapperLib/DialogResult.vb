''' <summary>
''' Dialog answer codes, with an extra code for unimplemented actions.
''' </summary>
Public Enum DialogResult
    [Yes]
    [No]
    [Cancel]
    [NotImplemented]
End Enum
