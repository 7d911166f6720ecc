''' <summary>
''' Plans (TS_Calendar, rows of ts_schedules): stored, read back, changed, checked, deleted; their
''' alternate weeks and their timelines.
''' </summary>
Public Class CalendarTests
    <Fact>
    Public Sub Calendar_IsSavedLoadedChangedAndDeleted_WithItsAlternateWeeksAndTimeline()
        Using db As New TestDatabase()
            SeedStaff()
            ' Two weeks of Office for Anna, on one week in two.
            Dim Anna As IUserDept = telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(101))
            Dim Office = OfficeTimetable()
            Dim Calendar = Plan(Office, Anna, 14, 2)
            Calendar.AlternateWeeks = New TS_Calendar.Set1Structure("211")
            Assert.True(Calendar.Save())

            Dim Loaded As New TS_Calendar(Calendar.IdSched.ToString)
            Assert.Equal({Office.id, 2, UserDeptType.User, UserDbId(101)}, {Loaded.IdTime, Loaded.Priority, CInt(Loaded.UserDept.type), Loaded.UserDept.id})
            Assert.Equal({Monday, Monday.AddDays(13)}, {Loaded.StartDate, Loaded.EndDate})
            Assert.Equal("211", Loaded.AlternateWeeks.Value)
            Assert.True(TS_Calendar.CheckPlanExists(Calendar.IdSched))

            Loaded.Priority = 5
            Assert.True(Loaded.Save())
            Calendar.Reload()
            Assert.Equal(5, Calendar.Priority)

            Calendar.GenerateTimeLine()
            Assert.Equal(480, Calendar.TimeLines(DayOfWeek.Monday).TotalService)
            ' The plan holds in its first week and not in its second.
            Dim Period As New TS_CalcPeriod(Monday, Monday.AddDays(13), New TS_User(101, False), New TS_CalcOptions)
            Period.PreProccess(New List(Of TS_Record), TS_ProjectsManager.GetManager(True), New List(Of TS_Calendar) From {Loaded})
            Assert.NotNull(Period.Days(Monday).TimeLine)
            Assert.Null(Period.Days(Monday.AddDays(7)).TimeLine)

            Assert.True(Calendar.Delete())
            Assert.False(TS_Calendar.CheckPlanExists(Calendar.IdSched))
        End Using
    End Sub
End Class
