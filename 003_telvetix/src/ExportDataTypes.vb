''' <summary>
''' Plain sequential codes from 1 to 12, not flags, so they cannot be combined.
''' </summary>
Public Enum ExportDataTypes
    'User data
    User = 1

    'Detail data
    Record = 2

    'SE free
    Custom = 3
    'Calendario persona
    Calander = 4
    AbsenceDay = 5
    CalcCalendar = 6
    Period = 7
    AllLoops = 8
    'Multi periods
    AbsencePeriod = 9
    CalcRecords = 10
    'Special static
    [Static] = 11
    'Multi period
    AbsencePeriodGroup = 12

End Enum
