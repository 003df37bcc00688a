''' <summary>
''' Which editing action the mouse is currently hovering over.
''' </summary>
Public Enum MouseHoverState
    None
    AddNew
    Insert
    Move
    Scale
    Rotate
End Enum
