Imports CModule
Imports CModule.Devices
Imports Devart.Data.MySql
Imports telvetix
Imports ToolKit

''' <summary>
''' TimeStudio_main.exe, the program the Launcher starts (with -launch, with -online when the Launcher
''' found the network, and with its -debug). It makes the application object and sets it going: the
''' database brought to the current schema, the settings and licences loaded, then, each only while its
''' licence allows it, the due scheduled Smart Exports, the SmartSync downloads from the terminals and
''' the SmartAccess cloud session, until the Launcher writes [launcher] shutdown=1 in the settings INI
''' or the process is asked to close (Ctrl+C).
''' </summary>
Module Program
    ' How often the due exports are looked for and the terminals downloaded; the cloud session is kept
    ' alive every SmartAccess.Delay minutes, and the shutdown request is read every second.
    Private ReadOnly ExportsEvery As TimeSpan = TimeSpan.FromMinutes(1)
    Private ReadOnly SyncEvery As TimeSpan = TimeSpan.FromMinutes(2)
    Private ReadOnly Closing As New ManualResetEvent(False)

    Sub Main()
        APP = New TS_Application(Classes.Moduli.Comune.COD_PROD)
        tsglobal.Iapp = APP
        Classes.Moduli.Comune.APP = APP
        ' The key of the files the application encrypts: this PC and its user, as the Launcher's.
        APP.PCTOKEN = Environment.MachineName & "." & Environment.UserName
        APP.Debug = APP.GetArg("debug", True)
        APP.Debug_Verbose = APP.GetArg("verbose", True)
        tsglobal.system_online = APP.GetArg("online", True)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               Closing.Set()
                                           End Sub

        APP.Inizializza()
        SetUnattendedProfile()
        tsglobal.WriteLog(String.Format("TimeStudio {0} started{1}{2}", APP.GetVersionWithBuild,
                               If(APP.GetArg("launch", True), " by the launcher", ""), If(tsglobal.system_online, ", online", "")), True)
        If Not PrepareDatabase() Then Quit(1)
        APP.Load()
        ' The licensed modules run only on the account's main database, which the cloud service tells.
        APP.Database.SetEventsForDbCheckChange()
        If tsglobal.system_online Then DatabaseMonitor.Check(APP.Database.Parameters)
        APP.Status = EApplicationStatus.running

        Dim nextExports, nextSync, nextCloud As Date
        Do Until ShutdownAsked()
            If Now >= nextExports Then Run(AddressOf RunDueExports) : nextExports = Now + ExportsEvery
            If Now >= nextSync Then Run(AddressOf RunSmartSync) : nextSync = Now + SyncEvery
            If Now >= nextCloud Then Run(AddressOf RunSmartAccess) : nextCloud = Now.AddMinutes(APP.Services.SmartAccess.Delay)
            Closing.WaitOne(1000)
        Loop

        APP.Status = EApplicationStatus.closing
        tsglobal.STOP_ALL = True
        Run(AddressOf APP.Services.SmartAccess.StopSession)
        Quit(0)
    End Sub

    ''' <summary>
    ''' Connects to the database of the settings ([database]) and brings its schema to the current
    ''' version when it has none yet (the base schema of an installation) or an older one.
    ''' </summary>
    Private Function PrepareDatabase() As Boolean
        APP.Database.Load()
        APP.Database.GetConnectionString()
        Select Case APP.Database.checkDB()
            Case TS_Database.dbConnTry.failed
                tsglobal.WriteLog(String.Format("The database {0} on {1}:{2} cannot be reached", APP.Database.Name, APP.Database.Addr, APP.Database.Port), True)
                Return False
            Case TS_Database.dbConnTry.success
                If extensions.ToInt(mysql.Scalar("SELECT MAX(Ver) FROM ts_updates WHERE Extra = 0")) >= CInt(APP.GetVersion(True)) Then Return True
        End Select
        tsglobal.WriteLog("Database schema upgrade to " & APP.GetVersion(True), True)
        If APP.Database.dbUpdate() Then Return True
        tsglobal.WriteLog("The database schema upgrade failed", True)
        Return False
    End Function

    ''' <summary>
    ''' The profile the unattended runs are made under (the operator of the exports' logs): there is
    ''' no sign-in here, so the OS user the program runs as, with no profile id.
    ''' </summary>
    Friend Sub SetUnattendedProfile()
        APP.Profile = New TS_Profile(0, Environment.UserName)
    End Sub

    Private Function ShutdownAsked() As Boolean
        Return Closing.WaitOne(0) OrElse IniCommands.Read("launcher", "shutdown", "0", IniCommands.iniPath).ToString = "1"
    End Function

    ''' <summary>
    ''' The scheduled Smart Exports that are due (Smart Export Pro with scheduling); one that fails is
    ''' logged and the others still run.
    ''' </summary>
    Friend Sub RunDueExports()
        If Not APP.Mods.SmartExport_Pro.Scheduling Then Exit Sub
        Using cn As MySqlConnection = mysql.NewCN()
            For Each row As DataRow In mysql.FillDT("SELECT * FROM ts_export_schedules WHERE exs_state = 1", cn).Rows
                Dim schedule As New SmartExport_Schedule
                Try
                    schedule.Load(row)
                    If schedule.must_execute Then schedule.Start(cn)
                Catch ex As Exception
                    tsglobal.WriteException(String.Format("RunDueExports[{0}]", row("exs_id")), ex)
                End Try
            Next
        End Using
    End Sub

    ''' <summary>
    ''' SmartSync: the records of every enabled terminal, one terminal after the other, by the drivers'
    ''' background download (which clears a terminal at the SmartSync clear-after count).
    ''' </summary>
    Friend Sub RunSmartSync()
        If Not APP.Mods.SmartSync.Active Then Exit Sub
        Dim devices As List(Of IA_Device)
        Using cn As MySqlConnection = mysql.NewCN(False)
            devices = GetDevices(cn, False)
        End Using
        APP.Advanced.Load()
        For Each device As IA_Device In devices
            If ShutdownAsked() Then Exit For
            If device.Connect(ClockSync, MustPingDevice, 750) AndAlso device.GetInfo() Then
                Dim records As List(Of TS_Record) = device.GetRecords("", True)
                APP.Services.SmartSync.ScriviRecord(records, Nothing, APP.Advanced.Users_AutoCreate, Nothing)
            End If
            device.Disconnect(DeviceStatusReport.BgConnRuncompleted)
            device.FreeResource()
        Next
    End Sub

    ''' <summary>
    ''' SmartAccess: the cloud session is opened, then kept alive. While it holds, the work codes go to
    ''' the cloud on the first round, the department tree and the access profiles whenever the cloud's
    ''' hash of the tree is not the one here; the punches made on the cloud come into
    ''' ts_records_pending (to be authorised) and are cleared there, and its absences are saved.
    ''' </summary>
    Friend Sub RunSmartAccess()
        Dim sa As TS_SmartAccess = APP.Services.SmartAccess
        If Not sa.Active Then Exit Sub
        If sa.Session.session_valid Then sa.PingSession() Else sa.StartSession()
        If Not sa.Session.session_valid Then Exit Sub

        sa.CalculateDeptTreeForSmartAccess()
        Dim hashes As Dictionary(Of String, String) = If(sa.GetEnvironmnetHashs(), New Dictionary(Of String, String))
        If sa.force_update_workcodes OrElse Not hashes.ContainsKey("workcodes_hash") Then sa.SetWorkCodes()
        If Not hashes.ContainsKey("dept_tree_hash") OrElse hashes("dept_tree_hash") <> sa.sa_tree_hash Then
            sa.PushNewDeptTree()
            sa.SendAccessProfiles()
        End If

        Dim records As ts_web_record() = sa.GetRecords()
        If records?.Length > 0 Then
            For Each record As ts_web_record In records
                record.Save()
            Next
            sa.ClearRecords()
        End If
        Using cn As MySqlConnection = mysql.NewCN(False)
            For Each absence As ts_web_absence In If(sa.GetAbsences(), {})
                absence.Save(cn)
            Next
        End Using
    End Sub

    Private Sub Run(job As Action)
        Try
            job()
        Catch ex As Exception
            tsglobal.WriteException(job.Method.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the process: the log writer's thread is a foreground thread, so it would keep it alive.
    ''' </summary>
    Private Sub Quit(code As Integer)
        tsglobal.WriteLog(String.Format("TimeStudio ends ({0})", code), True)
        If tsglobal.logger IsNot Nothing Then
            SpinWait.SpinUntil(Function() tsglobal.logger.MessagePump.IsEmpty, 2000)
            tsglobal.logger.Close()
        End If
        Environment.Exit(code)
    End Sub
End Module
