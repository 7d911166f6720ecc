''' <summary>
''' The week the engine tests share (Monday 4 to Sunday 10 March 2024), written into a TestDatabase:
''' department 2 "Production" under the root with Anna Rossi (user 101) and Bruno Bianchi (user 102);
''' the timetable "Office", Monday to Friday 08:00-12:00 and 13:00-17:00 (a fixed break 12:00-13:00),
''' at most 30 minutes of overtime a day and 100 a week, planned on the department for four weeks;
''' night hours from 22:00 to 06:00; work code 5 (raises the day's overtime cap by 60 minutes) in a
''' project of the department, work code 7 in none, work code 8 for presence only; Bruno's own
''' rounding rule (entrances to the quarter hour, up from the 8th minute); a day of holiday for Anna
''' on Thursday and two hours of leave for Bruno on Wednesday.
''' Punches, in hours from midnight of the day:
'''   Anna   Mon 7:52 in, 12:03 out, 12:58 in, 17:10 out
'''          Tue 8 in, 12 out, 13 in (no exit)
'''          Wed 8 in, 12 out, 13 in, 19 out (work code 5)
'''          Fri 8 in, 12 out, 13 in, 17 out, 22 in, Sat 2 out
'''   Bruno  Mon 8 in, 11:50 in (an exit punched as an entrance), 13 in, 17 out
'''          Tue 8 in, 10:30 door opening, 12 out, 13 in, 17 out
'''          Wed 10:10 in, 12 out, 13 in, 17 out
'''          Fri 9 in (work code 7)
'''          Sat 10 in (work code 8)
''' </summary>
Public Module EngineWeek
    Public ReadOnly Monday As New Date(2024, 3, 4)
    Public ReadOnly Sunday As Date = Monday.AddDays(6)

    ''' <summary>
    ''' The "Office" timetable, not stored: one segment of eight hours from 08:00 with a fixed hour of
    ''' break from 12:00, Monday to Friday.
    ''' </summary>
    Public Function OfficeTimetable(Optional Flexibility As TimeFlexibility = TimeFlexibility.disabled) As TS_TimeTable
        Dim Segment As New TS_TimeSegment(SegmentType.TimeWithPause)
        Segment.Pause_Mode = PauseMode.fixed
        For Each SegDay In Segment.Days
            If SegDay.Day >= DayOfWeek.Monday AndAlso SegDay.Day <= DayOfWeek.Friday Then
                SegDay.ServiceChunk.StartTime = TimeSpan.FromHours(8)
                SegDay.ServiceChunk.Duration = TimeSpan.FromHours(8)
                SegDay.BreakChunk.StartTime = TimeSpan.FromHours(12)
                SegDay.BreakChunk.Duration = TimeSpan.FromHours(1)
            End If
        Next
        Dim TimeTable As New TS_TimeTable With {.Name = "Office", .ShortName = "OF"}
        TimeTable.AddSegment(Segment)
        TimeTable.Flexibility = Flexibility
        Return TimeTable
    End Function

    ''' <summary>Stores a timetable and plans it on a user or department from Monday.</summary>
    Public Function Plan(TimeTable As TS_TimeTable, Subject As IUserDept, Days As Integer, Optional Priority As Integer = 0) As TS_Calendar
        If TimeTable.id = 0 Then
            Using cn = ToolKit.mysql.NewCN(False)
                TimeTable.Save(cn)
            End Using
        End If
        Dim Calendar As New TS_Calendar With {.IdTime = TimeTable.id, .StartDate = Monday, .EndDate = Monday.AddDays(Days - 1), .Priority = Priority, .UserDept = Subject}
        Calendar.Save()
        Return Calendar
    End Function

    Public Function UserDbId(idUser As Integer) As Integer
        Return ToolKit.mysql.Scalar(Of Integer)("SELECT id FROM ts_users WHERE idUser = @u", idUser)
    End Function

    Public Sub Punch(idUser As Integer, Day As Integer, Hours As Double, Action As ts_directions, Optional Code As Integer = 0)
        ToolKit.mysql.Execute("INSERT INTO ts_records (idUser, logTime, logAction, logCode) VALUES (@u, @t, @a, @c)", idUser, Monday.AddDays(Day).AddMinutes(Math.Round(Hours * 60)), CInt(Action), Code)
    End Sub

    ''' <summary>The departments and the two users only.</summary>
    Public Sub SeedStaff()
        ToolKit.mysql.Execute("INSERT INTO ts_depts (IdDept, DeptName, IdUpDept) VALUES (2, 'Production', 1)")
        ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Name_Last, Name_First, Username, idDept) VALUES (101, 'Rossi', 'Anna', 'anna', 2), (102, 'Bianchi', 'Bruno', 'bruno', 2)")
    End Sub

    Public Sub Seed()
        SeedStaff()
        Dim Office = OfficeTimetable()
        Office.MaxOvertime_day = 30
        Office.MaxOvertime_week = 100
        Plan(Office, telvetix_IUserDept.NewIUserDept(UserDeptType.Dept, 2), 28)

        Dim Night As New TS_DayNight With {.Active = True, .NightStart = TimeSpan.FromHours(22), .NightEnd = TimeSpan.FromHours(6)}
        Night.Save()
        Dim BrunoRounding As New TS_TimeSettings(UserDbId(102), UserDeptType.User) With {.RoundIn = 15, .RoundIn_Over = 8}
        BrunoRounding.Save_Rounding()
        TestDatabase.App.DayNight.Load()
        TestDatabase.App.TimeSettings.Load()

        ToolKit.mysql.Execute("INSERT INTO ts_workcodes (WorkCode_Number, WorkCode_Desc, WorkCode_Title, NotDeletable, Workcode_Service, Workcode_Presence, Workcode_showmessages) VALUES ('5', '', 'Extra', 0, 1, 1, 0), ('7', '', 'Site', 0, 1, 1, 0), ('8', '', 'Visit', 0, 0, 1, 0)")
        ToolKit.mysql.Execute("INSERT INTO ts_workcodes_functions (wcf_workcode_id, wcf_delegate_id, wcf_parameterstring) SELECT id_WorkCode, 1, '0:60|' FROM ts_workcodes WHERE WorkCode_Number = '5'")
        ToolKit.mysql.Execute("INSERT INTO ts_projects (prj_name, prj_parent_id) VALUES ('Main', -1)")
        ToolKit.mysql.Execute("INSERT INTO ts_projects_associations (pja_project_id, pja_type, pja_target_id) SELECT 1, 2, 2 UNION SELECT 1, 3, id_WorkCode FROM ts_workcodes WHERE WorkCode_Number IN ('5', '8')")

        Dim Holiday As New mdlData.UserSchedulesEx_Record With {.subject = telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(101)), .dayStart = Monday.AddDays(3), .exLen_days = 1, .exLen_time = -1, .exWhy = "Ferie", .exCode = "FR"}
        Holiday.Save()
        Dim Leave As New mdlData.UserSchedulesEx_Record With {.subject = telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(102)), .dayStart = Monday.AddDays(2), .exLen_days = 1, .exLen_time = 120, .exWhy = "Permesso", .exCode = "PE"}
        Leave.Save()

        Punch(101, 0, 7 + 52 / 60, ts_directions.Entrance) : Punch(101, 0, 12 + 3 / 60, ts_directions.Exit) : Punch(101, 0, 12 + 58 / 60, ts_directions.Entrance) : Punch(101, 0, 17 + 10 / 60, ts_directions.Exit)
        Punch(101, 1, 8, ts_directions.Entrance) : Punch(101, 1, 12, ts_directions.Exit) : Punch(101, 1, 13, ts_directions.Entrance)
        Punch(101, 2, 8, ts_directions.Entrance) : Punch(101, 2, 12, ts_directions.Exit) : Punch(101, 2, 13, ts_directions.Entrance) : Punch(101, 2, 19, ts_directions.Exit, 5)
        Punch(101, 4, 8, ts_directions.Entrance) : Punch(101, 4, 12, ts_directions.Exit) : Punch(101, 4, 13, ts_directions.Entrance) : Punch(101, 4, 17, ts_directions.Exit)
        Punch(101, 4, 22, ts_directions.Entrance) : Punch(101, 5, 2, ts_directions.Exit)
        Punch(102, 0, 8, ts_directions.Entrance) : Punch(102, 0, 11 + 50 / 60, ts_directions.Entrance) : Punch(102, 0, 13, ts_directions.Entrance) : Punch(102, 0, 17, ts_directions.Exit)
        Punch(102, 1, 8, ts_directions.Entrance) : Punch(102, 1, 10.5, ts_directions.OpenDoor) : Punch(102, 1, 12, ts_directions.Exit) : Punch(102, 1, 13, ts_directions.Entrance) : Punch(102, 1, 17, ts_directions.Exit)
        Punch(102, 2, 10 + 10 / 60, ts_directions.Entrance) : Punch(102, 2, 12, ts_directions.Exit) : Punch(102, 2, 13, ts_directions.Entrance) : Punch(102, 2, 17, ts_directions.Exit)
        Punch(102, 4, 9, ts_directions.Entrance, 7)
        Punch(102, 5, 10, ts_directions.Entrance, 8)
    End Sub

    ''' <summary>
    ''' The engine with the flags the licences give the full product (the licence check itself is
    ''' CreateCalculationEngine's), on a copy of the work-code manager, as CreateCalculationEngine
    ''' makes it.
    ''' </summary>
    Public Function NewEngine() As TS_CalculationEngine
        Dim Engine As New TS_CalculationEngine(New TS_CalcOptions, TS_ProjectsManager.GetManager(True).Clone)
        Engine.CorrectionsEnabled = True
        Engine.CalendarsEnabled = True
        Engine.SequentialFlipEnabled = True
        Engine.CanUsePersonalRules = True
        Return Engine
    End Function

    ''' <summary>The whole department tree with its users.</summary>
    Public Function Tree() As DepartmentTree
        Dim T As New DepartmentTree()
        T.FillTree(New DTreeUserOptions(True))
        Return T
    End Function

    ''' <summary>A day's totals as one line: the fields in the order of their names.</summary>
    Public Function Totals(D As TS_CalcPeriodDay) As String
        Return String.Format("cal {0} ord {1}/{2} ot {3}/{4} disc {5}/{6} svc {7}/{8} absG {9} absNG {10} pause {11}",
                             D.CalandarTime, D.Ordinary_Day, D.Ordinary_Night, D.OverTime_Day, D.Overtime_Night,
                             D.DiscardedOverTimeDayTime, D.DiscardedOverTimeNightTime, D.ServiceTimeDay, D.ServiceTimeNight,
                             D.AbsenceG, D.AbsenceNG, D.Pause)
    End Function

    ''' <summary>
    ''' The report of one user for the week, as Smart Export asks for it: the tree's calendars,
    ''' absences and rules, the punches of the widened period, GetReportData, then Calc.
    ''' </summary>
    Public Function Report(idUser As Integer) As TS_CalcPeriod
        Dim Tree = EngineWeek.Tree()
        Tree.FillRules()
        Tree.FillCalendars(Monday, Sunday)
        Tree.FillAbsences(Monday, Sunday)
        Dim User = Tree.GetUsers().Single(Function(u) u.idUser = idUser)
        Dim Records = Tree.GetRecordsDividedByUser(TS_CalcPeriod.GetCalcDateStart(Monday), TS_CalcPeriod.GetCalcDateEnd(Sunday), RecordDirections.Both, RecordExtraInformation.None)(idUser)
        Dim Engine = NewEngine()
        Dim Options As New TS_CalcOptions
        Options.LoadRule(Tree.GetRules(User))
        Dim Period = Engine.GetReportData(User, Tree.GetCalendars(User, Monday, Sunday), Records, Tree.GetAbsences(User, Monday, Sunday), Monday, Sunday, Options)
        Engine.Calc(Period)
        Return Period
    End Function
End Module
