/*
 * Tests calendars, absences, rules and punch records as read from ts_schedules, ts_schedules_ex
 * and the department tree, each test inside its own TestDatabase. CalendarTests loads one calendar
 * row directly and gathers a user's calendars and absences for a period. DepartmentTests seeds
 * three departments under department 1 and four users through Seed. It then fills CDepartmentTree
 * downwards, upwards or both ways and checks which nodes and users it holds. It also checks what a
 * user inherits from the departments above and which records a selection returns by direction and
 * extra information.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CModule.Classes.Database;
using CModule.Classes.Presence;
using telvetix;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// Calendars (ts_schedules) and absences (ts_schedules_ex) of a user.
    /// </summary>
    public class CalendarTests
    {
        [Fact]
        public void Calendar_LoadsItsRow_AndAUserGathersItsCalendarsAndAbsencesOfAPeriod()
        {
            using (new TestDatabase())
            {
                var tt = TimeTableTests.Office();
                tt.Save();
                var u = new CTS_User { idUser = 10 };
                u.Save(out UserSaveResult _);
                // This is the March plan with priority 2 and Set1 '221'. The June row is a
                // calendar of the same user that lies outside the period filled below.
                int plan = mysql.Execute_ReturnInsert("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, IdTime, StartDate, EndDate, Priority, Set1) VALUES (@u, 1, @t, '2024-03-01', '2024-03-31', 2, '221')", u.idUser_db, tt.id);
                mysql.Execute("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, IdTime, StartDate, EndDate, Set1) VALUES (@u, 1, @t, '2024-06-01', '2024-06-30', '111')", u.idUser_db, tt.id);

                var c = new CTS_Calendar(plan.ToString(), mysql.NewCN());
                Assert.Equal(new object[] { UserDeptType.User, u.idUser_db, tt.id, new DateTime(2024, 3, 31), 2 }, new object[] { c.UserDept.type, c.UserDept.id, c.IdTime, c.EndDate, c.Priority });
                // From Set1 '221' the calendar reports alternate weeks enabled, with WeekYes 2 and
                // WeekNo 1.
                Assert.Equal(new object[] { true, 2, 1 }, new object[] { c.AlternateWeeks.Enabled, c.AlternateWeeks.WeekYes, c.AlternateWeeks.WeekNo });
                // The calendar takes its colour from its time table.
                Assert.Equal(tt.GetColor(), c.Color);
                Assert.True(CTS_Calendar.CheckPlanExists(plan));
                Assert.False(CTS_Calendar.CheckPlanExists(plan + 100));

                // The period 10 March to 10 April overlaps only the March plan, so the June row is
                // not gathered.
                u.FillCalendars(new DateTime(2024, 3, 10), new DateTime(2024, 4, 10));
                Assert.Equal(new[] { plan }, u.Calendars.Select(x => x.IdSched));

                // Four rows are inserted. The first is a 3-day holiday starting 28 February. The
                // second is a doctor visit on 5 March with exLen_time 120. The third has
                // TypeDeptUser 0 but carries the user's id, and the fourth falls in April.
                mysql.Execute("INSERT INTO ts_schedules_ex (idDeptUser, TypeDeptUser, DayStart, exLen_days, exLen_time, exWhy, exCode) VALUES " +
                    "(@u, 1, '2024-02-28', 3, -1, 'Holiday', 'H'), (@u, 1, '2024-03-05', 1, 120, 'Doctor', 'D'), (@u, 0, '2024-03-06', 1, -1, 'Department', 'X'), (@u, 1, '2024-04-01', 1, -1, 'Later', 'L')", u.idUser_db);
                // For March only Holiday, which runs into March from 28 February, and Doctor are
                // gathered, in a single Absences entry. The TypeDeptUser 0 row is not taken as the
                // user's although its id matches, and the April row is outside the period.
                u.FillAbsences(new DateTime(2024, 3, 1), new DateTime(2024, 3, 31));
                Assert.Equal(new[] { "Holiday", "Doctor" }, u.Absences.Single().Records.Select(r => r.exWhy));
                Assert.Equal(120, u.Absences[0].Records[1].exLen_time);
            }
        }
    }

    /// <summary>
    /// CDepartmentTree on ts_depts and ts_users: General (1) holds Production (2) and Office (4);
    /// Production holds Assembly (3).
    /// </summary>
    public class DepartmentTests
    {
        /// <summary>
        /// March starts the one-month period for calendars and absences. Eight, 08:00 on 4 March,
        /// is the base of the punch times in the record test.
        /// </summary>
        static readonly DateTime March = new DateTime(2024, 3, 1), Eight = new DateTime(2024, 3, 4, 8, 0, 0);

        /// <summary>
        /// Verdi (10) and Bianchi (11) in Assembly, Neri (12, disabled) in Production, Rossi (13) in Office.
        /// </summary>
        static CTS_User[] Seed()
        {
            // Department 1 is not inserted here, and the tests rely on it already being present as
            // the root.
            mysql.Execute("INSERT INTO ts_depts (IdDept, DeptName, IdUpDept) VALUES (2, 'Production', 1), (3, 'Assembly', 2), (4, 'Office', 1)");
            var users = new[]
            {
                new CTS_User { idUser = 10, Cognome = "Verdi", idDept = 3 },
                new CTS_User { idUser = 11, Cognome = "Bianchi", idDept = 3 },
                new CTS_User { idUser = 12, Cognome = "Neri", idDept = 2, enabled = false },
                new CTS_User { idUser = 13, Cognome = "Rossi", idDept = 4 }
            };
            foreach (CTS_User u in users)
                Assert.True(u.Save(out UserSaveResult _));
            return users;
        }

        static int[] Ids(CDepartmentTree tree) => tree.ListAllNodes.Select(d => d.IdDept).ToArray();

        static string[] Names(IEnumerable<CTS_User> users) => users.Select(u => u.Cognome).ToArray();

        [Fact]
        public void FillTree_DownFromTheRoot_WithItsUsersSorted_ItsNames_AndAVisibleSubtree()
        {
            using (new TestDatabase())
            {
                Seed();
                var tree = new CDepartmentTree();
                tree.FillTree(new DTreeUserOptions { ShowInactive = true });
                // filled again, it holds the same nodes once
                tree.FillTree(new DTreeUserOptions { ShowInactive = true });

                Assert.Equal(new[] { 1, 2, 3, 4 }, Ids(tree));
                // Called without a department, GetUsers returns the users sorted by surname and
                // leaves out disabled Neri, even with ShowInactive set.
                Assert.Equal(new[] { "Bianchi", "Rossi", "Verdi" }, Names(tree.GetUsers()));
                // For Production with true, the list takes in Assembly's users below it and also
                // Neri.
                Assert.Equal(new[] { "Bianchi", "Neri", "Verdi" }, Names(tree.GetUsers(new CTS_Department { IdDept = 2 }, true)));
                // The names are indexed by department id.
                Assert.Equal("Assembly", tree.GetDepatmentsNames()[3]);

                // With the highest visible department set to Production, only Production and its
                // subdepartment Assembly stay visible.
                tree.HighestVisibileDepartment = 2;
                Assert.Equal(new[] { 2, 3 }, tree.ListAllNodes.Where(d => d.IsVisible).Select(d => d.IdDept));
            }
        }

        [Fact]
        public void FillTree_UpFromAUser_OrBothWaysFromAUserOrADepartment()
        {
            using (new TestDatabase())
            {
                CTS_User verdi = Seed()[0];
                var tree = new CDepartmentTree();

                // Filling upwards from Verdi holds only the chain from Assembly to the root, with
                // Verdi as its only user and not his colleague Bianchi.
                tree.FillTree(new CTS_User(verdi.idUser_db), EFillDirection.Upwards);
                Assert.Equal(new[] { 1, 2, 3 }, Ids(tree));
                Assert.Equal(new[] { "Verdi" }, Names(tree.GetUsers()));

                // Filling both ways from the user gives the same result, since Assembly has no
                // subdepartments. The user works whether given through the constructor or through
                // idUser_db alone.
                tree.FillTree(new CTS_User { idUser_db = verdi.idUser_db }, EFillDirection.Both);
                Assert.Equal(new[] { 1, 2, 3 }, Ids(tree));
                Assert.Equal(new[] { "Verdi" }, Names(tree.GetUsers()));

                // Filling both ways from Production reaches up to the root and down to Assembly
                // but not to the sibling Office. Disabled Neri is again left out.
                tree.FillTree(new CTS_Department("2"), EFillDirection.Both);
                Assert.Equal(new[] { 1, 2, 3 }, Ids(tree));
                Assert.Equal(new[] { "Bianchi", "Verdi" }, Names(tree.GetUsers()));

                // A user cannot be the start of a downward fill.
                Assert.ThrowsAny<Exception>(() => tree.FillTree(new CTS_User { idUser_db = verdi.idUser_db }, EFillDirection.Downwards));
            }
        }

        [Fact]
        public void ForAUser_CalendarsAbsencesAndRules_AreItsOwnFirst_ThenThoseUpItsDepartments()
        {
            using (new TestDatabase())
            {
                int dbId = Seed()[0].idUser_db;
                // The calendars are the user's own for March, Production's until 10 March,
                // General's for the year, and Assembly's for April only, which is outside the
                // period.
                int own = mysql.Execute_ReturnInsert("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, StartDate, EndDate, Set1) VALUES (@u, 1, '2024-03-01', '2024-03-31', '111')", dbId);
                int production = mysql.Execute_ReturnInsert("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, StartDate, EndDate, Set1) VALUES (2, 0, '2024-01-01', '2024-03-10', '111')");
                int general = mysql.Execute_ReturnInsert("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, StartDate, EndDate, Set1) VALUES (1, 0, '2024-01-01', '2024-12-31', '111')");
                mysql.Execute("INSERT INTO ts_schedules (IdDeptUser, TypeDeptUser, StartDate, EndDate, Set1) VALUES (3, 0, '2024-04-01', '2024-04-30', '111')");
                mysql.Execute("INSERT INTO ts_schedules_ex (idDeptUser, TypeDeptUser, DayStart, exWhy) VALUES (@u, 1, '2024-03-05', 'Own'), (2, 0, '2024-03-20', 'Production'), (2, 0, '2024-04-10', 'April')", dbId);
                // The Rounding rule is set on Production as a department, and Assembly gets none.
                new CTS_Rule(ETS_Rules_Code.Rounding, 2, (int)UserDeptType.Dept) { value1 = "10" }.save();

                var tree = new CDepartmentTree();
                tree.FillTree();
                CTS_User verdi = tree.GetUsers().Single(u => u.idUser == 10);
                DateTime end = March.AddMonths(1).AddDays(-1);

                tree.FillCalendars(verdi, March, end);
                // Calendars come with the user's own first, then up the departments nearest first.
                // Assembly's only row, in April, is outside the period.
                Assert.Equal(new[] { own, production, general }, tree.GetCalendars(verdi, March, end).Select(c => c.IdSched));
                // With use_dept_plan off, only the user's own calendar remains.
                verdi.Rules.use_dept_plan = false;
                Assert.Equal(new[] { own }, tree.GetCalendars(verdi, March, end).Select(c => c.IdSched));

                tree.FillAbcenses(verdi, March, end);
                // Absences follow the same order: the user's own, then Production's of 20 March.
                // Production's April row falls outside the period.
                Assert.Equal(new[] { "Own", "Production" }, tree.GetAbsences(verdi, March, end).SelectMany(a => a.Records).Select(r => r.exWhy));

                tree.FillRules(verdi);
                // Neither Verdi nor Assembly has a rule, so Production's value 10 applies.
                Assert.Equal("10", tree.GetRules(verdi).value1);
                new CTS_Rule(ETS_Rules_Code.Rounding, verdi.idUser_db, (int)UserDeptType.User) { value1 = "5" }.save();
                // After the user's own rule is saved, filling again makes it take the place of the
                // department's rule.
                tree.FillRules(verdi);
                Assert.Equal("5", tree.GetRules(verdi).value1);
            }
        }

        [Fact]
        public void Records_OfASelection_ByDirectionAndExtraInformation()
        {
            using (new TestDatabase())
            {
                Seed();
                // User 10 punches an entrance at 08:00, a door opening at 09:00, an exit at 12:00
                // and an entrance at 08:00 the next day. Rossi punches an entrance at 08:30, and
                // an invalid exit at 17:00 follows for user 10.
                foreach (var r in new[] { (10, 0, ts_directions.Entrance), (10, 60, ts_directions.OpenDoor), (10, 240, ts_directions.Exit), (13, 30, ts_directions.Entrance), (10, 60 * 24, ts_directions.Entrance) })
                    new TS_Record { idUser = r.Item1, logTime = Eight.AddMinutes(r.Item2), logAction = r.Item3 }.SQLInsert();
                new TS_Record { idUser = 10, logTime = Eight.AddHours(9), logAction = ts_directions.Exit, Valid = false }.SQLInsert();
                var noon = new TS_Record();
                // The test relies on log ids following the insert order, so id 3 is the 12:00
                // exit.
                noon.GetRecord(3);
                new TS_Record_extra { IdLog = 3, LogNote = "lunch" }.SQLInsert();
                new ts_geoloc { idLog = 3, Latitude = "45.1" }.SQLInsert();
                // This update is what makes the record come back with IsModified set when history
                // is asked for.
                noon.SQLUpdate(1);

                var tree = new CDepartmentTree();
                tree.FillTree();
                CTS_Department production = tree.Find(d => d.IdDept == 2);
                // The window is the whole of 4 March and ends one second before midnight, so the
                // next day's entrance is never counted.
                string Times(CModule.Interfaces.IUserDept sel, RecordDirections dir, RecordExtraInformation extra = RecordExtraInformation.None) =>
                    string.Join(" ", tree.GetRecords(sel, Eight.Date, Eight.Date.AddDays(1).AddSeconds(-1), dir, extra).Select(r => r.logTime.ToString("HHmm")));

                // Production covers users 10 and 11 through Assembly, so Rossi's 08:30 is absent.
                // The exit list omits the invalid 17:00, and presence takes entrances and exits
                // but not the door opening.
                Assert.Equal("0800", Times(production, RecordDirections.GetEntrance));
                Assert.Equal("1200", Times(production, RecordDirections.GetExits));
                Assert.Equal("0800 1200", Times(production, RecordDirections.GetPresence));
                Assert.Equal("0800 0900", Times(production, RecordDirections.GetEntrance | RecordDirections.GetOpenDoor));
                // GetInvalid adds the 17:00 exit that was stored with Valid false.
                Assert.Equal("0800 0900 1200 1700", Times(production, RecordDirections.GetAllRecords, RecordExtraInformation.GetInvalid));
                // From the root, Rossi's 08:30 in Office is included.
                Assert.Equal("0800 0830 0900 1200", Times(tree.TopNodes[0], RecordDirections.GetAllRecords));
                Assert.Equal("0830", Times(tree.GetUsers().Single(u => u.idUser == 13), RecordDirections.GetAllRecords));

                // Up to 13:00 only the 12:00 exit matches. It comes back with the note, the
                // location and the modified flag attached above.
                TS_Record back = tree.GetRecords(production, Eight.Date, Eight.AddHours(5), RecordDirections.GetExits,
                    RecordExtraInformation.GetExtra | RecordExtraInformation.GetGeo | RecordExtraInformation.GetHistory).Single();
                Assert.Equal(new object[] { "lunch", "45.1", true }, new object[] { back.ExtraInfo.LogNote, back.GeoInfo.Latitude, back.IsModified });
                // Divided by user, only users with punches in the window appear, which are 10 and
                // 13.
                Assert.Equal(new[] { 10, 13 }, tree.GetRecordsDividedByUser(Eight.Date, Eight.AddHours(5), RecordDirections.GetAllRecords, RecordExtraInformation.None).Keys.OrderBy(k => k));
            }
        }
    }
}
