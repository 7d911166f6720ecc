Imports CModule.CloudStructure

''' <summary>
''' The department tree the engine reads (users, calendars, absences, rules, records of a selection),
''' the tree sent to SmartAccess, and the same data through a user of its own.
''' </summary>
Public Class DepartmentTreeTests
    <Fact>
    Public Sub DepartmentTree_OfTheRoot_GivesItsUsersWithTheirCalendarsAbsencesRulesAndRecords()
        Using db As New TestDatabase()
            Seed()
            Dim Tree = EngineWeek.Tree()
            ' Filled again, it holds the same nodes once.
            Tree.FillTree()
            Dim Root = Tree.TopNodes.Single()
            Assert.Equal({1, 2}, Tree.ListAllNodes.Select(Function(d) d.IdDept).ToArray)
            Dim Users = Tree.GetUsers(Root)
            Assert.Equal({"Bianchi Bruno", "Rossi Anna"}, Users.Select(Function(u) u.GetFullName).ToArray)
            Dim Anna = Users(1), Bruno = Users(0)

            ' Everything below the selected root is filled, down to its users.
            Tree.FillCalendars(Root, Monday, Sunday)
            Tree.FillAbsences(Root, Monday, Sunday)
            Tree.FillRules(Root)
            Assert.Equal("Office", New TS_TimeTable(Tree.GetCalendars(Anna, Monday, Sunday).Single().IdTime).Name)
            Assert.Equal("FR", Tree.GetAbsences(Anna, Monday, Sunday).SelectMany(Function(a) a.Records).Single().exCode)
            Assert.Equal({UserDbId(102), 1}, {Tree.GetRules(Bruno).subject_id, Tree.GetRules(Anna).subject_id})

            Dim Records = Tree.GetRecordsDividedByUser(Root, Monday, Sunday, RecordDirections.Both, RecordExtraInformation.None)
            Assert.Equal({17, 14}, {Records(101).Count, Records(102).Count})

            ' SmartAccess fills the tree of the active users from department 1.
            Dim ForSmartAccess As New DepartmentTree()
            ForSmartAccess.FillTree(1, UserDeptType.Officer, FillDirection.Downwards, New DTreeUserOptions(True))
            Dim SA As sa_dept = ForSmartAccess.GetTreeForSmartAccess()
            Assert.Equal("Production", SA.sd(2).dn)
            Assert.Equal({101, 102}, SA.sd(2).du.Keys.OrderBy(Function(k) k).ToArray)
            Assert.Equal("anna", SA.sd(2).du(101).username)
        End Using
    End Sub

    <Fact>
    Public Sub User_ReadsItsOwnCalendarsAbsencesAndRecords_AndIsRenumbered()
        Using db As New TestDatabase()
            Seed()
            Dim Anna As New TS_User(101, False)
            Plan(OfficeTimetable(), Anna, 7, 1)
            Anna.FillCalendars(Nothing, Monday, Sunday)
            Assert.Equal(1, Anna.Calendars.Single().Priority)
            Anna.FillAbsences(Monday, Sunday)
            Assert.Equal("FR", Anna.Absences.SelectMany(Function(a) a.Records).Single().exCode)
            Assert.Equal(17, Anna.GetUserRecords(Monday, Sunday, RecordDirections.Both, RecordExtraInformation.None).Count)

            ' The first free number from 1001 replaces Bruno's, on his punches too.
            Dim Bruno As New TS_User(102, False)
            Using cn = ToolKit.mysql.NewCN(False)
                Assert.True(Bruno.Update_idUser(cn))
            End Using
            Assert.Equal(1001, Bruno.idUser)
            Assert.Equal({0, 15}, {ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_records WHERE idUser = 102"), ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_records WHERE idUser = 1001")})
            Assert.Equal(UserDbId(1001), Bruno.idUser_db)
        End Using
    End Sub
End Class
