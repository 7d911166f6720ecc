Imports System.Threading

''' <summary>
''' Tests of the application object's start, settings, proxy and mail. Most run on the shared
''' TestDatabase.App, so those tests put back in Finally the language, settings or proxy they
''' changed.
''' </summary>
Public Class AppCoreTests

    <Fact>
    Public Sub Inizializza_StartsTheDevicesTheLogTheLanguageAndTheContext()
        Using folders As New AppFolders
            Dim app As TS_Application = TestDatabase.App
            Dim lang As AppMultilanguage.MultilanguageLangs = app.Lang
            ' The culture is written to the user's roaming INI before Inizializza, which reads it
            ' to choose the culture and the language checked below.
            IniCommands.Write("main", "Culture", "it-IT", IniCommands.UserRoamingSettingsPath)
            Try
                Assert.True(app.Inizializza())

                Assert.NotNull(Devices.devices_shared.CV)
                Assert.Equal("it-IT", app.Culture.Name)
                Assert.Equal(AppMultilanguage.MultilanguageLangs.it, app.Lang)
                Assert.Equal("Lunedì", app.WriteDay(DayOfWeek.Monday))
                ' a fresh installation: no saved context, so no account and no unlicensed trial
                Assert.Equal(0, app.Account.id)
                Assert.False(app.Unlicensed_Trial.possible)
                tsglobal.WriteLog("log line")
                Dim log As String = tsglobal.Folder.UserLocalLog & app.Log.current_log_file
                ' The log line may reach the file after WriteLog returns, so the file is read
                ' again until it holds the line, for at most five seconds.
                Assert.True(SpinWait.SpinUntil(Function() ReadShared(log).Contains("log line"), 5000))

                Assert.Equal("1.0242", app.GetVersion())
                ' With True the version comes without its dot, and GetVersionWithBuild adds the
                ' build date formatted as yyMMdd.
                Assert.Equal("10242", app.GetVersion(True))
                Assert.Equal("1.0242 (build " & mdlComune.TS_build_date.ToString("yyMMdd") & ")", app.GetVersionWithBuild)
            Finally
                ' Puts back the language and reinitialises the texts for en-US, so later tests on
                ' the shared application read the same strings as before.
                app.Lang = lang
                AppMultilanguage.init("en-US")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The file as it is while the log writer may append to it (which a plain read would stop).
    ''' </summary>
    Private Shared Function ReadShared(file As String) As String
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The application's start points the C# classes' mail at the cloud host's mail service: a QR
    ''' card's mail reaches the web stand-in's.
    ''' </summary>
    <Fact>
    Public Sub Inizializza_AQrCardsMail_ReachesTheCloudHostsMailService()
        Using web As New WebStandIn, db As New TestDatabase(), started As New StartedApp
            ' A card valid for one hour from now, with one device added, gets its QR code and then
            ' its PDF, in that order, before the mail is sent.
            Dim card As New QR_Card(Now, Now.AddHours(1), 1)
            Assert.True(card.add_device("ABCDEFGHIJKLMN", 13))
            card.mailTo.Add(New CModule.mail_address("visitor@example.com"))
            card.create_qr()
            Assert.True(card.create_pdf())
            Dim sent As Boolean
            ' the message box that tells the result is closed as a user would
            Using closer As New Windows.Forms.Timer With {.Interval = 100}
                ' A Windows Forms timer ticks on the UI thread's message loop, which the message
                ' box keeps running while send_mail waits on it. Each tick closes the first open
                ' form.
                AddHandler closer.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).FirstOrDefault()?.Close()
                closer.Start()
                sent = card.send_mail(False)
            End Using
            Assert.True(sent)
            ' The test expects the first message received to appear as mail/1.json under the web
            ' root, possibly after send_mail returns, hence the five-second wait.
            Dim mail As String = Path.Combine(web.Root, "mail", "1.json")
            Assert.True(SpinWait.SpinUntil(Function() File.Exists(mail), 5000))
            Assert.Contains("visitor@example.com", File.ReadAllText(mail))
        End Using
    End Sub

    <Fact>
    Public Sub Inizializza_AnUnsupportedCulture_BecomesEnGB_AndIsKept()
        ' fr-FR is not among the supported cultures, so Inizializza falls back to en-GB and writes
        ' en-GB back to the INI.
        Using folders As New AppFolders
            Dim app As TS_Application = TestDatabase.App
            Dim lang As AppMultilanguage.MultilanguageLangs = app.Lang
            IniCommands.Write("main", "Culture", "fr-FR", IniCommands.UserRoamingSettingsPath)
            Try
                app.Inizializza()
                Assert.Equal("en-GB", app.Culture.Name)
                Assert.Equal(AppMultilanguage.MultilanguageLangs.English, app.Lang)
                Assert.Equal("en-GB", IniCommands.Read("main", "Culture", "", IniCommands.UserRoamingSettingsPath))
            Finally
                app.Lang = lang
                AppMultilanguage.init("en-US")
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Settings_SavedAndLoadedBack()
        Using folders As New AppFolders, db As New TestDatabase()
            Dim app As TS_Application = TestDatabase.App
            ' Settings are saved twice: app.Save stores the main settings and Services.save stores
            ' the service flags. app.Load reads both stores back.
            app.Context = AppContext.Reset_NoDemo
            app.DayNight.Active = True
            app.DayNight.NightStart = TimeSpan.FromHours(21)
            app.TimeSettings.MaxTimeBetweenRecords = 600
            app.TimeSettings.Round = 15
            app.Advanced.Users_AutoCreate = False
            app.Advanced.PersonalInfo_use = True
            app.Advanced.PersonalInfo_notify = False
            app.Advanced.ClockSync = False
            app.Save()
            app.Services.SmartAccess.Valida = False
            app.Services.SmartSync.Enabled = True
            app.Services.SmartSync.ClearAfter = 500
            app.Services.save()
            Try
                ' what a new start has, then the settings loaded
                app.DayNight = New TS_DayNight
                app.TimeSettings = New TS_TimeSettings(1, 0)
                app.Advanced = New TS_Advanced_settings
                app.Services.SmartAccess.Valida = True
                app.Services.SmartSync.Enabled = False
                app.Services.SmartSync.ClearAfter = 1000
                ' Load must replace every default set just above. Each assertion below compares a
                ' loaded value with what was saved.
                app.Load()

                Assert.True(app.DayNight.Active)
                Assert.Equal(TimeSpan.FromHours(21), app.DayNight.NightStart)
                Assert.Equal(600, app.TimeSettings.MaxTimeBetweenRecords)
                Assert.Equal(15, app.TimeSettings.Round)
                Assert.False(app.Advanced.Users_AutoCreate)
                Assert.True(app.Advanced.PersonalInfo_use)
                Assert.False(app.Advanced.PersonalInfo_notify)
                Assert.False(app.Advanced.ClockSync)
                Assert.False(app.Services.SmartAccess.Valida)
                Assert.True(app.Services.SmartSync.Enabled)
                Assert.Equal(500, app.Services.SmartSync.ClearAfter)
                Assert.Equal(db.Name, app.Database.Name)
                ' Saving also writes the context file into the application folder.
                Assert.True(File.Exists(tsglobal.Folder.App & AppContext.FileName))
            Finally
                ' Returns to the values of a new start, since the application object is shared
                ' with the other tests.
                app.DayNight = New TS_DayNight
                app.TimeSettings = New TS_TimeSettings(1, 0)
                app.Advanced = New TS_Advanced_settings
                app.Services.SmartAccess.Valida = True
                app.Services.SmartSync.Enabled = False
                app.Services.SmartSync.ClearAfter = 1000
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Proxy_SetAndGotBack()
        Using folders As New AppFolders
            Dim app As TS_Application = TestDatabase.App
            Dim saved As ts_proxy = tsglobal.tsProxy
            Try
                ' SetProxy saves the configuration, and GetProxy, called on a fresh ts_proxy,
                ' reads it back. The Assert.Same below shows that tsglobal.tsProxy is then the
                ' very object app.ProxyConf holds.
                app.ProxyConf = New ts_proxy(ts_proxy_mode.manual, "http://127.0.0.1", 8080, ts_proxy_credentials.off)
                app.SetProxy()
                app.ProxyConf = New ts_proxy
                app.GetProxy()
                Assert.Equal(ts_proxy_mode.manual, app.ProxyConf.mode)
                Assert.Equal("http://127.0.0.1", app.ProxyConf.url)
                Assert.Equal(8080, app.ProxyConf.port)
                Assert.Same(app.ProxyConf, tsglobal.tsProxy)
            Finally
                ' The original global proxy is put back, because tsglobal.tsProxy is shared beyond
                ' this test.
                app.ProxyConf = New ts_proxy
                tsglobal.tsProxy = saved
            End Try
        End Using
    End Sub
End Class
