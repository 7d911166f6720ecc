''' <summary>
''' Shared shape for items typed by UserDeptType: numeric ids with a parent id, a full name, a
''' minimal flag, and calendar and absence lists with Fill methods that take a date range.
''' </summary>
Public Interface IUserDept
    Property num() As Integer
    ReadOnly Property type() As UserDeptType
    ReadOnly Property FullName() As String
    Property id() As Integer
    Property parent_id() As Integer
    Property IsMinimal() As Boolean
    Property Calendars() As List(Of TS_Calendar)
    Property Absences() As List(Of mdlData.UserSchedulesEx)
    Sub FillCalendars(ByVal dateStart As Date, ByVal DateEnd As Date)
    Sub FillAbsences(ByVal DateSTart As Date, ByVal DateEnd As Date)
End Interface
