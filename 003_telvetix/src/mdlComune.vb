' Holds the settings of the application's MySQL database and acts on them: TS_Database keeps
' connection and dump fields, stores them in the INI section "database", builds connection
' strings, probes a server for the schema's update table, and runs the command-line dump and
' client tools for backup and restore. Its IsMainDB and RestoreAllowed state and the shared
' APP.ExecutingMode flags are switched by handlers that SetEventsForDbCheckChange attaches to
' DatabaseMonitor events. TS_RecordCleaner deletes the records of a list of users, with their
' joined rows, by one of three date rules and raises an event per user. The remaining classes are
' list view items and event arguments that carry user and record data.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Text
Imports System.Windows.Forms
Imports CmiCLIENT.Constants
Imports CModule
Imports ToolKit
Imports Newtonsoft.Json

Public Class TS_Database
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Connection fields read by GetConnectionString, checkDB, Parameters and CreateConfigFile;
    ''' Load, Save and Reset keep them in step with the INI section.
    ''' </summary>
    Public Addr As String
    Public Port As Integer
    Public Name As String
    Public User As String
    Public Psw As String
    ''' <summary>
    ''' Dump puts this text directly in front of the backup file name, so it needs a trailing
    ''' separator to act as a folder; when it is empty the name is relative.
    ''' </summary>
    Public dumpPath As String
    Public autoDump As Boolean
    ''' <summary>
    ''' Loaded, saved and reset with the other settings; nothing in this class reads maxDump or
    ''' autoDump.
    ''' </summary>
    Public maxDump As Integer

    ''' <summary>
    ''' Each Get builds a new info object from the five connection fields, so changing the returned
    ''' object does not change this instance. Set copies only those five fields and leaves the dump
    ''' settings as they are.
    ''' </summary>
    Public Property Parameters As DbSignatureChecker.DataBaseConnectionInfo
        Get
            Return New DbSignatureChecker.DataBaseConnectionInfo(Addr, Port, Name, User, Psw)
        End Get
        Set(value As DbSignatureChecker.DataBaseConnectionInfo)
            Addr = value.Address
            Port = value.Port
            Name = value.Name
            User = value.User
            Psw = value.Password
        End Set
    End Property

    ''' <summary>
    ''' Each call adds handlers again, so calling it twice runs every handler twice for each event.
    ''' </summary>
    Public Sub SetEventsForDbCheckChange()
        AddHandler DatabaseMonitor.OnlineDbNoMoreValid, Sub(sender As Object, args As DatabaseStatusEventArgs)
                                                        ' Restore stays allowed unless the monitor reports
                                                        ' the code DbNotLoaded.
                                                        RestoreAllowed = (args.StatusCode <> DbSignatureChecker.OnlineCheckResponseCode.DbNotLoaded)
                                                        ' ExecutingMode is a bit set: DbValid is cleared
                                                        ' first and DbInvalid set next, so any other flags
                                                        ' are kept.
                                                        APP.ExecutingMode = APP.ExecutingMode And Not AppExecutingMode.DbValid
                                                        APP.ExecutingMode = APP.ExecutingMode Or AppExecutingMode.DbInvalid
                                                        IsMainDB = False
                                                    End Sub

        ' sbloccaRestore undoes the handler above: it allows restore, swaps the flags back and
        ' marks this as the main DB.
        AddHandler DatabaseMonitor.OnlineDbNoMoreInvalid, AddressOf sbloccaRestore
    End Sub


    ''' <summary>
    ''' INI section name used as the first argument of every IniCommands call in Save and Load.
    ''' </summary>
    Public ReadOnly Cod As String = "database"

    Public BindingToken As String = ""
    Private _isMainDb As Boolean = False

    ''' <summary>
    ''' Shadows the name in any base type. Listeners get the property name "MainDB", not "IsMainDB".
    ''' </summary>
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property IsMainDB As Boolean
        Get
            Return _isMainDb
        End Get
        Set(value As Boolean)
            ' The event is raised only on a real change, so setting the same value twice notifies
            ' listeners once.
            If value <> _isMainDb Then
                _isMainDb = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MainDB"))
            End If
        End Set
    End Property

    Public DefualtValues As TS_Database_defualts

    Public Property RestoreAllowed As Boolean = True

    ''' <summary>
    ''' The defaults are filled in first and then copied to the live fields, so a new instance
    ''' starts with the same values that Reset restores.
    ''' </summary>
    Public Sub New()
        With DefualtValues
            .DefAddr = "localhost"
            .DefPort = 3344
            .DefName = "iaccess_ts"
            .DefUser = "iaccess"
            .DefPsw = "<db-password>"
            .DefAutoDump = True
            .DefDumpPath = ""
            .DefMaxDump = 90
        End With

        Addr = DefualtValues.DefAddr
        Port = DefualtValues.DefPort
        Name = DefualtValues.DefName
        User = DefualtValues.DefUser
        Psw = DefualtValues.DefPsw
        autoDump = DefualtValues.DefAutoDump
        dumpPath = DefualtValues.DefDumpPath
        maxDump = DefualtValues.DefMaxDump
    End Sub

#Region "Connessione"

    ''' <summary>
    ''' The numbers match the integer codes that the shared checkDB returns, so checkDB() can cast
    ''' one to the other directly.
    ''' </summary>
    Enum dbConnTry
        failed = 0
        no_tables = 1
        success = 2
    End Enum

    ''' <summary>
    ''' Besides returning the string, it sets it as mysql.ConnectionString, so calling it also
    ''' points the shared connection helper at this database. If formatting fails, the empty string
    ''' is logged and set.
    ''' </summary>
    Public Function GetConnectionString() As String
        Dim ret As String = ""
        Try
            ret = String.Format("server={0}; user={1}; database={2}; port={3}; password={4}; default command timeout=30;",
                                Addr,
                                User,
                                Name,
                                Port.ToString,
                                Psw)
        Catch ex As Exception
            WriteLog(String.Format("Ex[getConnString]: {0}", ex.Message), True)
        End Try

        mysql.ConnectionString = ret
        Return ret
    End Function

#End Region

    ''' <summary>
    ''' The password is written encrypted (cryptStr with False); Load reverses it with True.
    ''' </summary>
    Public Sub Save()
        IniCommands.Write(Cod, "Addr", Addr, "")
        IniCommands.Write(Cod, "Port", Port, "")
        IniCommands.Write(Cod, "Name", Name, "")
        IniCommands.Write(Cod, "User", User, "")
        IniCommands.Write(Cod, "Psw", cryptStr(Psw, False), "")

        IniCommands.Write(Cod, "autoDump", autoDump, "")
        IniCommands.Write(Cod, "dumpPath", dumpPath, "")
        IniCommands.Write(Cod, "maxDump", maxDump, "")
    End Sub
    Public Sub Load()
        Addr = CStr(IniCommands.Read(Cod, "Addr", DefualtValues.DefAddr, ""))
        Port = CInt(IniCommands.Read(Cod, "Port", DefualtValues.DefPort, ""))
        Name = CStr(IniCommands.Read(Cod, "Name", DefualtValues.DefName, ""))
        User = CStr(IniCommands.Read(Cod, "User", DefualtValues.DefUser, ""))
        ' For the default user name, compared without case, a missing Psw key falls back to the
        ' encrypted default password, so decryption gives back the default. For any other user a
        ' missing key decrypts an empty string.
        If User.ToLower = "iaccess" Then
            Psw = CStr(cryptStr(CStr(IniCommands.Read(Cod, "Psw", cryptStr(DefualtValues.DefPsw, False), "")), True))
        Else
            Psw = CStr(cryptStr(CStr(IniCommands.Read(Cod, "Psw", "", "")), True))
        End If

        autoDump = CBool(IniCommands.Read(Cod, "autoDump", DefualtValues.DefAutoDump, ""))
        dumpPath = CStr(IniCommands.Read(Cod, "dumpPath", DefualtValues.DefDumpPath, ""))
        maxDump = CInt(IniCommands.Read(Cod, "maxDump", DefualtValues.DefMaxDump, ""))
    End Sub
    ''' <summary>
    ''' Unlike the constructor, it also calls Save, so the defaults overwrite the stored settings.
    ''' </summary>
    Public Sub Reset()
        Addr = DefualtValues.DefAddr
        Port = DefualtValues.DefPort
        Name = DefualtValues.DefName
        User = DefualtValues.DefUser
        Psw = DefualtValues.DefPsw

        autoDump = DefualtValues.DefAutoDump
        dumpPath = DefualtValues.DefDumpPath
        maxDump = DefualtValues.DefMaxDump

        Save()
    End Sub

    Public Function checkDB() As dbConnTry
        Return CType(checkDB(Name, Addr, CStr(Port), User, Psw), dbConnTry)
    End Function

    ''' <summary>
    ''' Returns 0 when the connection or the test query fails, 1 when the server answers but the
    ''' update checks do not pass, and 2 when ts_updates holds a version row. All exceptions are
    ''' caught and end as the current value of ret.
    ''' </summary>
    Public Shared Function checkDB(dbname As String, dbaddr As String, dbport As String, dbuser As String, dbpass As String) As Integer
        Dim ret As Integer = 0
        Dim sql As String = ""

        Try
            Dim cs As String = "server=" & dbaddr & "; user=" & dbuser & "; database=" & dbname & "; port=" & dbport & "; password=" & dbpass & "; default command timeout=30;"
            ' The password is hidden in the log by swapping its exact "password=...;" segment for
            ' asterisks.
            Console.WriteLine("checkDB: verifica connessione con stringa [" & cs.Replace("password=" & dbpass & ";", "password=***;") & "]")

            sql = "SELECT 1 AS Test;"

            Using cn As Devart.Data.MySql.MySqlConnection = mysql.NewCN(cs, False)
                If mysql.Execute(sql, cn) Then
                    ret = 1

                    sql = "SELECT COUNT( * ) From information_schema.tables Where table_schema = @dbname And table_name = 'ts_updates'"
                    ' The schema name is passed as the @dbname parameter, not put into the SQL
                    ' text.
                    Dim dbInit As Object = mysql.Scalar(sql, cn, dbname)
                    If dbInit <> Nothing Then
                        sql = "SELECT Ver FROM ts_updates ORDER BY Ver DESC LIMIT 1"
                        Dim cver As Object = mysql.Scalar(sql, cn)
                        If cver <> Nothing Then
                            ret = 2
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine("EX checkDB: errore in connessione al DB")
        End Try

        Console.WriteLine("checkDB: return " & ret)
        Return ret
    End Function
    ''' <summary>
    ''' Same check taking the connection info; the port is turned into a string to match the other
    ''' overload.
    ''' </summary>
    Public Shared Function checkDB(ByVal dbParams As DbSignatureChecker.DataBaseConnectionInfo) As Integer
        Return checkDB(dbParams.Name, dbParams.Address, CStr(dbParams.Port), dbParams.User, dbParams.Password)
    End Function

    Public Function dbUpdate() As Boolean
        Return mdlUpdates.runUpdate()
    End Function


    ''' <summary>
    ''' Writes a MySQL option file so the tools get credentials and host from --defaults-file rather
    ''' than from their arguments. The section header is the tool's name, which the tool reads;
    ''' "mysqldump" adds result_file with forward slashes and "mysql" adds the database. The caller
    ''' must delete the returned temp file.
    ''' </summary>
    Private Function CreateConfigFile(category As String, sqlFile As String) As String
        Dim configContent As New StringBuilder
        configContent.Append(String.Format("[{0}]{1}", category, NL))
        configContent.Append(String.Format("user={0}{1}", User, NL))
        configContent.Append(String.Format("password={0}{1}", Psw, NL))
        configContent.Append(String.Format("host={0}{1}", Addr, NL))
        configContent.Append(String.Format("port={0}{1}", Port, NL))

        Select Case category
            Case "mysqldump"
                configContent.Append(String.Format("result_file=""{0}""{1}", sqlFile.Replace("\", "/"), NL))
            Case "mysql"
                configContent.Append(String.Format("database={0}", Name))
        End Select

        Dim cfgTemp As String = IO.Path.GetTempFileName
        FileWrite(cfgTemp, configContent.ToString, True, True)

        Return cfgTemp
    End Function

    ''' <summary>
    ''' Fixed path under the Program Files folder; Dump returns False without doing anything when
    ''' the file is missing.
    ''' </summary>
    Private ReadOnly Property DumpExe As String
        Get
            Return String.Format("{0}\iAccess\MySQL\bin\mysqldump.exe", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        End Get
    End Property


    Private ReadOnly Property MysqlExe As String
        Get
            Return String.Format("{0}\iAccess\MySQL\bin\mysql.exe", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        End Get
    End Property

    Public Function Dump(Optional DumpName As String = Nothing) As Boolean
        Dim ret As Boolean = False
        If IO.File.Exists(DumpExe) Then
            Dim sqlTemp As String = String.Format("{0}.sql", IO.Path.GetTempFileName)
            If DumpName Is Nothing Then
                ' With the default, the name is dumpPath followed by TS_Backup_yyyy_MM_dd.tsz for
                ' today's date, with backslashes turned into forward slashes; a second dump on the
                ' same day reuses the name.
                DumpName = String.Format("{0}TS_Backup_{1}.tsz", dumpPath, Format(Today, "yyyy_MM_dd")).Replace("\", "/")
            End If

            ' The .sql path goes into the option file as result_file, so mysqldump writes the dump
            ' there and not to standard output.
            Dim cfgTemp As String = CreateConfigFile("mysqldump", sqlTemp)

            ' --no-create-db leaves out CREATE DATABASE, so the dump can be loaded into whatever
            ' database Restore's option file names.
            Dim dumpArgs As String = String.Format("--defaults-file=""{0}"" --no-create-db {1}", cfgTemp, Name)
            Dim dParams As New ProcessStartInfo(DumpExe)
            dParams.Arguments = dumpArgs
            dParams.WindowStyle = ProcessWindowStyle.Hidden
            dParams.CreateNoWindow = True
            dParams.RedirectStandardOutput = True
            dParams.UseShellExecute = False

            Dim processDump As New Process
            processDump.StartInfo = dParams
            processDump.Start()

            Dim sb As New StringBuilder
            ' Standard output is read to the end before WaitForExit, so a full pipe buffer cannot
            ' stop the child while this side waits.
            While Not processDump.StandardOutput.EndOfStream
                sb.Append(processDump.StandardOutput.ReadLine())
            End While


            ' The timeout is 2 min = 120000 ms. On timeout the process is killed; then, or when
            ' mysqldump ends with an error, ret stays False and the .sql is not compressed.
            Dim msec As Integer = 2 * 60 * 1000
            If Not processDump.WaitForExit(msec) Then
                processDump.Kill()
            ElseIf processDump.ExitCode = 0 Then
                ret = True
                Console.WriteLine(String.Format("DB dump completed '{0}', dump output: [{1}]", sqlTemp, sb.ToString))
            End If
            processDump.Dispose()


            ' The option file holds the plain password, so it is deleted on both success and
            ' failure.
            IO.File.Delete(cfgTemp)

            'comprimo dump 
            If ret Then
                Dim er As String = ""
                ' Only a dump that ended in time with exit code 0 is compressed; a compression
                ' error is logged and turns the result to False.
                If Not SharpZip.CompressFileToZip(sqlTemp, DumpName, er, "", False) Then
                    WriteLog(er, False)
                    ret = False
                Else
                    Console.WriteLine(String.Format("Dump compression completed '{0}'", DumpName))
                End If
            End If

            ' The plain .sql is removed whatever happened; only the compressed file stays.
            IO.File.Delete(sqlTemp)
        End If

        Return ret
    End Function
    Public Function Restore(Optional DumpFile As String = Nothing, Optional delete_dump_after_restore As Boolean = True) As Boolean
        Dim ret As Boolean = False

        If String.IsNullOrWhiteSpace(DumpFile) Then
            ' With no file given, it uses restore.sql in the application's Tmp folder.
            DumpFile = String.Format("{0}restore.sql", tsglobal.Folder.Tmp)
        End If

        Dim key As String
        If IO.File.Exists(MysqlExe) AndAlso IO.File.Exists(DumpFile) Then

            ' The "mysql" option file names the target database, so the script runs against Name
            ' on Addr:Port.
            Dim cfgTemp As String = CreateConfigFile("mysql", DumpFile)

            ' The dump file goes to mysql's standard input, as "<" gives it on a command line.
            Dim dParams As New ProcessStartInfo(MysqlExe)
            dParams.Arguments = $"--defaults-file=""{cfgTemp}"""
            dParams.WindowStyle = ProcessWindowStyle.Hidden
            dParams.CreateNoWindow = True
            dParams.RedirectStandardInput = True
            dParams.RedirectStandardOutput = True
            dParams.UseShellExecute = False

            Dim processDump As New Process
            processDump.StartInfo = dParams
            processDump.Start()
            Using dump As IO.Stream = IO.File.OpenRead(DumpFile)
                dump.CopyTo(processDump.StandardInput.BaseStream)
            End Using
            ' Closing standard input gives mysql end of input, so it can finish and WaitForExit
            ' can return.
            processDump.StandardInput.Close()

            ' The timeout is 10 min = 600000 ms. The dump file is deleted only when the restore
            ' ends in time without an error and delete_dump_after_restore is True.
            Dim msec As Integer = 10 * 60 * 1000

            WriteLog("DB restore starting now", True)
            If Not processDump.WaitForExit(msec) Then
                WriteLog("DB restore timeout :-(", True)
                processDump.Kill()
            ElseIf processDump.ExitCode = 0 Then

                If delete_dump_after_restore Then
                    IO.File.Delete(DumpFile)
                End If

                ret = True
                WriteLog("DB restore completed!", True)
            End If
            processDump.Dispose()

            IO.File.Delete(cfgTemp)
        End If

        ' This step runs after every call, even when no restore was started or it failed: if
        ' ts_settings has no row value for cod 8, the key is taken from db_key.txt in the Tmp
        ' folder, inserted as "tokenbase", and the file is deleted.
        key = CStr(mysql.Scalar("SELECT Val1 FROM ts_settings WHERE cod = 8"))
        If String.IsNullOrEmpty(key) Then
            Dim file_Key As String = tsglobal.Folder.Tmp & "db_key.txt"
            If IO.File.Exists(file_Key) Then
                key = IO.File.ReadAllText(file_Key).Trim()
                mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1) VALUES (8, @desc, @v1)", "tokenbase", key)
                IO.File.Delete(file_Key)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Handler for OnlineDbNoMoreInvalid, attached in SetEventsForDbCheckChange.
    ''' </summary>
    Private Sub sbloccaRestore(sender As Object, args As DatabaseStatusEventArgs)
        RestoreAllowed = True

        APP.ExecutingMode = APP.ExecutingMode And Not AppExecutingMode.DbInvalid
        APP.ExecutingMode = APP.ExecutingMode Or AppExecutingMode.DbValid

        IsMainDB = True
    End Sub


End Class


''' <summary>
''' List view item that carries a user, a record and department values next to its text.
''' </summary>
Public Class TS_listViewItem
    Inherits ListViewItem


    Public default_text As String = ""

    Public UserInfo As New TS_User
    Public RecordInfo As New TS_Record

    Public idDeptUser As Integer = 0
    Public typeDeptUser As Integer = 0

    Public Sub New()
        ' Field initializers run before this body, so the text is always the empty string here.
        Text = default_text
    End Sub

    Public Sub New(ByVal _text As String)
        ' The text is trimmed and kept in default_text as well as shown.
        default_text = Trim(_text)

        Text = default_text
    End Sub
End Class

''' <summary>
''' List view item that carries a record's geolocation and a user id.
''' </summary>
Public Class ListView_Record
    Inherits ListViewItem

    Public geoloc As ts_geoloc
    Public id_user_db As Integer
    Public Sub New()

    End Sub

End Class

''' <summary>
''' Carries the user whose records TS_RecordCleaner just processed.
''' </summary>
Public Class UserRecordsClearedEventArgs
    Inherits EventArgs

    Public Property User As TS_User


    Public Sub New(ByRef User_ As TS_User)
        Me.User = User_
    End Sub
End Class


Public Class TS_RecordCleaner

    ''' <summary>
    ''' Definisce il periodo di registrazione iniziale da cancellare
    ''' </summary>
    Property StartDate As DateTime
    ''' <summary>
    ''' Definisce il periodo di registrazione finale da cancellare
    ''' </summary>
    Public Property EndDate As DateTime
    ''' <summary>
    ''' Definisce che tipo di cancellazione avverrà
    ''' </summary>
    Public Property CommandType As clear_command
    ''' <summary>
    ''' Indica al sistema se cancellare le registrazioni dalla tabella generata dell'applicativo client che gestisce l'assenza di connessione con il database centrale
    ''' </summary>
    Public Property DeleteShadow As Boolean
    ''' <summary>
    ''' Definisce gli utentiche hanno subito la cancellazione delle registrazioni
    ''' </summary>
    Public Property UsersToClear As New List(Of TS_User)

    ''' <summary>
    ''' Evento generato ad ogni cancellazione effettuata su un utente specificato
    ''' </summary>
    Public Event UserDeleted(ByVal e As UserRecordsClearedEventArgs)

    ''' <summary>
    ''' Builds one WHERE clause from CommandType, then runs a multi-table DELETE for each user in
    ''' UsersToClear, passing arguments in the order the clause names its parameters.
    ''' </summary>
    Public Sub Clean()
        Dim where As String = ""
        Dim args As Object() = Nothing

        If CommandType = clear_command.delete_all Then
            where = "WHERE r.idUser = @user"
        ElseIf CommandType = clear_command.delete_period Then
            ' Both ends are inclusive: StartDate and EndDate are bound to @dateFrom and @dateTO.
            where = "WHERE (r.logTime >= @dateFrom AND r.logTime <= @dateTO) AND r.idUser = @user"
        ElseIf CommandType = clear_command.delete_to Then
            where = "WHERE r.logTime <= @date AND r.idUser = @user"
        End If

        ' The LEFT JOINs on idLog delete the history, extra, geolocation and pending rows together
        ' with each record, even where some of those tables have no matching row.
        Dim delcommand As String = "DELETE r, rh, re, rg, rp FROM ts_records r LEFT JOIN ts_records_history rh USING (idLog) LEFT JOIN ts_records_extra re USING (idLog) LEFT JOIN ts_records_geoloc rg USING (idLog) LEFT JOIN ts_records_pending rp USING (idLog)"

        For Each u As TS_User In UsersToClear
            Dim user As Integer = u.idUser
            If CommandType = clear_command.delete_all Then
                args = {user}
            ElseIf CommandType = clear_command.delete_period Then
                ' The order must follow the clause: dateFrom, dateTO, then user.
                args = {StartDate, EndDate, user}
            ElseIf CommandType = clear_command.delete_to Then
                args = {EndDate, user}
            End If

            If mysql.Execute($"{delcommand} {where}", args) Then
                'cancellazione registrazioni presenti nella tabella generata solo quando non c'è una connessione con il database centrale
                If DeleteShadow Then
                    ' The shadow table has no alias, so "r." is removed: "WHERE r.idUser = @user"
                    ' becomes "WHERE idUser = @user", with the same arguments. It runs only after
                    ' the main delete succeeds.
                    mysql.Execute($"DELETE FROM ts_records_shadow {where.Replace("r.", "")}", args)
                End If
            End If

            ' Raised for each user whether or not the delete succeeded.
            RaiseEvent UserDeleted(New UserRecordsClearedEventArgs(u))
        Next

    End Sub

End Class
