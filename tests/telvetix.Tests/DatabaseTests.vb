Public Class DatabaseTests
    <Fact>
    Public Sub SchemaUpgrade_BringsTheBaseToTheCurrentVersion_AndASecondRunChangesNothing()
        Using db As New TestDatabase("base")
            Assert.Equal(TS_Database.dbConnTry.no_tables, TestDatabase.App.Database.checkDB())
            Assert.True(TestDatabase.App.Database.dbUpdate())
            Assert.Equal(TS_Database.dbConnTry.success, TestDatabase.App.Database.checkDB())
            Dim version As Integer = CInt(TestDatabase.App.GetVersion(True))
            Assert.Equal(version, ToolKit.mysql.Scalar(Of Integer)("SELECT MAX(Ver) FROM ts_updates WHERE Extra = 0"))
            Dim rows As Integer = ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_updates")
            Assert.True(TestDatabase.App.Database.dbUpdate())
            Assert.Equal(rows, ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_updates"))
        End Using
    End Sub
End Class
