Imports System.Windows.Forms

Public Class ListViewRecordTests

    ''' <summary>
    ''' Fills the list as the screen does, re-sorts it with its sorter and gives the time column.
    ''' </summary>
    Private Shared Function Fill(code As String, selection As IUserDept, lv As ListView) As String()
        ' The day range is the single day 4 March 2024, the day of every inserted record.
        Assert.True(Populate_ListViewRecords(code, selection, #3/4/2024#, #3/4/2024#, lv))
        SortByColumn(lv)
        ' Subitem 5 is the Time column among the eleven columns the test adds.
        Return lv.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(5).Text).ToArray
    End Function

    <Fact>
    Public Sub Populate_ListsTheUsersCorrectedRecords_AsTheIniOptionsSay_SortedByTheScreensColumn()
        Using db As New TestDatabase(), started As New StartedApp, screen As New Form, lv As New ListView With {.View = View.Details}
            ToolKit.mysql.Execute("INSERT INTO ts_depts (IdDept, DeptName, IdUpDept) VALUES (2, 'Office', 1)")
            ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Name_Last, Name_First, idDept) VALUES (101, 'Rossi', 'Anna', 2), (102, 'Bianchi', 'Luca', 2)")
            ToolKit.mysql.Execute("INSERT INTO ts_devices (devNum, devName) VALUES (1, 'Door')")
            ' 101: in, a door opening, out (edited later), a manual check-in, an invalid check-out.
            ToolKit.mysql.Execute("INSERT INTO ts_records (idLog, idUser, logTime, logAction, logMode, deviceNum, valid) VALUES " &
                "(1, 101, '2024-03-04 08:00:00', 0, 1, 1, 1), (2, 101, '2024-03-04 09:00:00', 4, 1, 1, 1), " &
                "(3, 101, '2024-03-04 12:00:00', 1, 1, 1, 1), (4, 101, '2024-03-04 13:00:00', 0, 9, 1, 1), " &
                "(5, 101, '2024-03-04 17:00:00', 1, 1, 1, 0), (6, 102, '2024-03-04 08:30:00', 0, 1, 1, 1)")
            ' The history row gives record 3 an edited entry at 12:30, yet the list below still
            ' shows it at 12:00.
            ToolKit.mysql.Execute("INSERT INTO ts_records_history (idLog, idUser, logTime, logAction, editBy) VALUES (3, 101, '2024-03-04 12:30:00', 1, 1)")
            ' The screen passes a user of its department tree and sorts its list on the time column.
            Dim tree As New DepartmentTree()
            tree.FillTree()
            Dim user As TS_User = tree.Find(Function(d) d.IdDept = 2).Users.First(Function(u) u.idUser = 101)
            screen.Controls.Add(lv)
            screen.Show()
            For Each title In {"", "User", "Dept", "Day", "Date", "Time", "Action", "Device", "Mode", "Work code", "Notes"}
                lv.Columns.Add(title)
            Next
            ' Index 5 is the Time column, because the first column has an empty title.
            InitSort(lv, 5)

            ' The options are stored in the INI and persist between fills, so each block turns off
            ' the previous filter before setting its own.
            IniCommands.Write("UserDept", "ApriPorta", "False", "")
            ' With door openings off, record 2 (action 4) is left out. The invalid record 5 is
            ' also left out while Valid is not set, and user 102 is not the selected user.
            Assert.Equal({"08:00:00", "12:00:00", "13:00:00"}, Fill("r1", user, lv))
            ' The name is shown as last name then first name, with the department and device names
            ' looked up from their tables.
            Assert.Equal({"Rossi Anna", "Office", "Door"}, {lv.Items(0).SubItems(1).Text, lv.Items(0).SubItems(2).Text, lv.Items(0).SubItems(7).Text})

            IniCommands.Write("UserDept", "ShowOnlyManual", "True", "")
            ' Only record 4, whose logMode is 9, counts as manual.
            Assert.Equal({"13:00:00"}, Fill("r2", user, lv))

            IniCommands.Write("UserDept", "ShowOnlyManual", "False", "")
            IniCommands.Write("UserDept", "ShowOnlyEdited", "True", "")
            Assert.Equal({"12:00:00"}, Fill("r3", user, lv))
            ' The notes column of the edited record holds the text GFG returns for "Modificata".
            Assert.Equal(GFG("Modificata"), lv.Items(0).SubItems(10).Text)

            IniCommands.Write("UserDept", "ShowOnlyEdited", "False", "")
            IniCommands.Write("UserDept", "ApriPorta", "True", "")
            IniCommands.Write("UserDept", "Valid", "True", "")
            Assert.Equal({"08:00:00", "09:00:00", "12:00:00", "13:00:00", "17:00:00"}, Fill("r4", user, lv))
            ' The invalid record is listed in grey.
            Assert.Equal(Drawing.Color.Gray, lv.Items(4).ForeColor)
            ' Sorting again on the same column reverses the order, putting 17:00 first.
            SortByColumn(lv, 5)
            Assert.Equal("17:00:00", lv.Items(0).SubItems(5).Text)
        End Using
    End Sub

End Class
