''' <summary>
''' Checkbox states, with None first so it takes the value zero.
''' </summary>
Friend Enum CheckBoxState
    None
    [Unchecked]
    [Checked]
    [Indeterminate]
End Enum
