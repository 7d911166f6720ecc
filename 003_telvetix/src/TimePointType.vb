''' <summary>
''' Kinds of time point, numbered from 1, so 0 matches no member.
''' </summary>
Public Enum TimePointType
    StartService = 1
    EndService = 2
    Record = 3
    PartialFlexStart = 4
    PartialFlexStop = 5
    StartDayHours = 6
    StartNightHours = 7
End Enum
