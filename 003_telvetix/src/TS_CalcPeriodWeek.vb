''' <summary>
''' One calendar week of a TS_CalcPeriod. Days runs from Monday at 0 to Sunday at 6; a slot stays
''' Nothing when the period has no day for it.
''' </summary>
Public Class TS_CalcPeriodWeek
    Public Days(6) As TS_CalcPeriodDay
    ''' <summary>
    ''' ISO 8601 number of the week the date given to the constructor falls in.
    ''' </summary>
    Public WeekNumber As Integer

    <Newtonsoft.Json.JsonConstructor>
    Public Sub New()
    End Sub

    Public Sub New(ByVal DayInWeek As Date)
        WeekNumber = GetIso8601WeekOfYear(DayInWeek)
    End Sub
End Class
