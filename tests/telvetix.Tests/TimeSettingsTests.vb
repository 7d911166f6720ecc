''' <summary>
''' The settings the calculation reads: the time settings with their rounding rules, the night band,
''' rules of ts_rules.
''' </summary>
Public Class TimeSettingsTests
    <Fact>
    Public Sub TimeSettings_AreSavedAndLoaded_WithTheRoundingRuleOfTheirSubject_AndTheNightBand()
        Using db As New TestDatabase()
            ' The global settings, as the application keeps them (department 1).
            Dim Saved As New TS_TimeSettings(1, UserDeptType.Dept) With {.Round = 15, .RoundOver = 8, .Overtime_UseSpecialRound = True, .Overtime_Round = 30, .Overtime_RoundOver = 10,
                .RoundIn = 10, .RoundIn_Over = 5, .RoundOut = 20, .RoundOut_Over = 12, .MinTimeBetweenRecords = 2, .MaxTimeBetweenRecords = 720,
                .Saldo_UseExcusedAbsence = True, .Saldo_UseOverTime = False, .Saldo_UseUnexcusedAbsence = True}
            ' Department 1 holds the global settings. Save stores them, and a new object with the
            ' same keys reads them back through Load.
            Saved.Save()
            Dim Loaded As New TS_TimeSettings(1, UserDeptType.Dept)
            Loaded.Load()
            Assert.Equal({15, 8, 30, 10, 10, 5, 20, 12, 2, 720}, {Loaded.Round, Loaded.RoundOver, Loaded.Overtime_Round, Loaded.Overtime_RoundOver, Loaded.RoundIn, Loaded.RoundIn_Over, Loaded.RoundOut, Loaded.RoundOut_Over, Loaded.MinTimeBetweenRecords, Loaded.MaxTimeBetweenRecords})
            Assert.Equal({True, True, False, True}, {Loaded.Overtime_UseSpecialRound, Loaded.Saldo_UseExcusedAbsence, Loaded.Saldo_UseOverTime, Loaded.Saldo_UseUnexcusedAbsence})

            ' A user's own rule is kept apart from the global one.
            Dim Own As New TS_TimeSettings(7, UserDeptType.User) With {.Round = 5, .RoundOver = 3, .RoundIn = 15, .RoundIn_Over = 8}
            ' Only the rounding part is written, as a Rounding rule in ts_rules for user 7, not
            ' for department 1.
            Own.Save_Rounding()
            Dim Rule As New TS_Rule(TS_Rules_Codes.Rounding, 7, UserDeptType.User)
            ' value1 starts with Round;RoundOver and value2 with RoundIn;RoundIn_Over. The
            ' trailing positions are 0 here because Own sets only these four values.
            Assert.Equal({"5;3;0;0;0", "15;8;0;0"}, {Rule.value1, Rule.value2})
            Dim OwnLoaded As New TS_TimeSettings(7, UserDeptType.User)
            ' Load_Rounding parses the rule's two strings back into the four fields.
            OwnLoaded.Load_Rounding(Rule)
            Assert.Equal({5, 3, 15, 8}, {OwnLoaded.Round, OwnLoaded.RoundOver, OwnLoaded.RoundIn, OwnLoaded.RoundIn_Over})
            ' Reloading department 1 still gives 15, which shows that saving the user's rule left
            ' the global row untouched.
            Loaded.Load()
            Assert.Equal(15, Loaded.Round)

            ' An end of 5.5 hours is 05:30, earlier than the 21:00 start, so the band crosses
            ' midnight.
            Dim Night As New TS_DayNight With {.Active = True, .NightStart = TimeSpan.FromHours(21), .NightEnd = TimeSpan.FromHours(5.5)}
            Night.Save()
            Dim NightLoaded As New TS_DayNight
            NightLoaded.Load()
            Assert.Equal({True.ToString, "21:00:00", "05:30:00"}, {NightLoaded.Active.ToString, NightLoaded.NightStart.ToString, NightLoaded.NightEnd.ToString})
        End Using
    End Sub

    <Fact>
    Public Sub Rule_IsSavedOnceForItsKeys_LoadedAndDeleted()
        Using db As New TestDatabase()
            Dim Rule As New TS_Rule With {.code = TS_Rules_Codes.Rounding, .subject_id = 3, .subject_type = UserDeptType.Dept, .value1 = "15;8;0;0;0", .value2 = "0;0;0;0"}
            ' A new rule's save returns the id of the row it stored, which is above 0.
            Assert.True(Rule.save() > 0)
            ' A rule made afresh for the same keys updates the stored row.
            Dim Again As New TS_Rule With {.code = TS_Rules_Codes.Rounding, .subject_id = 3, .subject_type = UserDeptType.Dept, .value1 = "30;15;0;0;0", .value2 = "0;0;0;0"}
            ' The same code, subject id and subject type find the stored row, so this save updates
            ' it and returns its id instead of inserting.
            Assert.Equal(Rule.id, Again.save())
            Dim Loaded As New TS_Rule(TS_Rules_Codes.Rounding, 3, UserDeptType.Dept)
            Assert.True(Loaded.exist)
            Assert.Equal("30;15;0;0;0", Loaded.value1)
            ' The count proves that subject 3 still has a single row after both saves.
            Assert.Equal(1, ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_rules WHERE rls_subj_id = 3"))
            ' A loaded rule that then loads keys with no row saves a row of its own.
            Assert.False(Again.load(TS_Rules_Codes.Rounding, 4, UserDeptType.Dept))
            ' The failed load for subject 4 leaves Again pointing at no stored row, so its save
            ' inserts a row with a new id.
            Assert.NotEqual(Rule.id, Again.save())

            Assert.True(Loaded.delete())
            ' Once the row is deleted, loading the same keys returns False.
            Assert.False(New TS_Rule().load(TS_Rules_Codes.Rounding, 3, UserDeptType.Dept))
        End Using
    End Sub
End Class
