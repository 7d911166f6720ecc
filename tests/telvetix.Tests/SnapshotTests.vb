''' <summary>
''' The JSON snapshot of a calculated period (SerializeCalcPeriod / DeSerializeCalcPeriod) on the
''' shared week (EngineWeek).
''' </summary>
Public Class SnapshotTests

    <Fact>
    Public Sub Snapshot_OfAReport_ReadBackAndCalculated_GivesTheSameWeek()
        ' TestDatabase creates a fresh database and drops it on Dispose, and AppFolders gives the
        ' test folders of its own.
        Using db As New TestDatabase(), Folders As New AppFolders()
            Seed()
            Dim Tree = EngineWeek.Tree()
            Tree.FillRules()
            Dim Anna = Tree.GetUsers().Single(Function(u) u.idUser = 101)
            Tree.FillCalendars(Monday, Sunday)
            Tree.FillAbsences(Monday, Sunday)
            ' Records are fetched between the engine's own calculation start and end dates for the
            ' week, and only user 101's list is kept from the per-user dictionary.
            Dim Records = Tree.GetRecordsDividedByUser(TS_CalcPeriod.GetCalcDateStart(Monday), TS_CalcPeriod.GetCalcDateEnd(Sunday), RecordDirections.Both, RecordExtraInformation.None)(101)
            Dim Engine = NewEngine()
            ' With SerializeResult set, Calc writes the period to
            ' SerializedReports\report_before.json, which is the file read back below, so the test
            ' depends on this flag.
            Engine.SerializeResult = True
            Dim Period = Engine.GetReportData(Tree, Records, Anna, Monday, Sunday)
            Engine.Calc(Period)

            Dim Snapshot = TS_CalculationEngine.DeSerializeCalcPeriod(Path.Combine(tsglobal.Folder.App, "SerializedReports") & "\report_before.json")
            Dim Again = NewEngine()
            ' A second engine prepares and recalculates the period from the JSON alone, so the
            ' comparison checks that the snapshot holds everything the calculation needs.
            Again.Test(Snapshot)
            Again.Calc(Snapshot)
            Assert.True(Period = Snapshot)
            ' Anna's week as the report books it (CalculationEngineTests), from the snapshot.
            Assert.Equal({
                "cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 0/0 disc 0/0 svc 480/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 90/0 disc 30/0 svc 600/0 absG 0 absNG 0 pause 0",
                "cal 480 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 480 absNG 0 pause 0",
                "cal 480 ord 480/0 ot 0/10 disc 0/230 svc 480/240 absG 0 absNG 0 pause 0",
                "cal 0 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 0 pause 0",
                "cal 0 ord 0/0 ot 0/0 disc 0/0 svc 0/0 absG 0 absNG 0 pause 0"}, Enumerable.Range(0, 7).Select(Function(i) Totals(Snapshot.Days(Monday.AddDays(i)))))
            ' Wednesday, index 2, is the day with 90 minutes of overtime. Work code 5's extension
            ' is recorded as its message.
            Assert.Equal({"19:00: maximum overtime extended by 01:00 (work code 5)"}, Snapshot.Days(Monday.AddDays(2)).Observations.WorkCodeMessages)
        End Using
    End Sub
End Class
