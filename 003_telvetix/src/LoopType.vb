''' <summary>
''' Values are powers of two, so loop kinds combine with Or. Custom = 0 is the empty set.
''' </summary>
<Flags()>
Public Enum LoopType
    Custom = 0
    Day = 1
    Record = 2
    User = 4
    Calander = 8
    AbsenceDay = 16
    CalcCalendar = 32
    AbsencePeriod = 64
    CalcRecords = 128
    AbsencePeriodGroup = 256
    ' Marker put in a loop's filter data: the loop then runs once, on a placeholder.
    AllFiltered = 512
End Enum
