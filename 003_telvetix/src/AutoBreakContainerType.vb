''' <summary>
''' DayOrdinario is 0 and therefore the default value.
''' </summary>
Public Enum AutoBreakContainerType
    DayOrdinario
    NightOrdinario
    DayStraordinario
    NightStraordinario
End Enum
