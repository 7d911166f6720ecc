''' <summary>
''' The calculation engine on the shared week (EngineWeek): corrected records of a selection, the
''' report of a user, whether a user is in service, timelines from timetables.
''' </summary>
Public Class CalculationEngineTests

    ''' <summary>A corrected punch as "HH:mm in|out|door pair|dropped", found by user and punched time.</summary>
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
End Class
