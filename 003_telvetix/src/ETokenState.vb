''' <summary>
''' Token states; unset is 0, the value a new field of this type starts with.
''' </summary>
Public Enum ETokenState
    unset
    valid
    invalid
    expired
    demo
End Enum
