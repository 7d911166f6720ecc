''' <summary>
''' DayOrdinario is 0 and therefore the default value.
''' </summary>
Public Enum AutoBreakContainerType
    DayOrdinario
    NightOrdinario
    DayStraordinario
    NightStraordinario
    ' the names the calculation engine uses: OT ordinary time, SR overtime (straordinario)
    OT_day = DayOrdinario
    OT_Night = NightOrdinario
    SR_Day = DayStraordinario
    SR_Night = NightStraordinario
End Enum
