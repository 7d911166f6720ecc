/*
 * Builds an office timetable in memory with Office(), saves it, and checks what loading,
 * per-weekday validation, reload and delete return. Two validation tests add a second segment that
 * breaks Monday's plan and read its error message, which names the day in en-US after
 * PrepareLanguages. Other tests turn a day's planned points into virtual records, check colours of
 * saved timetables, convert a row of the old week-pattern format, and save CTS_Rule by key as an
 * update. Every test but the planned-points one works on a database opened by a using of
 * TestDatabase.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using CModule.Classes.Database;
using CModule.Classes.Presence;
using telvetix;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// The C# timetable model (CTS_TimeTable and its parts) on ts_timetables, and the rules on ts_rules.
    /// </summary>
    public class TimeTableTests
    {
        /// <summary>
        /// H8 is both the 08:00 start time and the eight-hour service duration.
        /// </summary>
        static readonly TimeSpan H8 = TimeSpan.FromHours(8), H12 = TimeSpan.FromHours(12);

        /// <summary>
        /// Monday to Friday 08:00, eight hours of service with a fixed half-hour pause at 12:00.
        /// </summary>
        internal static CTS_TimeTable Office()
        {
            var seg = new CTS_TimeSegment(ESegmentType.TimeWithPause);
            // Days is indexed by DayOfWeek (Sunday 0), so d from 1 to 5 fills Monday to Friday,
            // and the weekend keeps its default chunks; the test below expects Sunday's service to
            // total 0.
            for (int d = 1; d <= 5; d++)
            {
                seg.Days[d].ServiceChunk.StartTime = H8;
                seg.Days[d].ServiceChunk.Duration = H8;
                seg.Days[d].BreakChunk.StartTime = H12;
                // The tests expect 480 minutes of service, 30 of pause and an end at 16:30, that
                // is 08:00 plus 8 h of service plus the 30-minute pause.
                seg.Days[d].BreakChunk.Duration = TimeSpan.FromMinutes(30);
            }
            var tt = new CTS_TimeTable { Name = "Office", ShortName = "OF" };
            tt.AddSegment(seg);
            return tt;
        }

        [Fact]
        public void TimeTable_Saved_LoadsWithItsSegments_ValidatedPerWeekday_ReloadsAndDeletes()
        {
            using (new TestDatabase())
            {
                var tt = Office();
                Assert.True(tt.Save());
                // The constructor with an id reads the stored row again, so the asserts below
                // check what went through the database, not the object that was saved.
                var back = new CTS_TimeTable(tt.id);
                Assert.True(back.Valid);
                // DisplayMember joins the short name and the name as "OF - Office".
                Assert.Equal("OF - Office", back.DisplayMember);
                CTimeTableValidationDay monday = back.ValidatedDays[(int)DayOfWeek.Monday];
                // TotalService and TotalPause are counts of minutes (480 = 8 h), while StartTime
                // and EndTime are TimeSpans; comparing object arrays checks all four in one
                // assert.
                Assert.Equal(new object[] { 480, 30, H8, new TimeSpan(16, 30, 0) }, new object[] { monday.TotalService, monday.TotalPause, monday.StartTime, monday.EndTime });
                Assert.Equal(0, back.ValidatedDays[(int)DayOfWeek.Sunday].TotalService);

                // The name changes only in the table, so Reload must read the row again to see
                // "Office 2".
                mysql.Execute("UPDATE ts_timetables SET timeName = @n WHERE idTime = @id", "Office 2", tt.id);
                back.Reload();
                Assert.Equal("Office 2", back.Name);
                // After Reload there is still one segment: reloading replaces the segments and
                // does not add to them.
                Assert.Single(back.Segments);
                Assert.True(back.Delete());
                // Loading an id that has no row leaves id at 0.
                Assert.Equal(0, new CTS_TimeTable(tt.id).id);
            }
        }

        /// <summary>
        /// The application's day names (Comune.APP.WriteDay), as its start prepares them
        /// (TS_Application.Inizializza runs PreparaLangs), with the language set to en-US in a
        /// settings folder of the test's own.
        /// </summary>
        static void PrepareLanguages()
        {
            // Both values are static and shared with other tests, so they are saved here and put
            // back in the finally block.
            string saved = tsglobal.Folder.User, savedIni = IniCommands.UserRoamingSettingsPath;
            // The folder name is unique for each call and ends in a separator, because the next
            // line appends the file name directly.
            tsglobal.Folder.User = Path.Combine(Path.GetTempPath(), "langs-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            IniCommands.UserRoamingSettingsPath = tsglobal.Folder.User + "mysettings.ini";
            try
            {
                IniCommands.Write("main", "Culture", "en-US", IniCommands.UserRoamingSettingsPath);
                // PreparaLangs is a non-public instance method, called by reflection on the shared
                // application object; it reads the Culture that was just written to the test's
                // settings file.
                typeof(TS_Application).GetMethod("PreparaLangs", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(TestDatabase.App, null);
            }
            finally
            {
                // Only the folder and the two settings are restored; the languages that were
                // loaded stay in effect for the test.
                Directory.Delete(tsglobal.Folder.User, true);
                tsglobal.Folder.User = saved;
                IniCommands.UserRoamingSettingsPath = savedIni;
            }
        }

        [Fact]
        public void ValidateHours_RefusesSegmentsThatOverlapOnADay_OnThatDayOnly()
        {
            using (new TestDatabase())
            {
                PrepareLanguages();
                var tt = Office();
                var late = new CTS_TimeSegment(ESegmentType.Time);
                // Monday 10:00 to 14:00 lies inside the office service from 08:00 to 16:30, so the
                // two segments clash on Monday only.
                late.Days[(int)DayOfWeek.Monday].ServiceChunk.StartTime = TimeSpan.FromHours(10);
                late.Days[(int)DayOfWeek.Monday].ServiceChunk.Duration = TimeSpan.FromHours(4);
                tt.AddSegment(late);

                Assert.False(tt.Valid);
                Assert.False(tt.ValidatedDays[(int)DayOfWeek.Monday].Valid);
                Assert.True(tt.ValidatedDays[(int)DayOfWeek.Tuesday].Valid);
                // The day name in the message comes from the en-US names that PrepareLanguages
                // loaded.
                Assert.Equal("Conflitto orario tra segmenti (1) (Monday)", late.ErrorMessage);
            }
        }

        [Fact]
        public void ValidateHours_RefusesAnAutomaticPauseAsLongAsTheDaysService()
        {
            using (new TestDatabase())
            {
                PrepareLanguages();
                var tt = Office();
                var pause = new CTS_TimeSegment(ESegmentType.Pause);
                // An 8-hour automatic pause is as long as Monday's 8 hours of service, which is
                // enough to be refused.
                pause.Days[(int)DayOfWeek.Monday].BreakChunk.Duration = H8;
                tt.AddSegment(pause);

                Assert.False(tt.Valid);
                Assert.Equal("Monday: la pausa eccede la durata del servizio giornaliero", pause.ErrorMessage);
            }
        }

        [Fact]
        public void PlannedPoints_GiveTheDayTotals_AndVirtualRecords()
        {
            // No database is needed: the time lines are generated from the timetable in memory,
            // one for each weekday and indexed by DayOfWeek.
            CTS_TimeLine monday = CTS_CalculationEngine.GenerateTimeLinesFromTimeTable(Office())[(int)DayOfWeek.Monday];
            // Totals are filled only by CalculateTotals, so it runs before they are read.
            monday.CalculateTotals();
            Assert.Equal(new object[] { 480, 30, H8, new TimeSpan(16, 30, 0) }, new object[] { monday.TotalService, monday.TotalBreak, monday.StartOfServiceTime, monday.EndOfServiceTime });

            var day = new DateTime(2024, 3, 4);
            // Monday's four points give entrance 08:00, exit 12:00, entrance 12:30 and exit 16:30;
            // the third record therefore sits 12.5 hours into the day.
            TS_Record[] records = monday.TimePoints.Select(p => p.GenerateVirtualRecord(day)).ToArray();
            Assert.Equal(new[] { ts_directions.Entrance, ts_directions.Exit, ts_directions.Entrance, ts_directions.Exit }, records.Select(r => r.logAction).ToArray());
            Assert.Equal(day.AddHours(12.5), records[2].logTime);
            Assert.All(records, r => Assert.Equal(RecordSource.VirtualCalendar, r.RecordState));
        }

        [Fact]
        public void Colour_OnlyForASavedTimeTable_VisibleAndDistinctFromAnother()
        {
            using (new TestDatabase())
            {
                // A timetable that was never saved has no colour.
                Assert.Null(Office().GetColor());
                var a = Office();
                var b = Office();
                a.Save();
                b.Save();
                var ca = a.GetColor().Value;
                Assert.Equal(255, ca.A);
                // At least one channel of 80 or more keeps the colour away from near-black.
                Assert.True(Math.Max(ca.R, Math.Max(ca.G, ca.B)) >= 80);
                Assert.NotEqual(ca, b.GetColor().Value);
            }
        }

        [Fact]
        public void ConvertOldTimeTables_TurnsTheWeekPatternsIntoASegment()
        {
            using (new TestDatabase("base"))
            {
                string week = "04800480048004800480048004800480048004800000000000000000";
                string pause = "07200030072000300720003007200030072000300000000000000000";
                // maxLateIn and maxOvertime_day of the old row are read back below as
                // allineamento_in.post and MaxOvertime_day.
                mysql.Execute("INSERT INTO ts_timetables (timeName, weekTime, weekPause, maxLateIn, maxOvertime_day) VALUES ('Old', @w, @p, 5, 120)", week, pause);
                // The query adds a timeShortName column holding NULL, so the row the converter
                // reads has that column.
                var tt = CTS_TimeTable.ConvertOldTimeTables(mysql.FillDT("SELECT *, NULL AS timeShortName FROM ts_timetables").Rows[0]);

                CTS_TimeSegment seg = tt.Segments.Single();
                Assert.Equal(ESegmentType.TimeWithPause, seg.Type);
                Assert.Equal(5, seg.allineamento_in.post);
                Assert.Equal(H8, seg.Days[(int)DayOfWeek.Monday].ServiceChunk.StartTime);
                Assert.Equal(H12, seg.Days[(int)DayOfWeek.Friday].BreakChunk.StartTime);
                Assert.Equal(TimeSpan.Zero, seg.Days[(int)DayOfWeek.Sunday].ServiceChunk.Duration);
                Assert.Equal(120, tt.MaxOvertime_day);
                Assert.True(tt.Valid);
            }
        }

        [Fact]
        public void Rule_SavedUnderItsKey_LoadsAgain_IsUpdatedNotDuplicated_AndDeleted()
        {
            using (new TestDatabase())
            {
                // early is created before any row exists; when it is saved later, it still updates
                // the row that rule created.
                var early = new CTS_Rule(ETS_Rules_Code.Rounding, 3, (int)UserDeptType.User);
                var rule = new CTS_Rule(ETS_Rules_Code.Rounding, 3, (int)UserDeptType.User);
                Assert.False(rule.exist);
                rule.value1 = "15";
                Assert.True(rule.save() > 0);

                early.value1 = "30";
                // Saving under the same code, subject and type returns the existing row's id, so
                // the rule is updated and not duplicated.
                Assert.Equal(rule.id, early.save());
                var back = new CTS_Rule(ETS_Rules_Code.Rounding, 3, (int)UserDeptType.User);
                // value2 was never set and stays null; rls_name is stored as the code's name.
                Assert.Equal(new[] { "30", null, "Rounding" }, new[] { back.value1, back.value2, mysql.Scalar<string>("SELECT rls_name FROM ts_rules WHERE rls_subj_id = 3") });
                // The same subject with the Dept type is a different key and finds no row.
                Assert.False(new CTS_Rule(ETS_Rules_Code.Rounding, 3, (int)UserDeptType.Dept).exist);
                // a loaded rule that then loads a key with no row saves a row of its own
                Assert.False(early.load(ETS_Rules_Code.Rounding, 4, (int)UserDeptType.User));
                // After a load that finds no row, the id it held earlier is not reused, and saving
                // creates a new row for subject 4.
                Assert.NotEqual(rule.id, early.save());

                Assert.True(back.delete());
                Assert.False(back.exist);
                // The row created for subject 4 does not count here, so the delete leaves no rows
                // for subject 3.
                Assert.Equal(0, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_rules WHERE rls_subj_id = 3"));
            }
        }
    }
}
