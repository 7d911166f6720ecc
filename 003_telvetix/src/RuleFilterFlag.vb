''' <summary>
''' Bits combine with Or: DateRules Or TimeRules = 6.
''' </summary>
<Flags()>
Public Enum RuleFilterFlag
    LengthRules = 1
    DateRules = 2
    TimeRules = 4
    TSRecordRules = 8
    DateTimeRules = 16
    CalcLoopRules = 32
    LoopLength = 64
    Empty = 128
    'comprende sia period che multiperiod
    AbsenceLoopRules = 256
End Enum
