''' <summary>
''' Holds one user's punch records, split into days keyed by date and weeks keyed by ISO
''' week-numbering year and ISO week number.
''' </summary>
Public Class TS_CalcPeriod
    <Newtonsoft.Json.JsonConstructor>
    Public Sub New()
    End Sub

    Public Sub New(DateStart As Date, DateEnd As Date, User As TS_User, CalcOptions As TS_CalcOptions)
        Me.DateStart = DateStart : Me.DateEnd = DateEnd : Me.User = User : Me.CalcOptions = CalcOptions
        ' Setting DateStart and DateEnd above also sets the widened calculation bounds. The loop
        ' is inclusive, so a gap of 13 days creates 14 days. Because of Math.Abs, an end before
        ' the start still counts forward from CalcDateStart.
        For i = 0 To Math.Abs((CalcDateEnd.Date - CalcDateStart.Date).Days)
            GenareateDayAndWeek(CalcDateStart.AddDays(i).Date)
        Next
    End Sub

    ''' <summary>
    ''' Creates days and weeks only for the dates found in the records, and repeated dates are added
    ''' once. DateStart and DateEnd are not set.
    ''' </summary>
    Public Sub New(User As TS_User, Records As List(Of TS_Record), CalcOptions As TS_CalcOptions)
        Me.User = User : Me.CalcOptions = CalcOptions
        For Each Rec In Records
            GenareateDayAndWeek(Rec.Day)
        Next
    End Sub

    Private _DateStart As Date
    Private _DateEnd As Date
    Private _CalcDateStart As Date
    Private _CalcDateEnd As Date

    ''' <summary>
    ''' Moves back to the Monday of the week and then two more days. A date on a Wednesday therefore
    ''' gives the Saturday before that week's Monday.
    ''' </summary>
    Public Shared Function GetCalcDateStart(DateToUse As Date) As Date
        Return DateToUse.StartOfWeek(DayOfWeek.Monday).AddDays(-2)
    End Function

    Public Shared Function GetCalcDateEnd(DateToUse As Date) As Date
        ' Goes two days past the week's end as EndOfWeek defines it, so calculations see the days
        ' around the requested range.
        Return DateToUse.EndOfWeek.AddDays(2)
    End Function

    Public Property DateStart As Date
        Get
            Return _DateStart
        End Get
        Set(value As Date)
            _DateStart = value
            _CalcDateStart = GetCalcDateStart(_DateStart)
        End Set
    End Property
    Public Property DateEnd As Date
        Get
            Return _DateEnd
        End Get
        Set(value As Date)
            _DateEnd = value
            _CalcDateEnd = GetCalcDateEnd(_DateEnd)
        End Set
    End Property
    Public ReadOnly Property CalcDateStart As Date
        Get
            Return _CalcDateStart
        End Get
    End Property
    Public ReadOnly Property CalcDateEnd As Date
        Get
            Return _CalcDateEnd
        End Get
    End Property

    ''' <summary>
    ''' Builds the week key from the ISO year (the year of the week's Thursday) and week number with
    ''' no padding, so year 2024 and week 7 give "2024-7".
    ''' </summary>
    Private Sub GenareateDayAndWeek(CurrDate As Date)
        Dim CalcWeekID As String = (CurrDate.AddDays(3 - InternalDayOfWeek(CurrDate.DayOfWeek)).Year.ToString & "-" & GetIso8601WeekOfYear(CurrDate).ToString)
        ' A date already present is skipped completely, so both the day and its week slot keep
        ' their first objects.
        If Days.ContainsKey(CurrDate) = False Then
            Dim CalcDay As telvetix.TS_CalcPeriodDay = New TS_CalcPeriodDay(CurrDate, User)
            Me.Days.Add(CalcDay.Day, CalcDay)
            Dim CalcWeek As telvetix.TS_CalcPeriodWeek = Nothing
            If Weeks.ContainsKey(CalcWeekID) = False Then
                CalcWeek = New telvetix.TS_CalcPeriodWeek(CurrDate)
                Weeks.Add(CalcWeekID, CalcWeek)
                ' The slot index runs from Monday 0 to Sunday 6. A Sunday goes into slot 6 and a
                ' Wednesday into slot 2.
                CalcWeek.Days(InternalDayOfWeek(CalcDay.Day.DayOfWeek)) = CalcDay
                CalcDay.Week = CalcWeek
            Else
                CalcWeek = Weeks.Item(CalcWeekID)
                CalcWeek.Days(InternalDayOfWeek(CalcDay.Day.DayOfWeek)) = CalcDay
                CalcDay.Week = CalcWeek
            End If
        End If
    End Sub

    Public Sub PreProccess(ByRef Records As List(Of TS_Record), ByRef WorkCodeMan As TS_ProjectsManager, Optional Calendars As List(Of TS_Calendar) = Nothing, Optional Absences As List(Of UserSchedulesEx) = Nothing)
        ' Me.Records and the caller's list are the same list object, so the virtual records added
        ' below and the final sort both show up in each.
        Me.Records = Records
        ' Only records whose work code number is not 0 are grouped by day, so those with 0 skip
        ' the work-code check below.
        Dim RecordsByDay As Dictionary(Of Date, List(Of TS_Record)) = TS_CalcPeriod.FilterWorkcodesAndSetupRecords(Records, WorkCodeMan)
        Dim UserSchedulesSchedByDay As New Dictionary(Of Date, List(Of UserSchedulesExDay))
        If Absences IsNot Nothing Then
            For Each UserSch In Absences
                If UserSch.HasRecords Then
                    For Each SchedDay In UserSch.GenerateDaysForReport
                        UserSchedulesSchedByDay.IfExistsAdd(SchedDay.Giorno, New List(Of UserSchedulesExDay))
                        UserSchedulesSchedByDay.Item(SchedDay.Giorno).Add(SchedDay)
                    Next
                End If
            Next
        End If
        ' The order of steps matters: the timeline is set first, then absences, then work-code
        ' checks, and virtual records come last, because their test reads the absences computed
        ' just before.
        For Each CalcDay In Me.Days.Values
            If Calendars IsNot Nothing Then
                Dim ValidCal As TS_Calendar = Calendars.GetValid(CalcDay.Day)
                If ValidCal IsNot Nothing Then
                    If CalcDay.TimeLine Is Nothing Then ValidCal.GenerateTimeLine()
                    ' Each day gets its own clone of the weekday timeline, so changes to one day
                    ' leave the calendar's shared timeline untouched.
                    If ValidCal.TimeLines.Item(CalcDay.Day.DayOfWeek) IsNot Nothing Then CalcDay.TimeLine = ValidCal.TimeLines.Item(CalcDay.Day.DayOfWeek).Clone
                End If
            End If
            If UserSchedulesSchedByDay.ContainsKey(CalcDay.Day) Then
                For Each Sched In UserSchedulesSchedByDay(CalcDay.Day)
                    CalcDay.CalculatedAbsences.Add(Sched.CalculateAbsance(CalcDay))
                Next
            End If
            If RecordsByDay.ContainsKey(CalcDay.Day) Then
                For Each Rec In RecordsByDay.Item(CalcDay.Day)
                    ' Records with a work code the user may not use are marked invalid and kept on
                    ' the day's invalid list. Accepted records run the pre-process hook.
                    If WorkCodeMan.CheckWorkCode(Rec.WorkCode, User) = True Then
                        WorkCodeMan.RaiseWorkCodeHook(Rec, CalcDay, WorkCodeHooks.PreProcess)
                        If Rec.WorkCode.WriteMessages Then CalcDay.Observations.WorkCodeMessages.Add(Rec.WorkCode.OutputFullTitle)
                    Else
                        Rec.ChangeRecordState(RecordStateUpdate.InvalidForWorkCode)
                        CalcDay.AddInvalidRecord(Rec)
                    End If
                Next
            End If
            ' Virtual punches are generated only when a timeline exists and there is no whole-day
            ' absence.
            If CalcDay.TimeLine IsNot Nothing And CalcDay.CalculatedAbsences.Any(Function(ab) ab.type = DayTypeExSched.TuttoGiorno) = False Then
                For Each TimeP In CalcDay.TimeLine.TimePoints
                    If TimeP.PauseNoPunchReqiuerd Then
                        Records.Add(TimeP.GenerateVirutalRecord(CalcDay.Day))
                    ElseIf TimeP.Precision = TimePrecision.max_correction AndAlso (TimeP.Type = TimePointType.StartService Or TimeP.Type = TimePointType.EndService) Then
                        ' When there is a partial-hours absence with a positive amount, a
                        ' max_correction start or end point is switched to fill_and_flip before
                        ' its record is generated.
                        If CalcDay.CalculatedAbsences.Any(Function(ab) ab.type = DayTypeExSched.Ore AndAlso ab.Amount > 0) Then TimeP.Precision = TimePrecision.fill_and_flip
                        Records.Add(TimeP.GenerateVirutalRecord(CalcDay.Day))
                    ElseIf (TimeP.Precision = TimePrecision.fill_records Or TimeP.Precision = TimePrecision.fill_and_flip) AndAlso TimeP.Type = TimePointType.EndService Then
                        Records.Add(TimeP.GenerateVirutalRecord(CalcDay.Day))
                    End If
                Next
            End If
        Next
        RecordsByDay = Nothing
        ' The virtual records were appended at the end of the list, so sorting puts them in time
        ' order among the real punches.
        SortAndOrderRecords(Records)
        _PreProccessed = True
    End Sub

    Private Sub SortAndOrderRecords(ByRef Records As List(Of TS_Record))
        If Records Is Nothing Then Throw New Exception("Records is null, please inizialize and fill before using this method")
        If Records.Count = 0 Then Exit Sub
        ' Sorts by corrected time. At equal times, a Standard record comes before an AutoOut one,
        ' and otherwise IN comes before OUT. For example, an OUT and an IN at the same time give
        ' IN first. Ties that return 0 may change order, because List.Sort is not stable.
        Records.Sort(Function(x As TS_Record, y As TS_Record)
                         Dim RetVal As Integer
                         If x.Corrections.logTime > y.Corrections.logTime Then
                             RetVal = 1
                         ElseIf x.Corrections.logTime < y.Corrections.logTime Then
                             RetVal = -1
                         ElseIf x.Corrections.logTime = y.Corrections.logTime Then
                             If x.RecordState = RecordSource.AutoOut And y.RecordState = RecordSource.Standard Then
                                 RetVal = 1
                             ElseIf x.RecordState = RecordSource.Standard And y.RecordState = RecordSource.AutoOut Then
                                 RetVal = -1
                             ElseIf x.Corrections.logAction = ts_directions.IN And y.Corrections.logAction = ts_directions.OUT Then
                                 RetVal = -1
                             ElseIf x.Corrections.logAction = ts_directions.OUT And y.Corrections.logAction = ts_directions.IN Then
                                 RetVal = 1
                             Else
                                 RetVal = 0
                             End If
                         Else
                             RetVal = 0
                         End If
                         Return RetVal
                     End Function)
    End Sub

    Public Shared Function FilterWorkcodesAndSetupRecords(ByRef records As List(Of TS_Record), WorkCodeMan As TS_ProjectsManager, Optional RemoveSeconds As Boolean = True) As Dictionary(Of Date, List(Of TS_Record))
        Dim ReturnDict As New Dictionary(Of Date, List(Of TS_Record))
        For Each Rec In records
            If Rec.WorkCode Is Nothing Then
                ' A record without a work code gets a clone of the manager's code for its logCode,
                ' so changes made per record do not touch the shared definition.
                Rec.WorkCode = WorkCodeMan.GetWorkcode(Rec.logCode).Clone(Rec)
            End If
            ' A record invalid for service is marked but still grouped, so it still reaches the
            ' per-day work-code check.
            If Rec.WorkCode.ValidForService = False Then Rec.ChangeRecordState(RecordStateUpdate.InvalidForWorkCode)
            If Rec.WorkCode.Number <> 0 Then
                If ReturnDict.ContainsKey(Rec.Day) = False Then ReturnDict.Add(Rec.Day, New List(Of TS_Record))
                ReturnDict.Item(Rec.Day).Add(Rec)
            End If
        Next
        Return ReturnDict
    End Function

    Private Function InternalDayOfWeek(Dow As DayOfWeek) As Integer
        ' Turns the .NET numbering, where Sunday is 0, into a week that starts on Monday: Monday 0
        ' through Saturday 5, and Sunday 6.
        If Dow = DayOfWeek.Sunday Then
            Return 6
        Else
            Return Dow - 1
        End If
    End Function

    Public Shared Operator =(CalcPeriodOne As TS_CalcPeriod, CalcPeriodTwo As TS_CalcPeriod) As Boolean
        If CalcPeriodOne.Days.Count <> CalcPeriodTwo.Days.Count Then Return False
        Dim RecInd As Integer = 0
        ' Records are compared in list order on calculation state, time and direction, so two
        ' periods are equal only if their record lists are also in the same order.
        If CalcPeriodOne.Records.Count <> CalcPeriodTwo.Records.Count Then Return False
        Dim IsEquelRec As Boolean = True
        For Each Rec In CalcPeriodOne.Records
            Dim Rec2 As TS_Record = CalcPeriodTwo.Records(RecInd)
            If Rec.Corrections.CalculationState <> Rec2.Corrections.CalculationState Then
                IsEquelRec = False
            End If
            If Rec.Corrections.logTime <> Rec2.Corrections.logTime Then
                IsEquelRec = False
            End If
            If Rec.Corrections.logAction <> Rec2.Corrections.logAction Then
                IsEquelRec = False
            End If
            If IsEquelRec = False Then Return False
            RecInd = RecInd + 1
        Next
        For Each kvp In CalcPeriodOne.Days
            Dim TimeKey As Date = kvp.Key
            Dim TSCalcPeriodDayFrst As TS_CalcPeriodDay = kvp.Value
            If CalcPeriodTwo.Days.ContainsKey(TimeKey) = False Then Return False
            Dim TSCalcPeriodDaySeco As TS_CalcPeriodDay = CalcPeriodTwo.Days.Item(TimeKey)
            ' Days are matched by date and then compared with TS_CalcPeriodDay's own inequality
            ' operator.
            If TSCalcPeriodDayFrst <> TSCalcPeriodDaySeco Then Return False
        Next
        Return True
    End Operator

    Public Shared Operator <>(CalcPeriodOne As TS_CalcPeriod, CalcPeriodTwo As TS_CalcPeriod) As Boolean
        Return Not CalcPeriodOne = CalcPeriodTwo
    End Operator

    Public User As TS_User
    Public Records As List(Of TS_Record)
    Public Days As New Dictionary(Of Date, TS_CalcPeriodDay)
    Private _PreProccessed As Boolean = False
    ''' <summary>
    ''' Becomes True only at the end of PreProccess, after the records have been sorted.
    ''' </summary>
    Public ReadOnly Property IsPreProccesed
        Get
            Return _PreProccessed
        End Get
    End Property
    ''' <summary>
    ''' The key is the ISO year and week number joined by a hyphen, as built in GenareateDayAndWeek.
    ''' </summary>
    Public Weeks As New Dictionary(Of String, TS_CalcPeriodWeek)
    Public CalcOptions As telvetix.TS_CalcOptions = Nothing
End Class

Public Class UserProccessedEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Carries a progress count: the total number of users and the number processed so far.
    ''' </summary>
    Public Sub New(UsersCount_ As Integer, UsersProccessed_ As Integer)
        Me.UsersCount = UsersCount_ : Me.UsersProccessed = UsersProccessed_
    End Sub
    Public UsersCount As Integer
    Public UsersProccessed As Integer
End Class
