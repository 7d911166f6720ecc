''' <summary>
''' The calculation engine on the shared week (EngineWeek): corrected records of a selection, the
''' report of a user, whether a user is in service, timelines from timetables.
''' </summary>
Public Class CalculationEngineTests

    ''' <summary>A corrected punch as "HH:mm in|out|door pair|dropped", found by the day and hour it was punched.</summary>
    Private Shared Function Corrected(Records As List(Of TS_Record), Day As Integer, Hours As Double) As String
        Dim Rec = Records.Single(Function(r) r.logTime = Monday.AddDays(Day).AddMinutes(Math.Round(Hours * 60)))
        Dim Action = If(Rec.Corrections.logAction = ts_directions.Entrance, "in", If(Rec.Corrections.logAction = ts_directions.Exit, "out", "door"))
        Return String.Format("{0:HH:mm} {1} {2}", Rec.Corrections.logTime, Action, If(Rec.Corrections.CalculationState = RecordCalculationState.Pair, "pair", "dropped"))
    End Function

    Private Shared Function Message(Records As List(Of TS_Record), Day As Integer, Hours As Double) As String
        Return Records.Single(Function(r) r.logTime = Monday.AddDays(Day).AddMinutes(Math.Round(Hours * 60))).Corrections.Message
    End Function

    <Fact>
    Public Sub CorrectedRecords_OfADepartment_ArePairedRoundedAlignedAndFlipped()
        Using db As New TestDatabase()
            Seed()
            Dim Tree = EngineWeek.Tree()
            Dim Production = Tree.Find(Function(d) d.IdDept = 2)
            Dim Records = NewEngine().GetCorrectedRecordsDividedByUser(Tree, Production, Monday, Sunday, RecordDirections.All, RecordExtraInformation.All)

            Dim Anna = Records(101)
            Assert.Equal({"08:00 in pair", "12:00 out pair", "13:00 in pair", "17:00 out pair"}, {Corrected(Anna, 0, 7 + 52 / 60), Corrected(Anna, 0, 12 + 3 / 60), Corrected(Anna, 0, 12 + 58 / 60), Corrected(Anna, 0, 17 + 10 / 60)})
            ' Tuesday's missing exit is put in from the schedule.
            Dim Added = Anna.Single(Function(r) r.RecordState = RecordSource.Virtual)
            Assert.Equal(Monday.AddDays(1).AddHours(17), Added.Corrections.logTime)
            Assert.Equal("17:00: Exit added from the schedule", Added.Corrections.Message)
            Assert.Equal({"22:00 in pair", "02:00 out pair"}, {Corrected(Anna, 4, 22), Corrected(Anna, 5, 2)})

            Dim Bruno = Records(102)
            Assert.Equal("11:50 out pair", Corrected(Bruno, 0, 11 + 50 / 60))
            Assert.Equal("11:50: record corrected to exit", Message(Bruno, 0, 11 + 50 / 60))
            ' A door opening inside a presence leaves it whole.
            Assert.Equal({"08:00 in pair", "12:00 out pair"}, {Corrected(Bruno, 1, 8), Corrected(Bruno, 1, 12)})
            ' Bruno's own rule rounds entrances to the quarter hour.
            Assert.Equal("10:15 in pair", Corrected(Bruno, 2, 10 + 10 / 60))
            Assert.Equal("09:00 in dropped", Corrected(Bruno, 4, 9))
            Assert.Equal("09:00: work code 7 not authorized", Message(Bruno, 4, 9))
        End Using
    End Sub

    <Fact>
    Public Sub Report_OfAWeek_BooksEachDay()
        Using db As New TestDatabase()
            Seed()
            Dim Anna = Report(101)
            Dim Week = Enumerable.Range(0, 7).Select(Function(i) Totals(Anna.Days(Monday.AddDays(i)))).ToArray
            Assert.Equal({
                "cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 90/0 disc 30/0 svc 600/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 480 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 0/10 disc 0/230 svc 480/240 absG 0 absNG 0 pause 0",
                "cal 0 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 0 pause 0",
                "cal 0 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 0 pause 0"}, Week)
            Assert.Equal({"19:00: maximum overtime extended by 01:00 (work code 5)"}, Anna.Days(Monday.AddDays(2)).Observations.WorkCodeMessages)

            Dim Bruno = Report(102)
            Assert.Equal("cal 480 ord 345/0 ot 0/0 disc 0/0 svc 345/0 absG 120 absNG 15 pause 0", Totals(Bruno.Days(Monday.AddDays(2))))
            Assert.Equal("cal 480 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 480 pause 0", Totals(Bruno.Days(Monday.AddDays(3))))
        End Using
    End Sub

    <Fact>
    Public Sub Report_TakesTheAutomaticPauseAndBalancesAWeeklyFlexibleWeek()
        Using db As New TestDatabase()
            SeedStaff()
            ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Name_Last, Name_First, idDept) VALUES (103, 'Verdi', 'Carla', 2)")
            TestDatabase.App.DayNight.Load()
            TestDatabase.App.TimeSettings.Load()
            ' Shop: 09:00-18:00, with half an hour of pause once six hours are worked.
            Dim Work As New TS_TimeSegment(SegmentType.Time)
            Dim Pause As New TS_TimeSegment(SegmentType.Pause)
            For d = 1 To 5
                Work.Days(d).ServiceChunk.StartTime = TimeSpan.FromHours(9)
                Work.Days(d).ServiceChunk.Duration = TimeSpan.FromHours(9)
                Pause.Days(d).BreakChunk.Duration = TimeSpan.FromMinutes(30)
                Pause.Days(d).BreakChunk.MinimumService = TimeSpan.FromHours(6)
            Next
            Dim Shop As New TS_TimeTable With {.Name = "Shop"}
            Shop.AddSegment(Work)
            Shop.AddSegment(Pause)
            Plan(Shop, telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(101)), 7)
            ' Flex: 40 hours a week, 8 a day, spread as one likes.
            Dim Flex = OfficeTimetable(TimeFlexibility.full_weekly)
            Plan(Flex, telvetix_IUserDept.NewIUserDept(UserDeptType.Dept, 2), 7)
            Punch(101, 0, 9, ts_directions.Entrance) : Punch(101, 0, 18, ts_directions.Exit)
            Punch(101, 1, 9, ts_directions.Entrance) : Punch(101, 1, 16, ts_directions.Exit)
            Punch(101, 2, 9, ts_directions.Entrance) : Punch(101, 2, 14, ts_directions.Exit)
            Dim BrunoHours = {9, 7, 8, 8, 9}, CarlaHours = {8, 7, 8, 8, 8}
            For d = 0 To 4
                Punch(102, d, 8, ts_directions.Entrance) : Punch(102, d, 8 + BrunoHours(d), ts_directions.Exit)
                Punch(103, d, 8, ts_directions.Entrance) : Punch(103, d, 8 + CarlaHours(d), ts_directions.Exit)
            Next

            Dim Anna = Report(101)
            Assert.Equal("cal 510 ord 510/0 ot 0/0 disc 0/0 svc 540/0 absG 0 absNG 0 pause 30", Totals(Anna.Days(Monday)))
            Assert.Equal("cal 510 ord 390/0 ot 0/0 disc 0/0 svc 420/0 absG 0 absNG 120 pause 30", Totals(Anna.Days(Monday.AddDays(1))))
            Assert.Equal("cal 510 ord 300/0 ot 0/0 disc 0/0 svc 300/0 absG 0 absNG 210 pause 0", Totals(Anna.Days(Monday.AddDays(2))))
            ' 41 hours: Tuesday's short hour is made up by Monday, Friday's extra hour is overtime.
            Dim Bruno = Report(102)
            Assert.Equal("cal 0 ord 420/0 ot 0/0 disc 0/0 svc 420/0 absG 0 absNG 0 pause 0", Totals(Bruno.Days(Monday.AddDays(1))))
            Assert.Equal("cal 0 ord 480/0 ot 60/0 disc 0/0 svc 540/0 absG 0 absNG 0 pause 0", Totals(Bruno.Days(Monday.AddDays(4))))
            ' 39 hours: the missing hour is unjustified absence on the day that fell short.
            Dim Carla = Report(103)
            Assert.Equal("cal 0 ord 420/0 ot 0/0 disc 0/0 svc 420/0 absG 0 absNG 60 pause 0", Totals(Carla.Days(Monday.AddDays(1))))
            Assert.Equal(60, Carla.Days.Values.Sum(Function(d) d.AbsenceNG))
        End Using
    End Sub

    <Fact>
    Public Sub IsUserInService_FollowsTheDaysPunches()
        Using db As New TestDatabase()
            Seed()
            Dim Engine = NewEngine()
            Dim Tree = EngineWeek.Tree()
            Tree.FillCalendars(Monday, Sunday)
            Tree.FillAbsences(Monday, Sunday)
            Dim Records = Tree.GetRecordsDividedByUser(Monday, Sunday.AddDays(1), RecordDirections.All, RecordExtraInformation.None)
            Dim State = Function(idUser As Integer, Time As Date, ByRef Entrance As TS_Record)
                            Dim User = Tree.GetUsers().Single(Function(u) u.idUser = idUser)
                            Return Engine.IsUserInService(User, Time, Records(idUser), Tree.GetCalendars(User, Monday, Sunday), Tree.GetAbsences(User, Monday, Sunday), Entrance)
                        End Function
            Dim LastEntrance As TS_Record = Nothing
            Assert.Equal(EUserCurrentState.InService, State(101, Monday.AddHours(10), LastEntrance))
            Assert.Equal(Monday.AddHours(7).AddMinutes(52), LastEntrance.logTime)
            Assert.Equal(EUserCurrentState.Absent, State(101, Monday.AddHours(12.5), LastEntrance))
            ' Work code 8 counts for presence, not for service.
            Assert.Equal(EUserCurrentState.InPresence, State(102, Monday.AddDays(5).AddHours(11), LastEntrance))
        End Using
    End Sub

    ''' <summary>The week's timelines of a timetable stored and read back, as a calendar builds them.</summary>
    Private Shared Function TimeLines(Flexibility As TimeFlexibility) As TS_TimeLine()
        Dim Stored = OfficeTimetable(Flexibility)
        Using cn = ToolKit.mysql.NewCN(False)
            Stored.Save(cn)
        End Using
        Return TS_CalculationEngine.GenerateTimeLinesFromTimeTable(New TS_TimeTable(Stored.id))
    End Function

    <Fact>
    Public Sub GenerateTimeLines_ForFixedFlexibleAndWeeklyTimetables()
        Using db As New TestDatabase()
            Dim Fixed = TimeLines(TimeFlexibility.disabled)
            Dim Monday_ = Fixed(DayOfWeek.Monday)
            Assert.Equal("S08:00 E12:00 S13:00 E17:00", String.Join(" ", Monday_.TimePoints.Select(Function(p) If(p.Type = TimePointType.StartService, "S", "E") & p.Time.ToString("hh\:mm"))))
            Monday_.CalculateTotals()
            Assert.Equal({480, 60}, {Monday_.TotalService, Monday_.TotalBreak})
            Assert.Empty(Fixed(DayOfWeek.Sunday).TimePoints)

            Dim PartlyFlexible = TimeLines(TimeFlexibility.partial)(DayOfWeek.Monday)
            Assert.Equal(60, PartlyFlexible.MaxPartialFlexibility)
            Assert.All(PartlyFlexible.TimePoints, Sub(p) Assert.Equal(60, p.PartialFlex))

            ' Full flexibility keeps the day's eight hours, with no points to keep to.
            Dim DailyFlexible = TimeLines(TimeFlexibility.full_daily)(DayOfWeek.Monday)
            Assert.Empty(DailyFlexible.TimePoints)
            Assert.Equal({480, 480}, {DailyFlexible.DayFlexibilityProperties.AbsenceValue, DailyFlexible.DayFlexibilityProperties.MaxFlexibility})

            Dim WeeklyFlexible = TimeLines(TimeFlexibility.full_weekly)(DayOfWeek.Monday)
            Assert.Equal({2400, 480, 960}, {WeeklyFlexible.WeekFlexibility, WeeklyFlexible.DayFlexibilityProperties.AbsenceValue, WeeklyFlexible.DayFlexibilityProperties.MaxFlexibility})
        End Using
    End Sub

    ''' <summary>
    ''' The period of a report: a week across New Year stays one week, and of an entrance and an exit
    ''' of the same minute the entrance comes first, in whatever order they are read.
    ''' </summary>
    <Fact>
    Public Sub CalcPeriod_KeepsAWeekAcrossNewYearWhole_AndPutsTheEntranceBeforeTheExitOfTheSameMinute()
        Using db As New TestDatabase()
            SeedStaff()
            Dim Anna As New TS_User(101, False)
            Dim NewYear As New TS_CalcPeriod(#12/30/2024#, #1/5/2025#, Anna, New TS_CalcOptions)
            Assert.Same(NewYear.Days(#12/31/2024#).Week, NewYear.Days(#1/1/2025#).Week)

            Punch(101, 0, 12, ts_directions.Exit) : Punch(101, 0, 12, ts_directions.Entrance)
            Dim Records = Tree().GetRecordsDividedByUser(Monday, Sunday, RecordDirections.Both, RecordExtraInformation.None)(101)
            Dim Period As New TS_CalcPeriod(Monday, Sunday, Anna, New TS_CalcOptions)
            Period.PreProccess(Records.OrderByDescending(Function(r) r.logAction).ToList, TS_ProjectsManager.GetManager(True))
            Assert.Equal({CInt(ts_directions.Entrance), CInt(ts_directions.Exit)}, Period.Records.Select(Function(r) CInt(r.Corrections.logAction)))
        End Using
    End Sub

    ''' <summary>
    ''' The flip window of the 17:00 exit reaches as far as its late alignment (60 minutes) where
    ''' that is wider than the flip range (10): an entrance punched at 16:52 is taken as the exit.
    ''' </summary>
    <Fact>
    Public Sub CorrectedRecords_AnEntranceInsideTheFlipWindowOfTheExit_IsTakenAsTheExit()
        Using db As New TestDatabase()
            SeedStaff()
            Dim Office = OfficeTimetable()
            Office.Segments(0).FlipRange = 10
            Office.Segments(0).allineamento_out = New TS_Allineamento(2, 60)
            Plan(Office, telvetix_IUserDept.NewIUserDept(UserDeptType.Dept, 2), 1)
            Punch(101, 0, 8, ts_directions.Entrance) : Punch(101, 0, 12, ts_directions.Exit)
            Punch(101, 0, 13, ts_directions.Entrance) : Punch(101, 0, 16 + 52 / 60, ts_directions.Entrance)
            Dim Engine = NewEngine()
            Engine.SequentialFlipEnabled = False
            Dim Tree = EngineWeek.Tree()
            Dim Records = Engine.GetCorrectedRecordsDividedByUser(Tree, Tree.Find(Function(d) d.IdDept = 2), Monday, Sunday, RecordDirections.All, RecordExtraInformation.All)(101)
            Assert.Equal("16:52 out pair", Corrected(Records, 0, 16 + 52 / 60))
        End Using
    End Sub

    ''' <summary>Minutes taken from two amounts are added to what their bins already hold.</summary>
    <Fact>
    Public Sub RemoveFromFirstValueThenSecond_AddsWhatItTakesToTheBins()
        Dim One = 30, Two = 50, BinOne = 5, BinTwo = 10
        TS_CalculationEngine.RemoveFromFirstValueThenSecond(One, Two, 100, BinOne, BinTwo)
        Assert.Equal({0, 0, 35, 60}, {One, Two, BinOne, BinTwo})
    End Sub

    <Fact>
    Public Sub Report_RoundsTheDaysTotals_SharingTheRoundingBetweenDayAndNight()
        Using db As New TestDatabase()
            SeedStaff()
            Plan(OfficeTimetable(), telvetix_IUserDept.NewIUserDept(UserDeptType.Dept, 2), 7)
            Dim Night As New TS_DayNight With {.Active = True, .NightStart = TimeSpan.FromHours(22), .NightEnd = TimeSpan.FromHours(6)}
            Night.Save()
            TestDatabase.App.DayNight.Load()
            TestDatabase.App.TimeSettings.Load()
            ' Bruno's totals go to the quarter hour, up from the 8th minute.
            Dim Rounding As New TS_TimeSettings(UserDbId(102), UserDeptType.User) With {.Round = 15, .RoundOver = 8}
            Rounding.Save_Rounding()
            Punch(102, 0, 8, ts_directions.Entrance) : Punch(102, 0, 12, ts_directions.Exit)
            Punch(102, 0, 13, ts_directions.Entrance) : Punch(102, 0, 23 + 7 / 60, ts_directions.Exit)

            ' 367 minutes of overtime, 300 by day and 67 by night, round down to 360: the night
            ' part gives up its odd minutes, 300 and 60.
            Assert.Equal("cal 480 ord 480/0 ot 300/60 disc 0/0 svc 780/67 absG 0 absNG 0 pause 0", Totals(Report(102).Days(Monday)))
            ' The department's report holds Anna, who has no punches: her planned day is an absence.
            Dim Tree = EngineWeek.Tree()
            Dim Engine = NewEngine()
            Dim Reports = Engine.GetReportData(Tree, Tree.Find(Function(d) d.IdDept = 2), Monday, Sunday)
            Reports.Values.ToList.ForEach(Sub(p) Engine.Calc(p))
            Assert.Equal("cal 480 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 480 pause 0", Totals(Reports.Single(Function(r) r.Key.idUser = 101).Value.Days(Monday)))
        End Using
    End Sub
End Class
