''' <summary>
''' The record sources of the loops (FilterDelegates). Each filter receives the users of the export
''' (ObjData), the current items of the enclosing loops, outermost first (FilterData, Nothing for a
''' top-level loop), and the loop to fill. What a loop yields: User a SmartExportUser, Day a Date,
''' Record and CalcRecords a TS_Record, CalcCalendar a TS_CalcPeriodDay, AbsenceDay a
''' UserSchedulesExDay, AbsencePeriod and AbsencePeriodGroup a List(Of Object) holding the user and
''' the absence record or AbsenceGroup. The enclosing items narrow the result: a user to that user's
''' data, a day (a Date, a calculated day, a record or an absence day) to that day. Under a padding
''' item (a bare Object added for the minimum number of rounds) a loop finds nothing.
''' </summary>
Partial Public Class SmartExportManager

#Region "Filters"
    ''' <summary>
    ''' Days of the export period, DateStart to DateEnd inclusive, as the Day loop runs them.
    ''' </summary>
    Private Function PeriodFilterDataQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Return PeriodDays()
    End Function

    ''' <summary>
    ''' Every user of the export, in the order they were read.
    ''' </summary>
    Private Function UserFilterDataQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AllUsers(ObjData).Cast(Of Object).ToList
    End Function

    ''' <summary>
    ''' Absence periods of the enclosing user.
    ''' </summary>
    Private Function SourceUserFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), Nothing)
    End Function

    ''' <summary>
    ''' Absence periods of the enclosing user that cover the day of the enclosing record.
    ''' </summary>
    Private Function SourceUserRecordFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Dim Rec As TS_Record = ContextItem(Of TS_Record)(FilterData)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), If(Rec Is Nothing, CType(Nothing, Date?), Rec.logTime.Date))
    End Function

    ''' <summary>
    ''' Absence periods of the enclosing user that cover the enclosing day.
    ''' </summary>
    Private Function SourceUserDayFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Absence periods of the enclosing user that cover the enclosing day; the record, inside the
    ''' day, lies on that same day.
    ''' </summary>
    Private Function SourceUserRecordDayFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Absence periods of every user that cover the enclosing day.
    ''' </summary>
    Private Function SourceDayFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, AllUsers(ObjData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Source records of every user on the enclosing day.
    ''' </summary>
    Private Function SourceDayRecordFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return SourceRecords(AllUsers(ObjData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Under a day: the users (User loop), or the enclosing user's absence periods covering the day
    ''' (AbsencePeriod, AbsencePeriodGroup) or absence days on it (AbsenceDay).
    ''' </summary>
    Private Function SourceDayUserFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Select Case SeLoop.DataType
            Case LoopType.User
                Return AllUsers(ObjData).Cast(Of Object).ToList
            Case LoopType.AbsenceDay
                Return AbsenceDays(ContextUsers(ObjData, FilterData), ContextDay(FilterData))
            Case LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup
                Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), ContextDay(FilterData))
            Case Else
                Return FilterByLoopType(ObjData, FilterData, SeLoop)
        End Select
    End Function

    ''' <summary>
    ''' Source records of the enclosing user on the enclosing day.
    ''' </summary>
    Private Function SourceDayUserRecordFilterDataAssences(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return SourceRecords(ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Calculated days of the enclosing user inside the export period, only the enclosing day's
    ''' when there is one.
    ''' </summary>
    Private Function CalcCalFilterQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return CalcDays(ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Calculated records of the enclosing calculated day: its paired records, and with the
    ''' inclusion rules the rejected and the generated ones. Without a calculated day, the enclosing
    ''' user's calculated records of the enclosing day.
    ''' </summary>
    Private Function CalcCalAllDataFilterQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return CalcRecords(ContextUsers(ObjData, FilterData), FilterData, SeLoop)
    End Function

    ''' <summary>
    ''' Absence periods of the user of the enclosing calculated day that cover that day.
    ''' </summary>
    Private Function CalcCalUsAbsenceFilterQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Absence days of the user of the enclosing calculated day on that day.
    ''' </summary>
    Private Function CalcCalUsAbsenceDayFilterQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsenceDays(ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Groups of consecutive absences with the same code of the enclosing user; under a day, only
    ''' the groups covering it.
    ''' </summary>
    Private Function CalcCalUserAbsencePeriodFilterQuery(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        If ContextHasPlaceholder(FilterData) Then Return New List(Of Object)
        Return AbsencePeriods(SeLoop, ContextUsers(ObjData, FilterData), ContextDay(FilterData))
    End Function

    ''' <summary>
    ''' Source for a chain of loops that has no entry in FilterDelegates: picked by the loop's own
    ''' kind, narrowed by whatever user and day the enclosing loops give.
    ''' </summary>
    Private Function FilterByLoopType(ObjData As Object, FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Select Case SeLoop.DataType
            Case LoopType.Day
                Return PeriodFilterDataQuery(ObjData, FilterData, SeLoop)
            Case LoopType.User
                Return UserFilterDataQuery(ObjData, FilterData, SeLoop)
            Case LoopType.Record
                Return SourceDayUserRecordFilterDataAssences(ObjData, FilterData, SeLoop)
            Case LoopType.CalcCalendar
                Return CalcCalFilterQuery(ObjData, FilterData, SeLoop)
            Case LoopType.CalcRecords
                Return CalcCalAllDataFilterQuery(ObjData, FilterData, SeLoop)
            Case LoopType.AbsenceDay
                Return CalcCalUsAbsenceDayFilterQuery(ObjData, FilterData, SeLoop)
            Case LoopType.AbsencePeriod
                Return CalcCalUsAbsenceFilterQuery(ObjData, FilterData, SeLoop)
            Case LoopType.AbsencePeriodGroup
                Return CalcCalUserAbsencePeriodFilterQuery(ObjData, FilterData, SeLoop)
            Case Else
                Return New List(Of Object)
        End Select
    End Function
#End Region

#Region "Filter context"
    Private Shared Function AllUsers(ObjData As Object) As List(Of SmartExportUser)
        If TypeOf ObjData Is IEnumerable(Of SmartExportUser) Then
            Return CType(ObjData, IEnumerable(Of SmartExportUser)).Where(Function(u) u IsNot Nothing).ToList
        End If
        Return New List(Of SmartExportUser)
    End Function

    ''' <summary>
    ''' True when an enclosing loop is on a padding round, a bare Object with no data.
    ''' </summary>
    Private Shared Function ContextHasPlaceholder(FilterData As List(Of Object)) As Boolean
        If FilterData Is Nothing Then Return False
        Return FilterData.Any(Function(x) x IsNot Nothing AndAlso x.GetType Is GetType(Object))
    End Function

    ''' <summary>
    ''' The innermost enclosing item of type T, or Nothing.
    ''' </summary>
    Private Shared Function ContextItem(Of T As Class)(FilterData As List(Of Object)) As T
        If FilterData Is Nothing Then Return Nothing
        For i As Integer = FilterData.Count - 1 To 0 Step -1
            If TypeOf FilterData(i) Is T Then Return CType(FilterData(i), T)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The user the enclosing loops stand on: the innermost user, the user an absence item holds,
    ''' or the owner of an enclosing calculated day or record. Nothing when they give none.
    ''' </summary>
    Private Shared Function ContextUser(Users As List(Of SmartExportUser), FilterData As List(Of Object)) As SmartExportUser
        If FilterData Is Nothing Then Return Nothing
        For i As Integer = FilterData.Count - 1 To 0 Step -1
            Dim Item As Object = FilterData(i)
            If TypeOf Item Is SmartExportUser Then
                Return CType(Item, SmartExportUser)
            ElseIf TypeOf Item Is List(Of Object) Then
                Dim Pair As List(Of Object) = CType(Item, List(Of Object))
                If Pair.Count > 0 AndAlso TypeOf Pair(0) Is SmartExportUser Then Return CType(Pair(0), SmartExportUser)
            ElseIf TypeOf Item Is TS_CalcPeriodDay AndAlso CType(Item, TS_CalcPeriodDay).User IsNot Nothing Then
                Dim Id As Integer = CType(Item, TS_CalcPeriodDay).User.idUser
                Return Users.FirstOrDefault(Function(u) u.User IsNot Nothing AndAlso u.User.idUser = Id)
            ElseIf TypeOf Item Is TS_Record Then
                Dim Id As Integer = CType(Item, TS_Record).idUser
                Return Users.FirstOrDefault(Function(u) u.User IsNot Nothing AndAlso u.User.idUser = Id)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The enclosing user alone, or every user when the enclosing loops give none.
    ''' </summary>
    Private Shared Function ContextUsers(ObjData As Object, FilterData As List(Of Object)) As List(Of SmartExportUser)
        Dim Users As List(Of SmartExportUser) = AllUsers(ObjData)
        Dim U As SmartExportUser = ContextUser(Users, FilterData)
        If U IsNot Nothing Then Return New List(Of SmartExportUser) From {U}
        Return Users
    End Function

    ''' <summary>
    ''' The day of the innermost enclosing item that has one, or Nothing.
    ''' </summary>
    Private Shared Function ContextDay(FilterData As List(Of Object)) As Date?
        If FilterData Is Nothing Then Return Nothing
        For i As Integer = FilterData.Count - 1 To 0 Step -1
            Dim Item As Object = FilterData(i)
            If TypeOf Item Is Date Then
                Return CDate(Item).Date
            ElseIf TypeOf Item Is TS_CalcPeriodDay Then
                Return CType(Item, TS_CalcPeriodDay).Day.Date
            ElseIf TypeOf Item Is TS_Record Then
                Return CType(Item, TS_Record).logTime.Date
            ElseIf TypeOf Item Is mdlData.UserSchedulesExDay Then
                Return CType(Item, mdlData.UserSchedulesExDay).Giorno.Date
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function OnDay(Value As Date, Day As Date?) As Boolean
        Return Not Day.HasValue OrElse Value.Date = Day.Value
    End Function

    ''' <summary>
    ''' True when the loop, or a loop it sits in, carries the rule RuleID switched on.
    ''' </summary>
    Private Shared Function LoopRuleValid(SeLoop As SE_Loop, RuleID As Integer) As Boolean
        Dim L As SE_Loop = SeLoop
        While L IsNot Nothing
            If L.Rules IsNot Nothing AndAlso L.Rules.Any(Function(r) r.RuleID = RuleID AndAlso r.Valid) Then Return True
            L = L.LoopParent
        End While
        Return False
    End Function
#End Region

#Region "Filter sources"
    Private Function PeriodDays() As List(Of Object)
        Dim Days As New List(Of Object)
        For I As Integer = 0 To (DateEnd.Date - DateStart.Date).Days
            Days.Add(DateStart.Date.AddDays(I))
        Next
        Return Days
    End Function

    Private Shared Function SourceRecords(Users As List(Of SmartExportUser), Day As Date?) As List(Of Object)
        Dim Result As New List(Of Object)
        For Each U In Users
            If U.RawRecords Is Nothing Then Continue For
            Result.AddRange(U.RawRecords.Where(Function(r) OnDay(r.logTime, Day)))
        Next
        Return Result
    End Function

    Private Shared Function CalcDays(Users As List(Of SmartExportUser), Day As Date?) As List(Of Object)
        Dim Result As New List(Of Object)
        For Each U In Users
            If U.CalculatedDaysInPeriod Is Nothing Then Continue For
            Result.AddRange(U.CalculatedDaysInPeriod.Where(Function(d) OnDay(d.Day, Day)).OrderBy(Function(d) d.Day))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Rule 6 (IncRecInv) lets in the records the calculation left unpaired or rejected (the day's
    ''' rejected records, though taken out of the calculation), rule 7 (IncRecGen) the records the
    ''' calculation generated; both are left out otherwise.
    ''' </summary>
    Private Shared Function CalcRecords(Users As List(Of SmartExportUser), FilterData As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim WithInvalid As Boolean = LoopRuleValid(SeLoop, 6)
        Dim WithGenerated As Boolean = LoopRuleValid(SeLoop, 7)
        Dim Candidates As New List(Of TS_Record)
        Dim Rejected As New List(Of TS_Record)
        Dim CalcDay As TS_CalcPeriodDay = ContextItem(Of TS_CalcPeriodDay)(FilterData)
        If CalcDay IsNot Nothing Then
            For Each P In CalcDay.Presenses
                If P.EntranceRecord IsNot Nothing Then Candidates.Add(P.EntranceRecord)
                If P.ExitRecord IsNot Nothing Then Candidates.Add(P.ExitRecord)
            Next
            Rejected.AddRange(CalcDay.InvalidRecords)
            Candidates.AddRange(CalcDay.InvalidRecords)
        Else
            Dim Day As Date? = ContextDay(FilterData)
            For Each U In Users
                If U.Records Is Nothing Then Continue For
                Candidates.AddRange(U.Records.Where(Function(r) OnDay(r.logTime, Day)))
            Next
        End If
        Dim Result As New List(Of Object)
        For Each R In Candidates.Distinct.OrderBy(Function(x) x.logTime).ThenBy(Function(x) x.logAction)
            If Not R.hasCorrections OrElse (R.hasRemove AndAlso Not Rejected.Contains(R)) Then Continue For
            Dim IsInvalid As Boolean = Rejected.Contains(R) OrElse R.Corrections.CalculationState = RecordCalculationState.Pending
            Dim IsGenerated As Boolean = R.RecordState = RecordSource.VirtualCalendar OrElse R.RecordState = RecordSource.VirtualWorkcode OrElse
                R.Corrections.Action = RecordCorrectionAction.Generated
            If IsInvalid AndAlso Not WithInvalid Then Continue For
            If IsGenerated AndAlso Not WithGenerated Then Continue For
            Result.Add(R)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' One item per day of each absence of the users inside the export period (and on Day, when
    ''' given), in day order.
    ''' </summary>
    Private Function AbsenceDays(Users As List(Of SmartExportUser), Day As Date?) As List(Of Object)
        Dim Result As New List(Of Object)
        For Each U In Users
            If U.Absences Is Nothing Then Continue For
            Dim Days As New List(Of mdlData.UserSchedulesExDay)
            For Each Ex In U.Absences
                Days.AddRange(Ex.GenerateDaysForReport.Where(Function(d) d.Giorno.Date >= DateStart.Date AndAlso d.Giorno.Date <= DateEnd.Date AndAlso OnDay(d.Giorno, Day)))
            Next
            Result.AddRange(Days.OrderBy(Function(d) d.Giorno))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The users' absence periods (or groups, for an AbsencePeriodGroup loop) as
    ''' SmartExportMethods.FilterAbsencePeriods gives them; with Day, only those covering it.
    ''' </summary>
    Private Shared Function AbsencePeriods(SeLoop As SE_Loop, Users As List(Of SmartExportUser), Day As Date?) As List(Of Object)
        Dim Result As New List(Of Object)
        For Each U In Users
            For Each Item In SmartExportMethods.FilterAbsencePeriods(SeLoop, U.Absences, U)
                If Not Day.HasValue Then
                    Result.Add(Item)
                    Continue For
                End If
                Dim Part As Object = CType(Item, List(Of Object))(1)
                Dim First As Date, Last As Date
                If TypeOf Part Is AbsenceGroup Then
                    First = CType(Part, AbsenceGroup).Absences.First.dayStart.Date
                    Last = CType(Part, AbsenceGroup).Absences.Max(Function(a) a.EndDay).Date
                Else
                    First = CType(Part, mdlData.UserSchedulesEx_Record).dayStart.Date
                    Last = CType(Part, mdlData.UserSchedulesEx_Record).EndDay.Date
                End If
                If Day.Value >= First AndAlso Day.Value <= Last Then Result.Add(Item)
            Next
        Next
        Return Result
    End Function
#End Region

End Class
