''' <summary>
''' Two-valued choice of whether day or night hours take precedence.
''' </summary>
Public Enum DayOrNightPrecedence
    Day
    Night
End Enum
