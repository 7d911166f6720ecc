/*
 * Exercises TS_Record against a new upgraded database per fact: inserting, updating and reading
 * back a record with its history, note and location rows, the refusal of a second record for the
 * same user and time or its merge through the shadow table, and the display texts for direction,
 * time and device. Extra note, location and pending rows are linked to the record by its idLog.
 */
using System;
using System.Collections.Generic;
using telvetix;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// TS_Record on ts_records and the tables around it (history, note, location, shadow, pending).
    /// </summary>
    public class RecordTests
    {
        /// <summary>
        /// A fixed 08:00 time, so WriteRecordTime and the history row have a known value.
        /// </summary>
        static readonly DateTime Eight = new DateTime(2024, 3, 4, 8, 0, 0);

        [Fact]
        public void Inserted_Noted_Located_Edited_ReadsBackWithItsHistoryCountNoteAndLocation()
        {
            using (new TestDatabase())
            {
                var r = new TS_Record { idUser = 5, logTime = Eight, logAction = ts_directions.Exit, deviceNum = 2 };
                // The insert fills r.idLog, which the note and location rows below link to.
                Assert.True(r.SQLInsert(mysql.NewCN(false)));
                Assert.True(new TS_Record_extra { IdLog = r.idLog, LogNote = "forgot the card", ShowNote = true }.SQLInsert());
                Assert.True(new ts_geoloc { idLog = r.idLog, Latitude = "45.1", Longitude = "9.2", Accuracy = "10" }.SQLInsert());
                r.logTime = Eight.AddMinutes(5);
                // The update with editor 3 moves the time to 08:05 and leaves a history row.
                Assert.True(r.SQLUpdate(3));

                // Loads the record again by its id given as a string.
                var back = new TS_Record(r.idLog.ToString());
                Assert.Equal(Eight.AddMinutes(5), back.logTime);
                Assert.True(back.IsModified);
                Assert.Equal("forgot the card", back.ExtraInfo.LogNote);
                Assert.True(new TS_Record_extra(r.idLog, true).ShowNote);
                Assert.Equal("45.1", back.GeoInfo.Latitude);
                // The history row keeps the time before the update, 08:00, and the editor 3.
                Assert.Equal(new object[] { Eight, 3 }, mysql.FillDT("SELECT logTime, editBy FROM ts_records_history WHERE idLog = @id", r.idLog).Rows[0].ItemArray);
                // The next id does not exist, so GetRecord returns false.
                Assert.False(new TS_Record().GetRecord(r.idLog + 1));
            }
        }

        [Fact]
        public void Insert_OfTheSameUserAndTime_IsRefused_OrWithTheShadowTableTakesTheExistingRecord()
        {
            using (new TestDatabase())
            {
                var first = new TS_Record { idUser = 5, logTime = Eight };
                Assert.True(first.SQLInsert());
                var again = new TS_Record { idUser = 5, logTime = Eight };
                // A second record for the same user and time is refused.
                Assert.False(again.SQLInsert(false, true));
                // With the shadow table it takes the existing record's idLog instead of adding a
                // row.
                Assert.True(again.SQLInsert(true));
                Assert.Equal(first.idLog, again.idLog);
                Assert.Equal(1, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_records"));
                // The shadow table holds the existing record's idLog.
                Assert.Equal(first.idLog, mysql.Scalar<int>("SELECT idLog FROM ts_records_shadow"));
                // Another user at the same time is accepted, so the check covers user and time
                // together.
                Assert.True(new TS_Record { idUser = 6, logTime = Eight }.SQLInsert(false, true));
            }
        }

        [Fact]
        public void DisplayTexts_TranslateTheDirection_AndNameTheDevice_OrThePendingSource()
        {
            using (new TestDatabase())
            {
                var r = new TS_Record { logTime = Eight, logAction = ts_directions.Exit, deviceNum = 2 };
                // FlipEnter changes only the corrected direction; WriteAction still gives the
                // logged Exit.
                r.ChangeRecordState(RecordStateUpdate.FlipEnter);
                Assert.Equal(new[] { "Exit", "Entrance", "08:00" }, new[] { r.WriteAction, r.WriteCorrectedAction, r.WriteRecordTime() });
                // A device number missing from the map is shown as its number in brackets.
                Assert.Equal("[2]", r.WriteDeviceName(new Dictionary<int, string>()));
                Assert.Equal("Gate", r.WriteDeviceName(new Dictionary<int, string> { [2] = "Gate" }));

                var cloud = new TS_Record { idUser = 5, logTime = Eight, logMode = (int)TS_RecordMode.Cloud };
                cloud.SQLInsert();
                mysql.Execute("INSERT INTO ts_records_pending (idLog, logDevice) VALUES (@idLog, @device)", cloud.idLog, "phone");
                // For a cloud record the name comes from its pending row, even with an empty
                // device map.
                Assert.Equal("phone", cloud.WriteDeviceName(new Dictionary<int, string>()));
            }
        }
    }
}
