Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The SmartAccess cloud client (TS_SmartAccess, mdlCloud, TS_Account) against the web stand-in's
''' cloud, whose side (the account, punches and absences made on the cloud) each test seeds in its
''' state folder. The SmartAccess licence gates stay closed (-nomods, no licence): the tests call the
''' service class directly, as the program does once its gate lets it, or open the gate by their own
''' hand to run the program's cycle.
''' </summary>
Public Class CloudTests
    Implements IDisposable

    ''' <summary>
    ''' Field initialisers run top to bottom before New, so the folders are redirected before web
    ''' and db are created. Dispose tears these three down in the reverse order.
    ''' </summary>
    Private ReadOnly folders As New AppFolders
    Private ReadOnly web As New WebStandIn
    Private ReadOnly db As New TestDatabase()
    ''' <summary>
    ''' app is the shared TestDatabase.App. Its context and SmartAccess service are captured here,
    ''' before New changes them, and Dispose puts them back so later tests see the originals.
    ''' </summary>
    Private ReadOnly app As TS_Application = TestDatabase.App
    Private ReadOnly savedContext As AppContext = app.Context
    Private ReadOnly savedService As TS_SmartAccess = app.Services.SmartAccess
    ''' <summary>
    ''' A fresh TS_SmartAccess is installed into app.Services in New. Code that reaches the service
    ''' through the application, such as RunSmartAccess in the cycle test, then works on the same
    ''' instance the assertions read.
    ''' </summary>
    Private ReadOnly sa As New TS_SmartAccess

    Public Sub New()
        app.Services.SmartAccess = sa
        sa.Load()
        app.Context = AppContext.Reset_NoDemo
        ' The local account (id 7, cod ACME, this address) matches the account seeded on the cloud
        ' next. The session test changes cod to OTHER to get a refusal, and the profile test
        ' relies on max_profiles 2.
        app.Account.id = 7
        app.Account.cod = "ACME"
        app.Account.email = "office@acme.example"
        Seed("account", "{id: 7, email: 'office@acme.example', cod: 'ACME', max_profiles: 2}")
        ' Sales (3) sits under Office (2), which the tree push must show as a nested entry. Users
        ' 10 and 11 are the profile numbers that the seeded cloud records and absences refer to.
        ToolKit.mysql.Execute("INSERT INTO ts_depts (IdDept, DeptName, IdUpDept) VALUES (2, 'Office', 1), (3, 'Sales', 2)")
        ToolKit.mysql.Execute("INSERT INTO ts_users (idUser, Username, Name_Last, Name_First, idDept) VALUES (10, 'anna', 'Rossi', 'Anna', 2), (11, 'luca', 'Bianchi', 'Luca', 3)")
    End Sub

    ''' <summary>
    ''' Shared application state is restored first, then db, web and folders are disposed in the
    ''' reverse of their creation.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        app.Services.SmartAccess = savedService
        app.Context = savedContext
        db.Dispose()
        web.Dispose()
        folders.Dispose()
    End Sub

    ''' <summary>
    ''' What the cloud holds under name (sa/name.json), seeded as the cloud's own side.
    ''' </summary>
    Private Sub Seed(name As String, json As String)
        ' CreateDirectory does nothing when the folder exists, so repeated seeds work.
        ' JToken.Parse accepts the relaxed JSON the tests write (unquoted names, single quotes),
        ' and ToString writes it back as strict JSON.
        Directory.CreateDirectory(Path.Combine(web.Root, "sa"))
        File.WriteAllText(Path.Combine(web.Root, "sa", name & ".json"), JToken.Parse(json).ToString())
    End Sub

    Private Function Cloud(name As String) As JToken
        ' The local named file hides the File class, hence the IO.File qualification. A missing
        ' file gives Nothing, which the tests use to show the cloud dropped something, such as a
        ' stopped session or fetched records.
        Dim file As String = Path.Combine(web.Root, "sa", name & ".json")
        Return If(IO.File.Exists(file), JToken.Parse(IO.File.ReadAllText(file)), Nothing)
    End Function

    <Fact>
    Public Sub Settings_EnabledInTheIni_AutoAuthoriseInCod5()
        ' The asserts show where each setting lands: Enabled goes to section 009 of the ini, and
        ' Valida goes to Val1 of ts_settings code 5, False stored as 0.
        sa.Enabled = True
        sa.Valida = False
        sa.Save()
        Assert.Equal("True", IniCommands.Read("009", "Enabled", "", IniCommands.iniPath))
        Assert.Equal("0", ToolKit.mysql.Scalar("SELECT Val1 FROM ts_settings WHERE Cod = 5").ToString)

        ' A second instance that loads the settings shows they were persisted, not just held in
        ' sa.
        Dim loaded As New TS_SmartAccess
        loaded.Load()
        Assert.True(loaded.Enabled)
        Assert.False(loaded.Valida)
        ' enabled, but no SmartAccess module: the service stays off
        Assert.False(loaded.Active)
    End Sub

    <Fact>
    Public Sub Session_StartedPingedStopped_AndRefusedToAnotherAccount()
        ' The token kept locally must equal the one the cloud stored.
        Assert.True(sa.StartSession())
        Dim token As String = sa.Session.session_token
        Assert.Equal(token, CStr(Cloud("session")("session_token")))
        sa.PingSession()
        Assert.True(sa.Session.session_valid)
        ' Stopping both marks the local session invalid and removes the cloud's session file.
        sa.StopSession()
        Assert.False(sa.Session.session_valid)
        Assert.Null(Cloud("session"))

        ' a session the cloud no longer holds: the ping marks the link down
        sa.Session = New ts_web_session With {.session_valid = True, .session_token = token}
        sa.PingSession()
        Assert.False(sa.Session.session_valid)

        ' With cod OTHER the account no longer matches the cloud's. StartSession returns False and
        ' no session file appears.
        app.Account.cod = "OTHER"
        Assert.False(sa.StartSession())
        Assert.Null(Cloud("session"))
    End Sub

    <Fact>
    Public Sub Pushes_WorkCodesWithTheirHash_TheDepartmentTree_AccessProfilesBehindTimePro()
        ToolKit.mysql.Execute("INSERT INTO ts_workcodes (WorkCode_Number, WorkCode_Title) VALUES (1, 'Travel'), (2, 'Training')")
        ' The pushed list starts with an entry whose title is 0, ahead of the two codes inserted.
        sa.SetWorkCodes()
        Dim wc As JToken = Cloud("workcodes")
        Assert.Equal({"0", "Travel", "Training"}, wc("workcodes").Select(Function(w) CStr(w("title"))))
        ' Worked hash: MD5 of "wk." & cod, followed by the MD5 of number & title of each entry in
        ' order. Entry 0 gives MD5("00"), then MD5("1Travel") and MD5("2Training").
        Dim hash As String = ToolKit.common.SimpleMD5("wk.ACME" & ToolKit.common.SimpleMD5("00") & ToolKit.common.SimpleMD5("1Travel") & ToolKit.common.SimpleMD5("2Training"))
        Assert.Equal(hash, CStr(wc("workcodes_hash")))

        sa.PushNewDeptTree()
        ' The asserts show the tree's keys: dn holds the name, sd the subdepartments by id, du the
        ' users by id, and pd the parent's id (2 for Sales).
        Dim tree As JObject = JObject.Parse(CStr(Cloud("dept_tree")("dept_tree")))
        Assert.Equal("General", CStr(tree("dn")))
        Dim office As JToken = tree("sd")("2")
        Assert.Equal("Office", CStr(office("dn")))
        Assert.Equal("anna", CStr(office("du")("10")("username")))
        Assert.Equal("Sales", CStr(office("sd")("3")("dn")))
        Assert.Equal("Bianchi", CStr(office("sd")("3")("du")("11")("u_s")))
        Assert.Equal(2, CInt(office("sd")("3")("pd")))

        ' The environment hashes must equal what was just pushed: the work code hash computed
        ' above and the tree hash sa kept from its push.
        Dim hashes As Dictionary(Of String, String) = sa.GetEnvironmnetHashs()
        Assert.Equal(hash, hashes("workcodes_hash"))
        Assert.Equal(sa.sa_tree_hash, hashes("dept_tree_hash"))

        ' the access profiles go only with a TimePro licence, which the licence service never gives
        Assert.Equal("False", sa.SendAccessProfiles())
        ' web.Requests records each request made, so this shows the profiles were never sent, not
        ' only that the call answered False.
        Assert.False(web.Requests.Any(Function(r) r.Contains("set_ts_access_profiles")))
    End Sub

    <Fact>
    Public Sub Punches_FetchedIntoPending_AuthorisedRefusedRestored()
        ' Record 103 (user 11, entrance, 09:00 on the 5th) matches the terminal punch inserted
        ' further down.
        Seed("records", "[
            {rec_id: 101, rec_pro_usernumber: 10, rec_direction: 0, rec_wrk_id: 1, rec_note: 'client visit', rec_latitude: '45.46', rec_longitude: '9.19', rec_accuracy: '12', rec_date_creation: '2024-03-04T08:58:00'},
            {rec_id: 102, rec_pro_usernumber: 11, rec_direction: 1, rec_wrk_id: 0, rec_date_creation: '2024-03-04T17:30:00'},
            {rec_id: 103, rec_pro_usernumber: 11, rec_direction: 0, rec_wrk_id: 0, rec_date_creation: '2024-03-05T09:00:00'}]")
        ' Each fetched record is saved as a pending row. ClearRecords then empties the cloud, so a
        ' second fetch returns none and the pending rows are the only copy.
        Dim records As ts_web_record() = sa.GetRecords()
        For Each r As ts_web_record In records
            r.Save()
        Next
        sa.ClearRecords()
        Assert.Empty(sa.GetRecords())
        ' Format id:idUser:logAction:gestito:note. rec_direction becomes logAction, gestito starts
        ' at 0, and IFNULL turns the missing notes of 102 and 103 into empty text.
        Assert.Equal("101:10:0:0:client visit 102:11:1:0: 103:11:0:0:", Pending("CONCAT(id, ':', idUser, ':', logAction, ':', gestito, ':', IFNULL(logNote, ''))"))

        ' authorised: into ts_records as a cloud punch (log mode 6) with its location and note
        Assert.True(records(0).autorizza())
        Dim idLog As Integer = ToolKit.mysql.Scalar("SELECT idLog FROM ts_records WHERE idUser = 10")
        Assert.Equal("10 2024-03-04 08:58:00 0 1 6", ToolKit.mysql.Scalar("SELECT CONCAT_WS(' ', idUser, logTime, logAction, logCode, logMode) FROM ts_records WHERE idLog = @id", idLog))
        Assert.Equal("45.46 9.19 12", ToolKit.mysql.Scalar("SELECT CONCAT_WS(' ', latitude, longitude, accuracy) FROM ts_records_geoloc WHERE idLog = @id", idLog))
        Assert.Equal("client visit", ToolKit.mysql.Scalar("SELECT LogNote FROM ts_records_extra WHERE idLog = @id", idLog))
        Assert.Equal("101:1:" & idLog, Pending("CONCAT(id, ':', gestito, ':', idLog)", 101))
        ' authorised again: nothing added
        Assert.True(records(0).autorizza())
        Assert.Equal(1L, ToolKit.mysql.Scalar("SELECT COUNT(*) FROM ts_records"))

        ' Refusing sets gestito to 2, and restoring puts it back to 0.
        Assert.True(records(1).rifiuta())
        Assert.Equal("2", Pending("gestito", 102))
        Assert.True(records(1).ripristina())
        Assert.Equal("0", Pending("gestito", 102))

        ' a punch the terminal already gave at the same time: linked to it, not doubled
        ToolKit.mysql.Execute("INSERT INTO ts_records (idUser, logTime, logAction, logCode, logMode) VALUES (11, '2024-03-05 09:00:00', 0, 0, 1)")
        Dim terminal As Integer = ToolKit.mysql.Scalar("SELECT idLog FROM ts_records WHERE idUser = 11")
        Assert.True(records(2).autorizza())
        ' Two rows, the cloud punch and the terminal one, not three. The pending row takes the
        ' terminal punch's idLog.
        Assert.Equal(2L, ToolKit.mysql.Scalar("SELECT COUNT(*) FROM ts_records"))
        Assert.Equal("1:" & terminal, Pending("CONCAT(gestito, ':', idLog)", 103))
    End Sub

    ''' <summary>
    ''' The column expression of ts_records_pending rows (one, or all by id), space-separated.
    ''' </summary>
    Private Shared Function Pending(expression As String, Optional id As Integer = 0) As String
        ' With the default id 0 the condition @id = 0 selects every row. Ordering by id keeps the
        ' joined output stable.
        Dim table As DataTable = ToolKit.mysql.FillDT("SELECT " & expression & " FROM ts_records_pending WHERE @id = 0 OR id = @id ORDER BY id", id)
        Return String.Join(" ", table.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Function

    <Fact>
    Public Sub Absences_FromTheCloud_SavedAndSyncedBack()
        ' The subject ' Holiday ' comes out trimmed. Validity 0 with abs_length 2 is stored as
        ' exLen_time -1 and 2 days. Validity 1 with abs_time 120 is stored as 120 minutes and 0
        ' days.
        Seed("absences", "[
            {ada_id: 1, profile_num: 10, ada_cod: 'ADA-1', subject: ' Holiday ', params: {abs_shortcode: 'FE', abs_validity: 0, abs_time: 0, abs_length: 2, abs_start_date: '2024-05-06'}},
            {ada_id: 2, profile_num: 11, ada_cod: 'ADA-2', subject: 'Doctor', params: {abs_shortcode: 'PM', abs_validity: 1, abs_time: 120, abs_length: 0, abs_start_date: '2024-05-08'}}]")
        Dim absences As ts_web_absence() = sa.GetAbsences()
        ' All saves share one connection. Saving the first absence again must not add a row: the
        ' query finds exactly two rows.
        Using cn As Devart.Data.MySql.MySqlConnection = ToolKit.mysql.NewCN(False)
            For Each a As ts_web_absence In absences
                a.Save(cn)
            Next
            ' saved once only
            absences(0).Save(cn, False)
        End Using

        ' The join on u.id = e.idDeptUser shows absences are stored against the user's database
        ' id, with TypeDeptUser 1. idUser is recovered from profile_num through ts_users.
        Dim rows As DataTable = ToolKit.mysql.FillDT("SELECT CONCAT_WS(' ', c.ada_cod, u.idUser, e.TypeDeptUser, DATE(e.dayStart), e.exWhy, e.exCode, e.exLen_time, e.exLen_days) FROM ts_schedules_ex e JOIN ts_schedules_ex_cloud c USING (idEx) JOIN ts_users u ON u.id = e.idDeptUser ORDER BY c.ada_cod")
        Assert.Equal({"ADA-1 10 1 2024-05-06 Holiday FE -1 2", "ADA-2 11 1 2024-05-08 Doctor PM 120 0"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' This polls GetAbsences for up to 5000 ms until the cloud returns none, which tolerates
        ' the sync back arriving after Save returns.
        Assert.True(SpinWait.SpinUntil(Function() sa.GetAbsences().Length = 0, 5000))
    End Sub

    <Fact>
    Public Sub Profiles_UpdatedOnTheCloud_UpToTheAccountsMaximum_AndMailed()
        ' The password holds < and > so the mail body can be checked for HTML escaping
        ' (&lt;1&gt;).
        Dim anna As New ts_web_profile With {.pro_usernumber = 10, .pro_username = "anna", .pro_email = "anna@acme.example", .pro_password = "pw<1>"}
        Dim luca As New ts_web_profile With {.pro_usernumber = 11, .pro_username = "luca", .pro_email = "luca@acme.example"}
        ' Two profiles fit within the seeded max_profiles 2. Disabling anna then updates her
        ' existing profile, and the cloud shows state 3 for anna and 1 for luca.
        Assert.Equal(ts_web_profile.EWebProfileUpdateResult.success, ts_web_profile.UpdateCloud({anna, luca}.ToList))
        anna.pro_state = ts_web_profile.EWebProfileState.disabled
        Assert.Equal(ts_web_profile.EWebProfileUpdateResult.success, anna.UpdateCloud())
        Assert.Equal({"anna:3", "luca:1"}, Cloud("profiles").Select(Function(p) p("pro_username").ToString & ":" & p("pro_state").ToString))
        Dim third As New ts_web_profile With {.pro_usernumber = 12, .pro_username = "marco"}
        ' A third profile number exceeds max_profiles 2 and is refused with max_profiles_reached.
        Assert.Equal(ts_web_profile.EWebProfileUpdateResult.max_profiles_reached, third.UpdateCloud())

        ' A malformed address returns False. The final check that 2.json does not exist shows only
        ' one mail was written.
        Assert.False(anna.SendEmail("not an address"))
        Assert.True(anna.SendEmail())
        Dim mail As String = Path.Combine(web.Root, "mail", "1.json")
        ' The mail is written as mail/1.json under web.Root, polled for up to 5000 ms.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(mail), 5000))
        Dim sent As JObject = JObject.Parse(File.ReadAllText(mail))
        Assert.Equal("anna@acme.example", CStr(sent("MailTo")(0)("address")))
        Dim body As String = CStr(sent("MailBody"))
        Assert.Contains("<b>ACME</b>", body)
        Assert.Contains("<b>10</b>", body)
        Assert.Contains("<b>pw&lt;1&gt;</b>", body)
        ' The query string's ampersand appears as &amp; in the HTML body.
        Assert.Contains("?company=ACME&amp;username=anna", body)
        Assert.False(File.Exists(Path.Combine(web.Root, "mail", "2.json")))
    End Sub

    <Fact>
    Public Sub Account_SyncedFromTheCloud_AndReadFromTheOfflineCopy()
        ' Only the address is set. Load fills id and cod from the cloud's account, and fromTSD
        ' reading back id 7 shows the account was also stored locally.
        app.Context = AppContext.Reset_NoDemo
        app.Account.email = "office@acme.example"
        app.Account.Load()
        Assert.Equal(7, app.Account.id)
        Assert.Equal("ACME", app.Account.cod)
        Assert.Equal(7, AppContext.fromTSD().account.id)
        Assert.True(web.Received("check_account_state", """acc_email"":""office@acme.example"""))

        ' an address the cloud does not know changes nothing
        app.Account.email = "someone@else.example"
        ' An address unknown to the cloud leaves id and cod as they were.
        app.Account.Sync()
        Assert.Equal(7, app.Account.id)
        Assert.Equal("ACME", app.Account.cod)

        Dim offline As New TS_Account
        ' acu.tsd in the redirected app folder is written encrypted with app.toAES. LoadOffline
        ' reads the eml, cod and ido tags back from it.
        ToolKit.common.FileWrite(tsglobal.Folder.App & "acu.tsd", app.toAES("<eml>office@acme.example</eml><cod>ACME</cod><ido>7</ido>"), False, True)
        offline.LoadOffline()
        Assert.Equal("office@acme.example", offline.email)
        Assert.Equal("ACME", offline.cod)
        Assert.Equal(7, offline.id)
        ' A value that is not an address leaves the offline email empty.
        ToolKit.common.FileWrite(tsglobal.Folder.App & "acu.tsd", app.toAES("<eml>no address</eml><cod>ACME</cod><ido>7</ido>"), False, True)
        offline.LoadOffline()
        Assert.Equal("", offline.email)
    End Sub

    ''' <summary>
    ''' The program's SmartAccess cycle after its start (APP.Load, online) on an installation that
    ''' knows only its account's address, the SmartAccess licence opened by the test's own hand.
    ''' </summary>
    <Fact>
    Public Sub ProgramsCycle_WithTheSyncedAccount_PushesOnce_FetchesPunchesAndAbsences()
        Seed("records", "[{rec_id: 101, rec_pro_usernumber: 10, rec_direction: 0, rec_date_creation: '2024-03-04T08:58:00'},
                          {rec_id: 102, rec_pro_usernumber: 11, rec_direction: 1, rec_date_creation: '2024-03-04T17:30:00'}]")
        Seed("absences", "[{ada_id: 1, profile_num: 10, ada_cod: 'ADA-1', subject: 'Holiday', params: {abs_shortcode: 'FE', abs_validity: 0, abs_time: 0, abs_length: 1, abs_start_date: '2024-05-06'}}]")
        ToolKit.mysql.Execute("INSERT INTO ts_workcodes (WorkCode_Number, WorkCode_Title) VALUES (1, 'Travel')")
        ' Clearing id and cod leaves only the address, so app.Load has to get the account from the
        ' cloud. The check_modules request carrying acc_id 7 shows it did.
        app.Account.id = 0
        app.Account.cod = ""
        tsglobal.system_online = True
        ' Finally puts back system_online, the module and IsMainDB even when an assertion fails,
        ' because app is shared with other tests.
        Try
            app.Load()
            Assert.True(web.Received("check_modules", """acc_id"":7"))
            ' Loading a TS_Module whose cod_prod is the basic SmartAccess code opens the gate by
            ' hand. Finally loads Nothing to close it again.
            app.Mods.SmartAccess_Basic.Load(New TS_Module With {.cod_prod = app.Mods.SmartAccess_Basic.Cod})
            app.Database.IsMainDB = True
            sa.Enabled = True
            ' Two rounds: the second finds the hashes matching the cloud and pushes nothing more,
            ' which the request counts below confirm.
            TimeStudio_main.Program.RunSmartAccess()
            TimeStudio_main.Program.RunSmartAccess()
        Finally
            tsglobal.system_online = False
            app.Mods.SmartAccess_Basic.Load(CType(Nothing, TS_Module))
            app.Database.IsMainDB = False
        End Try

        Assert.Equal({"0", "Travel"}, Cloud("workcodes")("workcodes").Select(Function(w) CStr(w("title"))))
        Assert.Equal(sa.sa_tree_hash, CStr(Cloud("dept_tree")("dept_tree_hash")))
        ' the second round finds the cloud up to date
        Assert.Equal(1, web.Requests.Count(Function(r) r.Contains("push_dept_tree")))
        Assert.Equal(1, web.Requests.Count(Function(r) r.Contains("set_workcodes")))
        ' The fetched punches stay pending with gestito 0. Nothing authorises them in the cycle.
        Assert.Equal("101:10:0 102:11:0", Pending("CONCAT(id, ':', idUser, ':', gestito)"))
        Assert.Null(Cloud("records"))
        Assert.Equal("ADA-1 Holiday FE", ToolKit.mysql.Scalar("SELECT CONCAT_WS(' ', c.ada_cod, e.exWhy, e.exCode) FROM ts_schedules_ex e JOIN ts_schedules_ex_cloud c USING (idEx)"))
        Assert.True(web.Received("sync_absence", """ada_id"":1"))
    End Sub

    <Fact>
    Public Sub TrialAndActivation_RefusedByTheLicenceService_SmartAccessStaysInactive()
        ' the SmartAccess Pro and ADA trials of an earlier check (mvc.tsd)
        Dim earlier As New ModuleValidationController
        ' The trial dates bracket today (started 3 days ago, ending in 26), so the refusal below
        ' does not come from expiry.
        earlier.trials.Add(New ts_web_trial With {.trl_cod_prod = "022", .trl_start_date = Today.AddDays(-3), .trl_expire_date = Today.AddDays(26)})
        earlier.trials.Add(New ts_web_trial With {.trl_cod_prod = "027", .trl_start_date = Today.AddDays(-3), .trl_expire_date = Today.AddDays(26)})
        earlier.toTSD(True)
        ' The module check still sends account 7 and returns False. With Enabled set, the level
        ' stays inactive and Active stays False.
        Assert.False(app.Mods.Load(True))
        Assert.True(web.Received("check_modules", """acc_id"":7"))
        sa.Enabled = True
        Assert.Equal(ESmartAccess_Level.inactive, sa.Level)
        Assert.False(sa.Active)

        ' a key for the account is refused too
        Assert.False(TS_Activator.Activate("SA-PRO-KEY", "office@acme.example"))
        ' The activation request carries key_type 2. It returns False and leaves the level
        ' unchanged.
        Assert.True(web.Received("activate_key", """key_type"":2"))
        Assert.Equal(ESmartAccess_Level.inactive, sa.Level)
    End Sub
End Class
