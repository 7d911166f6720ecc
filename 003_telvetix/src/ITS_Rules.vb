''' <summary>
''' Exposes the calendars and calculation settings that a timesheet rule set works from.
''' </summary>
Public Interface ITS_Rules
    Property Calendars() As List(Of TS_Calendar)
    Property CalculationOptions() As TS_CalculationSettings

End Interface
