'Variable State
Public Enum e_VariableState
    ''' <summary>
    ''' Starting at 1 leaves no member at 0, the value an unassigned e_VariableState holds.
    ''' </summary>
    empty = 1
    initial
    database
    device
    changed
    readerror
    writeerror
End Enum
