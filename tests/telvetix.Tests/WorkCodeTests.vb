''' <summary>
''' Work codes and projects on the shared week (EngineWeek): the manager's codes made, saved, given
''' to a project and deleted; who may use a code; the day functions a code fires in a calculation.
''' </summary>
Public Class WorkCodeTests

    ''' <summary>A day's totals and its work-code messages.</summary>
    Private Shared Function Day(Period As TS_CalcPeriod, i As Integer) As String
        Dim D = Period.Days(Monday.AddDays(i))
        Return Totals(D) & " | " & String.Join("; ", D.Observations.WorkCodeMessages)
    End Function

    ''' <summary>A new code of the manager with one function of its catalog, as the work-code screen adds them.</summary>
    Private Shared Function NewCode(Man As TS_ProjectsManager, DelegateID As Integer, Optional Value As Object = Nothing) As TS_WorkCode
        Man.CreateNewWorkCode()
        Dim WC = Man.GetWorkcodes.Last
        Dim F As TS_WorkCode_Function = Man.GetWorkcodeFunctions.Single(Function(x) x.DelegateID = DelegateID).Clone(WC)
        If Value IsNot Nothing Then F.Parameters(0).Value = Value
        WC.AddFunction(F)
        Return WC
    End Function

    ''' <summary>The Office timetable's mornings only, 08:00-12:00, stored.</summary>
    Private Shared Function Mornings() As TS_TimeTable
        Dim Segment As New TS_TimeSegment(SegmentType.Time)
        For d = DayOfWeek.Monday To DayOfWeek.Friday
            Segment.Days(d).ServiceChunk.StartTime = TimeSpan.FromHours(8)
            Segment.Days(d).ServiceChunk.Duration = TimeSpan.FromHours(4)
        Next
        Dim TimeTable As New TS_TimeTable With {.Name = "Mornings"}
        TimeTable.AddSegment(Segment)
        Using cn = ToolKit.mysql.NewCN(False)
            TimeTable.Save(cn)
        End Using
        Return TimeTable
    End Function

    ''' <summary>
    ''' A code made in the manager as the work-code screen makes it, saved, given to the root project
    ''' (every department's), used by Bruno on Thursday, then deleted.
    ''' </summary>
    <Fact>
    Public Sub WorkCode_MadeSavedAndAuthorized_ChangesTheDaysTimetable_UntilDeleted()
        Using db As New TestDatabase()
            Seed()
            Dim Man = TS_ProjectsManager.GetManager(True)
            Assert.Equal({"0", "5", "7", "8"}, Man.GetWorkcodes.Select(Function(w) w.Number))
            ' A new code takes the lowest free number; it applies the Mornings timetable.
            Dim ToMornings = NewCode(Man, 0, Mornings().id)
            Assert.Equal("1", ToMornings.Number)
            Man.SaveWorkcodes()
            Dim Root = Man.Projects.Find(Function(p) p.ProjectID = 1)
            Root.AuthWorkcodes.Add(ToMornings.dbId)
            Root.Save()
            Punch(102, 3, 8, ts_directions.Entrance, 1) : Punch(102, 3, 12, ts_directions.Exit)

            ' The engine's manager reads the code back: 8:00 to 12:00 is the whole of the day's 4 hours.
            Assert.Equal("cal 240 ord 240/0 ot 0/0 disc 0/0 svc 240/0 absG 0 absNG 0 pause 0 | 08:00: work code 1 applied the schedule Mornings; 08:00 [1]", Day(Report(102), 3))

            ' Deleted, code 1 is nobody's: the entrance is dropped, the exit pairs with nothing,
            ' and the Office day's 8 hours are missing.
            Man.DeleteWorkCode(ToMornings)
            Man.RefreshFromDB()
            Assert.DoesNotContain("1", Man.GetWorkcodes.Select(Function(w) w.Number))
            Assert.Equal(0, ToolKit.mysql.Scalar(Of Integer)("SELECT (SELECT COUNT(*) FROM ts_workcodes_functions WHERE wcf_workcode_id = @id) + (SELECT COUNT(*) FROM ts_projects_associations WHERE pja_type = 3 AND pja_target_id = @id)", ToMornings.dbId))
            Assert.Equal("cal 480 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 480 pause 0 | ", Day(Report(102), 3))
        End Using
    End Sub

    ''' <summary>
    ''' Day completion, forced flexibility and service closing, each fired by the entrance that
    ''' carries its code (the timetable change and the overtime extension are in the other tests).
    ''' </summary>
    <Fact>
    Public Sub DayFunctions_CompleteTheDay_FreeIt_AndCloseTheCurrentService()
        Using db As New TestDatabase()
            Seed()
            ' Carla keeps to her own Office timetable from Monday to Thursday, which flips punches
            ' but adds none; on Friday to the department's.
            ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Name_Last, Name_First, idDept) VALUES (103, 'Verdi', 'Carla', 2)")
            Dim Own = OfficeTimetable()
            Own.Segments(0).Precision = TimePrecision.flip_records
            Plan(Own, telvetix_IUserDept.NewIUserDept(UserDeptType.User, UserDbId(103)), 4)
            Dim Man = TS_ProjectsManager.GetManager(True)
            Dim Codes = {NewCode(Man, 3), NewCode(Man, 2), NewCode(Man, 4)}
            Man.SaveWorkcodes()
            Dim Root = Man.Projects.Find(Function(p) p.ProjectID = 1)
            For Each Code In Codes : Root.AuthWorkcodes.Add(Code.dbId) : Next
            Root.Save()
            Punch(103, 0, 8, ts_directions.Entrance, 1)
            Punch(103, 1, 10, ts_directions.Entrance, 2) : Punch(103, 1, 18, ts_directions.Exit)
            Punch(103, 2, 9, ts_directions.Entrance, 3)
            Punch(103, 3, 13.5, ts_directions.Entrance, 3)
            Punch(103, 4, 8, ts_directions.Entrance, 3) : Punch(103, 4, 12 + 5 / 60, ts_directions.Entrance) : Punch(103, 4, 13, ts_directions.Entrance) : Punch(103, 4, 17, ts_directions.Exit)

            Dim Carla = Report(103)
            ' A lone entrance at 8:00 gets the rest of the day from the schedule: 8 hours.
            Assert.Equal("cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0 | 08:00: working day completed automatically (work code 1); 08:00 [1]", Day(Carla, 0))
            ' 10:00 to 18:00 with no times to keep to: the day's 8 hours, none of it overtime.
            Assert.Equal("cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0 | 10:00: flexibility applied (work code 2); 10:00 [2]", Day(Carla, 1))
            ' An entrance at 9:00 is closed at the end of the morning, one at 13:30 at the end of the day.
            Assert.Equal("cal 480 ord 180/0 ot 0/0 disc 0/0 svc 180/0 absG 0 absNG 300 pause 0 | 09:00: current service closed automatically (work code 3); 09:00 [3]", Day(Carla, 2))
            Assert.Equal("cal 480 ord 210/0 ot 0/0 disc 0/0 svc 210/0 absG 0 absNG 270 pause 0 | 13:30: current service closed automatically (work code 3); 13:30 [3]", Day(Carla, 3))
            ' Where the schedule fills the exits already, closing leaves its flips alone: the
            ' entrance at 12:05 still ends the morning.
            Assert.Equal("cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0", Totals(Carla.Days(Monday.AddDays(4))))
            Assert.Equal("12:05: record corrected to exit", Carla.Records.Single(Function(r) r.logTime = Monday.AddDays(4).AddMinutes(12 * 60 + 5)).Corrections.Message)
        End Using
    End Sub

    ''' <summary>
    ''' Who may use a code: a project's excluded users, then its excluded departments (and the
    ''' departments under them), then its users, then its departments (and those under them); a
    ''' project's own lists only, its sub-projects counted as projects of their own.
    ''' </summary>
    <Fact>
    Public Sub CheckWorkCode_TakesExclusionsBeforeAuthorizations_InEachProjectOfTheTree()
        Using db As New TestDatabase()
            Seed()
            ToolKit.mysql.Execute("INSERT INTO ts_depts (IdDept, DeptName, IdUpDept) VALUES (3, 'Packing', 2)")
            ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Name_Last, Name_First, idDept) VALUES (103, 'Verdi', 'Carla', 3)")
            Dim Man = TS_ProjectsManager.GetManager(True)
            Dim Main = Man.Projects.Find(Function(p) p.ProjectID = 2)
            Dim Site As New TS_Project(Main) With {.Name = "Site works"}
            Site.AuthWorkcodes.Add(Man.GetWorkcode("7").dbId)
            Site.AuthDepartments.Add(2)
            Site.ExclUsers.Add(UserDbId(102))
            Site.Save()
            Man.RefreshFromDB()
            Assert.Equal("Site works", Man.Projects.Find(Function(p) p.ProjectID = 2).SubNodes.Single.Name)
            Dim Users = EngineWeek.Tree().GetUsers()
            Dim May = Function(Code As String) String.Join(" ", Users.OrderBy(Function(u) u.idUser).Select(Function(u) If(Man.CheckWorkCode(Man.GetWorkcode(Code), u), "yes", "no")))
            ' Anna, Bruno, Carla; code 0 is anybody's.
            Assert.Equal("yes no yes", May("7"))
            Assert.Equal("yes yes yes", May("0"))
            ' A number that is no number stands for code 0.
            Assert.Equal("yes yes yes", May("x"))

            Site = Man.Projects.Find(Function(p) p.Name = "Site works")
            Site.ExclUsers.Clear()
            Site.AuthUsers.Add(UserDbId(103))
            Site.ExclDepartments.Add(3)
            Site.Save()
            Man.RefreshFromDB()
            Assert.Equal("yes yes no", May("7"))

            Site = Man.Projects.Find(Function(p) p.Name = "Site works")
            Site.Delete()
            Man.RefreshFromDB()
            Assert.Equal("no no no", May("7"))
            ' Reverting the deleted project finds no row; it is still edited as any other.
            Assert.False(Site.Revert())
            Site.Name = "Site"
            Assert.True(Site.RequiresSave)
        End Using
    End Sub

    ''' <summary>
    ''' Saving writes only the codes changed since loading: a function's new parameter, a
    ''' function added or removed, a new title; RefreshWorkCode puts back what is stored.
    ''' </summary>
    <Fact>
    Public Sub SaveWorkcodes_WritesChangedParametersAndFunctions_RefreshWorkCodeUndoesEdits()
        Using db As New TestDatabase()
            Seed()
            Dim Man = TS_ProjectsManager.GetManager(True)
            Dim Extend As TS_WorkCode_Function = Man.GetWorkcode("5").Functions.Single
            Extend.Parameters(0).Value = 90
            Dim Visit = Man.GetWorkcode("8")
            Visit.AddFunction(Man.GetWorkcodeFunctions()(2).Clone(Visit))
            Visit.AddFunction(Man.GetWorkcodeFunctions()(3).Clone(Visit))
            Man.SaveWorkcodes()
            Visit.RemoveFunction(Visit.Functions.First)
            ' The remaining function still hooks the day's calculation.
            Assert.True(Visit.Hooks.Contains(WorkCodeHooks.BeforeCalculateWholeDay))
            Visit.Title = "Visits"
            Man.SaveWorkcodes()

            Man.RefreshFromDB()
            Extend = Man.GetWorkcode("5").Functions.Single
            Assert.Equal("90", Extend.Parameters(0).Value)
            Visit = Man.GetWorkcode("8")
            Assert.Equal({"Visits", "Completamento automatico del giorno di lavoro"}, {Visit.Title, Visit.Functions.Single.Title})
            Assert.Equal(2, ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_workcodes_functions"))

            Visit.Title = "Errand"
            Assert.True(Man.RefreshWorkCode(Visit))
            Assert.Equal("Visits", Man.GetWorkcode("8").Title)
            Assert.Throws(Of Exception)(Function() Man.RefreshWorkCode(New TS_WorkCode()))
        End Using
    End Sub
End Class
