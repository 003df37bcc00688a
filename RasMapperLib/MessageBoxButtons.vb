''' <summary>
''' Button sets and icon choices for a message box prompt.
''' </summary>
Public Enum MessageBoxButtons
    Ok
    OkCancel
    YesNo
    YesNoCancel
End Enum

Public Enum MessageBoxIcon
    Information
    Question
    Warning
    Error_
    Exclamation
End Enum
