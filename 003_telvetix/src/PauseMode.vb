''' <summary>
''' fixed is 0 and therefore the default value.
''' </summary>
Public Enum PauseMode
    fixed
    flexible
End Enum
