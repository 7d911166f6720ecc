''' <summary>
''' One day of one user in a TS_CalcPeriod: the timeline planned for it, the presences and
''' absences found on it and the minutes the engine books on it. Every counter is in minutes; the
''' Day and Night parts split a total at the night band of TS_CalcOptions.
''' </summary>
Public Class TS_CalcPeriodDay
    Public Day As Date
    Public User As TS_User
    Public Week As TS_CalcPeriodWeek
    ''' <summary>
    ''' The timeline of the calendar valid on this day, or Nothing when no timetable applies.
    ''' </summary>
    Public TimeLine As TS_TimeLine
    ''' <summary>
    ''' Entrance and exit pairs accepted by the validation, in the order they were paired.
    ''' </summary>
    Public Presenses As New List(Of TS_Presence)
    Public CalculatedAbsences As New List(Of mdlData.CalcAbsence)
    ''' <summary>
    ''' Punches of this day the validation rejected; each is listed once.
    ''' </summary>
    Public InvalidRecords As New List(Of TS_Record)
    Public Observations As TS_CalcPeriodDayObservations
    ''' <summary>
    ''' Set when a whole-day absence justifies the day.
    ''' </summary>
    Public DayCompleteJustifed As Boolean = False

    ''' <summary>Scheduled time of the day.</summary>
    Public CalandarTime As Integer
    ''' <summary>Justified absence.</summary>
    Public AbsenceG As Integer
    ''' <summary>Unjustified absence.</summary>
    Public AbsenceNG As Integer
    ''' <summary>Break time the day's automatic breaks took off.</summary>
    Public Pause As Integer
    ''' <summary>Punched time, whatever the schedule says.</summary>
    Public ServiceTimeDay As Integer
    Public ServiceTimeNight As Integer
    ''' <summary>Punched time inside the schedule, up to the scheduled service.</summary>
    Public Ordinary_Day As Integer
    Public Ordinary_Night As Integer
    ''' <summary>Punched time beyond the schedule.</summary>
    Public OverTime_Day As Integer
    Public Overtime_Night As Integer
    ''' <summary>The part of the overtime punched inside scheduled service (beyond its total).</summary>
    Public OverTime_Day_InsideService As Integer
    Public OverTime_Night_InsideService As Integer
    ''' <summary>Overtime over the daily or weekly cap, no longer counted as overtime.</summary>
    Public DiscardedOverTimeDayTime As Integer
    Public DiscardedOverTimeNightTime As Integer
    ''' <summary>Time outside the schedule taken as partial flexibility.</summary>
    Public PartialFlexDay As Integer
    Public PartialFlexNight As Integer
    ''' <summary>Time outside the schedule taken as ordinary by full flexibility.</summary>
    Public FlexServiceUsed As Integer

    <Newtonsoft.Json.JsonConstructor>
    Public Sub New()
        Observations = New TS_CalcPeriodDayObservations(Me)
    End Sub

    Public Sub New(ByVal Day As Date, ByVal User As TS_User)
        Me.New()
        Me.Day = Day.Date
        Me.User = User
    End Sub

    Public ReadOnly Property OrdinaryTotal As Integer
        Get
            Return Ordinary_Day + Ordinary_Night
        End Get
    End Property

    Public ReadOnly Property OverTime_Total As Integer
        Get
            Return OverTime_Day + Overtime_Night
        End Get
    End Property

    Public ReadOnly Property ServiceTotal As Integer
        Get
            Return ServiceTimeDay + ServiceTimeNight
        End Get
    End Property

    ''' <summary>
    ''' Full-flexibility allowance of the day: time outside the schedule that still counts as
    ''' ordinary. 0 without a timeline.
    ''' </summary>
    Public ReadOnly Property FullFlexMax As Integer
        Get
            If TimeLine Is Nothing Then Return 0
            Return TimeLine.DayFlexibilityProperties.MaxFlexibility
        End Get
    End Property

    ''' <summary>
    ''' Partial-flexibility allowance of the day (0 unless the timeline is partially flexible).
    ''' </summary>
    Public ReadOnly Property PartialFlexMax As Integer
        Get
            If TimeLine Is Nothing Then Return 0
            Return TimeLine.MaxPartialFlexibility
        End Get
    End Property

    Public ReadOnly Property IsPartialFlexMaxed As Boolean
        Get
            Return PartialFlexDay + PartialFlexNight >= PartialFlexMax
        End Get
    End Property

    ''' <summary>
    ''' The nominal value of the day within a weekly-flexible timetable (what an absence or the
    ''' weekly balance is measured against); 0 on any other day.
    ''' </summary>
    Public ReadOnly Property DayAbsenceValue_ForWeeklyFlexibilityOnly As Integer
        Get
            If TimeLine Is Nothing OrElse TimeLine.Flexibility <> TimeFlexibility.full_weekly Then Return 0
            Return TimeLine.DayFlexibilityProperties.AbsenceValue
        End Get
    End Property

    ''' <summary>
    ''' Whether the day's work starts in day hours: taken from its earliest presence, True when it
    ''' has none. Totals to be cut are taken from the other band first.
    ''' </summary>
    Public ReadOnly Property StartsDuringDay As Boolean
        Get
            If Presenses.Count = 0 Then Return True
            Return Presenses.OrderBy(Function(p) p.EntranceRecord.Corrections.logTime).First.StartsDuringDay
        End Get
    End Property

    Public Sub AddInvalidRecord(ByVal Record As TS_Record)
        If Not InvalidRecords.Contains(Record) Then InvalidRecords.Add(Record)
    End Sub

    ''' <summary>
    ''' Two days are equal when they are the same date with the same totals.
    ''' </summary>
    Public Shared Operator =(ByVal DayOne As TS_CalcPeriodDay, ByVal DayTwo As TS_CalcPeriodDay) As Boolean
        If DayOne Is Nothing OrElse DayTwo Is Nothing Then Return DayOne Is DayTwo
        Return DayOne.Day = DayTwo.Day AndAlso
            DayOne.CalandarTime = DayTwo.CalandarTime AndAlso
            DayOne.AbsenceG = DayTwo.AbsenceG AndAlso
            DayOne.AbsenceNG = DayTwo.AbsenceNG AndAlso
            DayOne.Pause = DayTwo.Pause AndAlso
            DayOne.ServiceTimeDay = DayTwo.ServiceTimeDay AndAlso
            DayOne.ServiceTimeNight = DayTwo.ServiceTimeNight AndAlso
            DayOne.Ordinary_Day = DayTwo.Ordinary_Day AndAlso
            DayOne.Ordinary_Night = DayTwo.Ordinary_Night AndAlso
            DayOne.OverTime_Day = DayTwo.OverTime_Day AndAlso
            DayOne.Overtime_Night = DayTwo.Overtime_Night AndAlso
            DayOne.DiscardedOverTimeDayTime = DayTwo.DiscardedOverTimeDayTime AndAlso
            DayOne.DiscardedOverTimeNightTime = DayTwo.DiscardedOverTimeNightTime AndAlso
            DayOne.PartialFlexDay = DayTwo.PartialFlexDay AndAlso
            DayOne.PartialFlexNight = DayTwo.PartialFlexNight AndAlso
            DayOne.FlexServiceUsed = DayTwo.FlexServiceUsed AndAlso
            DayOne.Presenses.Count = DayTwo.Presenses.Count
    End Operator

    Public Shared Operator <>(ByVal DayOne As TS_CalcPeriodDay, ByVal DayTwo As TS_CalcPeriodDay) As Boolean
        Return Not DayOne = DayTwo
    End Operator
End Class

''' <summary>
''' Notes on one calculated day: what the work codes did to it, and the messages the validation
''' left on its punches.
''' </summary>
Public Class TS_CalcPeriodDayObservations
    Public Parent As TS_CalcPeriodDay
    Public WorkCodeMessages As New List(Of String)
    Public RecordMessages As New List(Of String)

    <Newtonsoft.Json.JsonConstructor>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Parent As TS_CalcPeriodDay)
        Me.Parent = Parent
    End Sub

    ''' <summary>
    ''' Collects, in time order, the correction messages of the day's paired and rejected punches.
    ''' Earlier results are replaced, so running it again does not repeat them.
    ''' </summary>
    Public Sub LoadMessagesFromRecords()
        RecordMessages.Clear()
        If Parent Is Nothing Then Exit Sub
        Dim Records As New List(Of TS_Record)
        For Each Presence In Parent.Presenses
            Records.Add(Presence.EntranceRecord)
            Records.Add(Presence.ExitRecord)
        Next
        Records.AddRange(Parent.InvalidRecords)
        For Each Rec In Records.Distinct.OrderBy(Function(r) r.Corrections.logTime)
            If Not String.IsNullOrEmpty(Rec.Corrections.Message) Then RecordMessages.Add(Rec.Corrections.Message)
        Next
    End Sub
End Class
