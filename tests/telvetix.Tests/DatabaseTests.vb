Imports System.Diagnostics

Public Class DatabaseTests
    <Fact>
    Public Sub SchemaUpgrade_BringsTheBaseToTheCurrentVersion_AndASecondRunChangesNothing()
        Using db As New TestDatabase("base")
            Assert.Equal(TS_Database.dbConnTry.no_tables, TestDatabase.App.Database.checkDB())
            Assert.True(TestDatabase.App.Database.dbUpdate())
            Assert.Equal(TS_Database.dbConnTry.success, TestDatabase.App.Database.checkDB())
            ' The upgrade must record the current version: GetVersion(True), converted to Integer,
            ' has to equal the highest Ver among the ts_updates rows whose Extra is 0.
            Dim version As Integer = CInt(TestDatabase.App.GetVersion(True))
            Assert.Equal(version, ToolKit.mysql.Scalar(Of Integer)("SELECT MAX(Ver) FROM ts_updates WHERE Extra = 0"))
            ' The row count taken before a second dbUpdate must be the same after it, so an
            ' upgrade that was already applied writes no new ts_updates rows.
            Dim rows As Integer = ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_updates")
            Assert.True(TestDatabase.App.Database.dbUpdate())
            Assert.Equal(rows, ToolKit.mysql.Scalar(Of Integer)("SELECT COUNT(*) FROM ts_updates"))
        End Using
    End Sub

    <Fact>
    Public Sub Settings_SavedToTheIniWithTheirPasswordEncrypted_LoadedReset_AndChecked()
        Using folders As New AppFolders
            ' The password is a marker string. The check after Save shows it is not written to the
            ' ini as plain text, while Load must give it back unchanged.
            Dim saved As New TS_Database With {.Addr = "127.0.0.1", .Name = "iaccess_ts", .User = "iaccess", .Psw = "not-the-password"}
            saved.Save()
            Assert.DoesNotContain("not-the-password", File.ReadAllText(IniCommands.iniPath))
            Dim loaded As New TS_Database
            loaded.Load()
            Assert.Equal("127.0.0.1", loaded.Addr)
            Assert.Equal("not-the-password", loaded.Psw)
            ' Arguments are evaluated left to right, so GetConnectionString runs before
            ' ToolKit.mysql.ConnectionString is read; the dump test relies on that call setting
            ' the global string.
            Assert.Equal(loaded.GetConnectionString(), ToolKit.mysql.ConnectionString)
            Assert.Equal(TS_Database.dbConnTry.failed, loaded.checkDB())

            ' Reset must rewrite the ini itself: a new instance loaded afterwards gets the default
            ' address and the same Psw as an instance that was never loaded.
            loaded.Reset()
            Dim reset As New TS_Database
            reset.Load()
            Assert.Equal("localhost", reset.Addr)
            Assert.Equal(New TS_Database().Psw, reset.Psw)
        End Using
    End Sub

    <Fact>
    Public Sub DumpAndRestore_WithTheMariaDBClient_ZippedAndUnzipped()
        ' These are disposed in reverse order: target, source, the client links, then the folders.
        ' The client must exist before Dump and Restore start the command-line tools.
        Using folders As New AppFolders, client As New MariaDBClient, source As New TestDatabase(), target As New TestDatabase(Nothing)
            Dim database As TS_Database = TestDatabase.App.Database
            Dim dumpPath As String = database.dumpPath
            Try
                database.Name = source.Name
                database.GetConnectionString()
                ToolKit.mysql.Execute("INSERT INTO ts_records (idUser, logTime) VALUES (7, @time)", New Date(2024, 3, 1, 8, 0, 0))
                database.dumpPath = folders.Dir
                Assert.True(database.Dump())
                ' This is the archive name Dump is expected to write under dumpPath: the folder,
                ' "TS_Backup_", today's date as year_month_day, then ".tsz".
                Dim zip As String = folders.Dir & "TS_Backup_" & Today.ToString("yyyy_MM_dd") & ".tsz"

                ' Single fails unless the archive held exactly one file; that file is moved to
                ' restore.sql in the temporary folder, where Restore reads it.
                ToolKit.SharpZip.ExtractZipFile(zip, "", folders.Dir & "unzipped")
                File.Move(Directory.GetFiles(folders.Dir & "unzipped").Single(), tsglobal.Folder.Tmp & "restore.sql")
                File.WriteAllText(tsglobal.Folder.Tmp & "db_key.txt", "db-token")
                database.Name = target.Name
                database.GetConnectionString()
                Assert.True(database.Restore())
                Assert.Equal(7, ToolKit.mysql.Scalar(Of Integer)("SELECT idUser FROM ts_records"))
                Assert.Equal("db-token", ToolKit.mysql.Scalar(Of String)("SELECT Val1 FROM ts_settings WHERE Cod = 8"))
                Assert.False(File.Exists(tsglobal.Folder.Tmp & "restore.sql"))

                ' A dump that mysqldump refuses or that cannot be zipped, and a restore that mysql
                ' refuses, fail; the refused dump is kept.
                database.Name = "no_such_database"
                Assert.False(database.Dump())
                database.Name = source.Name
                ' A regular file named "file" makes the dump folder a path through a file, so
                ' nothing can be written there and Dump returns False.
                File.WriteAllText(folders.Dir & "file", "")
                database.dumpPath = folders.Dir & "file/"
                Assert.False(database.Dump())
                database.Name = target.Name
                File.WriteAllText(tsglobal.Folder.Tmp & "restore.sql", "NOT SQL;")
                Assert.False(database.Restore())
                Assert.True(File.Exists(tsglobal.Folder.Tmp & "restore.sql"))
            Finally
                database.dumpPath = dumpPath
                ' The GetConnectionString calls above left the global string on the target
                ' database; it goes back to the server string that TestDatabase provides.
                ToolKit.mysql.ConnectionString = TestDatabase.Server
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RecordCleaner_DeletesAUsersRecords_AllAPeriodOrUpToADate_WithTheirRowsInEveryTable()
        Using db As New TestDatabase()
            ' user 7: records 1, 2, 3 on 1, 10 and 20 March; user 8: record 4 on 10 March
            For Each rec In {(1, 7, 1), (2, 7, 10), (3, 7, 20), (4, 8, 10)}
                ToolKit.mysql.Execute("INSERT INTO ts_records (idLog, idUser, logTime) VALUES (@id, @user, @time);
                    INSERT INTO ts_records_history (idLog, idUser, logTime) VALUES (@id, @user, @time);
                    INSERT INTO ts_records_extra (idLog, logNote) VALUES (@id, 'note');
                    INSERT INTO ts_records_geoloc (idLog, latitude, longitude) VALUES (@id, '45', '9');
                    INSERT INTO ts_records_pending (idLog, idUser, logTime) VALUES (@id, @user, @time);
                    INSERT INTO ts_records_shadow (idLog, idUser, logTime) VALUES (@id, @user, @time);", rec.Item1, rec.Item2, New Date(2024, 3, rec.Item3, 8, 0, 0))
            Next
            Dim cleaner As New TS_RecordCleaner With {.DeleteShadow = True}
            cleaner.UsersToClear.Add(New TS_User With {.idUser = 7})

            ' Only user 7 is cleared. From day 5 to the last second of day 10, that is record 2
            ' (day 10, 08:00); record 4 is also on day 10 but belongs to user 8, leaving "1,3,4".
            cleaner.CommandType = clear_command.delete_period
            cleaner.StartDate = New Date(2024, 3, 5)
            cleaner.EndDate = New Date(2024, 3, 10, 23, 59, 59)
            cleaner.Clean()
            AssertRecords("1,3,4")

            ' StartDate is still day 5, yet record 1 of day 1 goes, so delete_to ignores StartDate
            ' and takes every record of the user up to EndDate; record 3 of day 20 stays.
            cleaner.CommandType = clear_command.delete_to
            cleaner.EndDate = New Date(2024, 3, 1, 23, 59, 59)
            cleaner.Clean()
            AssertRecords("3,4")

            ' delete_all takes user 7's last record whatever the dates, leaving user 8's record 4.
            cleaner.CommandType = clear_command.delete_all
            cleaner.Clean()
            AssertRecords("4")
        End Using
    End Sub

    Private Shared Sub AssertRecords(expected As String)
        For Each table In {"ts_records", "ts_records_history", "ts_records_extra", "ts_records_geoloc", "ts_records_pending", "ts_records_shadow"}
            Assert.Equal(table & ": " & expected, table & ": " & ToolKit.mysql.Scalar(Of String)("SELECT GROUP_CONCAT(idLog ORDER BY idLog) FROM " & table))
        Next
    End Sub

    ''' <summary>
    ''' Debian's MariaDB client where the code looks for its tools, ProgramFiles\iAccess\MySQL\bin.
    ''' Mono gives "" for ProgramFiles, so the code's path is "\iAccess\MySQL\bin\mysqldump.exe": file
    ''' calls map it (MONO_IOMAP) to /iAccess/MySQL/bin/mysqldump.exe, while Process.Start first looks
    ''' the name up as it is, a file name in the current folder, then starts the mapped path. Both are
    ''' made, as links to /usr/bin/mysqldump and /usr/bin/mariadb.
    ''' </summary>
    Private NotInheritable Class MariaDBClient
        Implements IDisposable

        ''' <summary>
        ''' This is True only when /iAccess was missing before this object ran, so Dispose deletes
        ''' it only if it was made here.
        ''' </summary>
        Private ReadOnly Made As Boolean = Not Directory.Exists("/iAccess")
        Private ReadOnly Here As String = Path.Combine(Path.GetTempPath(), "mariadb-client-" & Guid.NewGuid().ToString("N"))
        Private ReadOnly SavedDirectory As String = Environment.CurrentDirectory

        Public Sub New()
            Directory.CreateDirectory("/iAccess/MySQL/bin")
            Directory.CreateDirectory(Here)
            For Each tool In {("mysqldump.exe", "/usr/bin/mysqldump"), ("mysql.exe", "/usr/bin/mariadb")}
                Link("/iAccess/MySQL/bin/" & tool.Item1, tool.Item2)
                ' On Unix a backslash is an ordinary character in a file name, so this creates a
                ' single file inside Here whose name is the literal backslashed path.
                Link(Here & "/\iAccess\MySQL\bin\" & tool.Item1, tool.Item2)
            Next
            Environment.CurrentDirectory = Here
        End Sub

        Private Shared Sub Link(name As String, target As String)
            ' ln -sf makes a symbolic link and replaces one already there; waiting for exit
            ' ensures the link exists before the next step.
            Using p As Process = Process.Start(New ProcessStartInfo("ln", String.Format("-sf ""{0}"" ""{1}""", target, name)) With {.UseShellExecute = False})
                p.WaitForExit()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Environment.CurrentDirectory = SavedDirectory
            Directory.Delete(Here, True)
            If Made Then Directory.Delete("/iAccess", True)
        End Sub
    End Class
End Class
