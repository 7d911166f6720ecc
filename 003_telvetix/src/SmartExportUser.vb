Public Class SmartExportUser
    Public User As TS_User
    Public Calanders As New List(Of TS_Calendar)
    Public Absences As New List(Of mdlData.UserSchedulesEx)
    Public Records As New List(Of TS_Record)
    Public CalculatedDays As List(Of TS_CalcPeriodDay)
    Public CalculatedDaysInPeriod As List(Of TS_CalcPeriodDay)
    Public RawRecords As New List(Of TS_Record)

    ''' <summary>
    ''' The export data of one user over DateStart..DateEnd: calendars and absences from Tree (filled
    ''' beforehand), the user's punches Records as read (RawRecords) and, calculated by CE, the
    ''' work punches with their corrections (Records) and the calculated days (CalculatedDays, and
    ''' CalculatedDaysInPeriod for those inside the two dates). As in the manager's own collection,
    ''' only corrected records that the calculation did not take out are kept for output, and only
    ''' the absence schedules. Users are built in parallel, so Records is not changed: the
    ''' calculation works on a deep copy.
    ''' </summary>
    Public Shared Function BuildSmartObjectFromUser(User As TS_User, Tree As DepartmentTree, Records As List(Of TS_Record), DateStart As Date, DateEnd As Date, CE As TS_CalculationEngine) As SmartExportUser
        Dim UD As New SmartExportUser
        UD.User = User
        UD.Calanders = Tree.GetCalendars(User, DateStart, DateEnd)
        UD.Absences = Tree.GetAbsences(User, DateStart, DateEnd)

        Dim RawRecords As New List(Of TS_Record)
        If Records IsNot Nothing Then RawRecords.AddRange(Records)
        RawRecords = RawRecords.OrderBy(Function(x) x.logTime).ThenBy(Function(x) x.logAction).ToList
        ' The manager the caller loaded just before; False reads it without loading it again.
        TS_CalcPeriod.FilterWorkcodesAndSetupRecords(RawRecords, TS_ProjectsManager.GetManager(False), False)

        Dim WorkRecords As New List(Of TS_Record)
        If RawRecords.Count > 0 Then
            WorkRecords = ToolKit.DeepClone(RawRecords).FindAll(Function(rec) rec.logAction = ts_directions.work_start OrElse rec.logAction = ts_directions.work_end)
            For Each rec As TS_Record In WorkRecords
                rec.WorkCode = Nothing
            Next
        End If

        Dim CalcOpt As New TS_CalcOptions
        If CE.CanUsePersonalRules Then
            CalcOpt.LoadRule(Tree.GetRules(User))
        Else
            CalcOpt.LoadRule(Nothing)
        End If
        Dim CalcResult As TS_CalcPeriod = CE.GetReportData(User, UD.Calanders, WorkRecords, UD.Absences, DateStart, DateEnd, CalcOpt)
        WorkRecords = WorkRecords.OrderBy(Function(x) x.logTime).ThenBy(Function(x) x.logAction).ToList
        CE.Calc(CalcResult)

        UD.Records = WorkRecords.Where(Function(x) x.hasCorrections AndAlso Not x.hasRemove).ToList
        UD.RawRecords = RawRecords.Where(Function(x) x.hasCorrections AndAlso Not x.hasRemove).ToList
        UD.Absences = UD.Absences.Where(Function(c) c.file_type = Storage.Schedule_file_type AndAlso c.schedule_type = ScheduleType.absence).ToList

        UD.CalculatedDays = CalcResult.Days.Values.ToList
        UD.CalculatedDaysInPeriod = UD.CalculatedDays.Where(Function(d) d.Day >= DateStart AndAlso d.Day <= DateEnd).ToList
        Return UD
    End Function

    Private DtDepartments As New DataTable
    Private IsDepartmentsLoaded As Boolean = False
    ''' <summary>
    ''' Departments load once per instance, on the first lookup. An unknown Id returns "".
    ''' </summary>
    Public Function GetDepartmentName(Id As Integer) As String
        If Not IsDepartmentsLoaded Then
            DtDepartments = GetDepartments()
            ' The flag is set only after the load returns, so a failed load is tried again on the
            ' next call.
            IsDepartmentsLoaded = True
        End If
        For Each DRow As DataRow In DtDepartments.Rows
            If DRow.Field(Of Integer)("idDept") = Id Then
                Return DRow.Field(Of String)("deptName")
            End If
        Next
        Return ""
    End Function
    Private Function GetDepartments() As DataTable
        Return ToolKit.mysql.FillDT("SELECT * FROM ts_depts")
    End Function
End Class
