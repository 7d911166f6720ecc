''' <summary>
''' Three choices for where an automatic break is removed from: automatic, day or night.
''' </summary>
Public Enum AutoBreakRemoveFrom
    Auto
    Day
    Night
End Enum
