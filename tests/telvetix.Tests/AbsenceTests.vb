''' <summary>
''' Absences (ts_schedules_ex, with the cloud link of ts_schedules_ex_cloud): written, read by
''' subject and period or by cloud code, changed, deleted, and turned into the days a report books.
''' </summary>
Public Class AbsenceTests
    <Fact>
    Public Sub Absence_IsCreatedReadUpdatedAndDeleted_AndBookedPerDay()
        Using db As New TestDatabase()
            SeedStaff()
            Dim Anna = telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(101))
            ' Three days of holiday from the cloud, from Tuesday.
            Dim Holiday As New mdlData.UserSchedulesEx_Record With {.subject = Anna, .dayStart = Monday.AddDays(1).AddHours(9), .exLen_days = 3, .exLen_time = -1, .exWhy = "Ferie", .exCode = "FR", .cloud_cod = "ADA-1"}
            Assert.True(Holiday.Save())
            Assert.Equal(Holiday.idEx, ToolKit.mysql.Scalar(Of Integer)("SELECT idEx FROM ts_schedules_ex_cloud WHERE ada_cod = 'ADA-1'"))

            Dim Read As New mdlData.UserSchedulesEx(UserDbId(101), Monday, Sunday)
            Dim Stored = Read.Records.Single()
            Assert.Equal({Monday.AddDays(1), Monday.AddDays(3)}, {Stored.dayStart, Stored.EndDay})
            Assert.Equal("(FR) Ferie", Stored.WriteEx)
            ' A period the absence does not reach finds nothing.
            Assert.False(New mdlData.UserSchedulesEx(UserDbId(101), Monday.AddDays(4), Sunday).HasRecords)
            Assert.Equal(Holiday.idEx, New mdlData.UserSchedulesEx_Record("ADA-1").idEx)
            ' Read by its key, with its cloud code; a copy; the day after its last day is outside it.
            Dim ById As New mdlData.UserSchedulesEx_Record(Holiday.idEx)
            Assert.Equal("ADA-1 FR", ById.cloud_cod & " " & ById.exCode)
            Assert.Equal("Ferie", ById.Clone().exWhy)
            Assert.True(ById.DateInsideAbssencePeriod(Monday.AddDays(3).AddHours(12)))
            Assert.False(ById.DateInsideAbssencePeriod(Monday.AddDays(4)))

            ' Shortened to two hours on two days.
            Stored.exLen_days = 2
            Stored.exLen_time = 120
            Assert.True(Stored.Save())
            Dim Days = New mdlData.UserSchedulesEx(UserDbId(101), Monday, Sunday).GenerateDaysForReport()
            Assert.Equal({Monday.AddDays(1), Monday.AddDays(2)}, Days.Select(Function(d) d.Giorno).ToArray)
            Dim Office = TS_CalculationEngine.GenerateTimeLinesFromTimeTable(OfficeTimetable())(DayOfWeek.Tuesday)
            Office.CalculateTotals()
            Assert.Equal(120, Days(0).CalculateAbsance(Office).Amount)
            Days(0).type = mdlData.DayTypeExSched.TuttoGiorno
            Assert.Equal(480, Days(0).CalculateAbsance(Office).Amount)

            Assert.True(Stored.Delete())
            Assert.False(New mdlData.UserSchedulesEx(UserDbId(101), Monday, Sunday).HasRecords)
            Assert.Equal(0, ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_schedules_ex_cloud"))
        End Using
    End Sub
End Class
