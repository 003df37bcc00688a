''' <summary>
''' Enumerations for selection range, selection mode and the kind of selection event, including
''' alias values.
''' </summary>
Public Enum SelectionRange
    [SelectSingle]
    [SelectMultiple]
    ''' <summary>
    ''' FirstOnly has the same value as SelectSingle, so the two cannot be told apart at run time.
    ''' </summary>
    [FirstOnly] = SelectSingle
End Enum
Public Enum SelectionMode
    [SelectNew] = 0
    [Append] = 1
    [Toggle] = 2
    [Deselect] = 3
    ''' <summary>
    ''' Other names of SelectNew.
    ''' </summary>
    [Replace] = SelectNew
    [Set] = SelectNew
End Enum
Public Enum SelectionType
    Selected
    Deselected
    Opened
    Closed
    SubSelectionModified
End Enum
