''' <summary>
''' Marks a period as either service time or a break.
''' </summary>
Public Enum PeriodType
    Service
    Break
End Enum
