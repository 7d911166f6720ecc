''' <summary>
''' The licence checks against the web stand-in's licence service, which refuses every request.
''' </summary>
Public Class LicenceTests

    <Fact>
    Public Sub Modules_TheLicenceServiceRefusesTheList_ModulesStayInactive_AndTheEngineFallsBack()
        Using folders As New AppFolders, web As New WebStandIn, db As New TestDatabase()
            Dim app As TS_Application = TestDatabase.App
            ' the list of an earlier check (mvc.tsd): TimePro and Planner
            Dim earlier As New ModuleValidationController
            ' These two entries are what the online check sends next: the request carries their
            ' codes in the order they were added.
            earlier.modules.Add(New TS_Module With {.cod_prod = app.Mods.TimePro.Cod})
            earlier.modules.Add(New TS_Module With {.cod_prod = app.Mods.Planner.Cod})
            earlier.toTSD(True)

            ' Load(True) checks online and returns False once the service refuses the list.
            Assert.False(app.Mods.Load(True))
            Assert.True(web.Received("check_modules", """modules"":[""020"",""006""]"))
            ' No module ends up usable, including those that were never in the list.
            Assert.False(app.Mods.TimePro.valid)
            Assert.False(app.Mods.Planner.Active)
            Assert.False(app.Mods.Plus.Active)
            Assert.False(app.Mods.SmartExport_Pro.Scheduling)
            ' offline, the refused list gives no licence either
            Assert.False(app.Mods.Load(False))

            ' An engine created afterwards has its licensed features switched off.
            Dim engine As TS_CalculationEngine = app.CreateCalculationEngine()
            Assert.False(engine.CalendarsEnabled)
            Assert.False(engine.SequentialFlipEnabled)
            Assert.False(engine.CanUsePersonalRules)
        End Using
    End Sub

    <Fact>
    Public Sub Activation_IsRefused()
        Using folders As New AppFolders, web As New WebStandIn, db As New TestDatabase()
            Dim app As TS_Application = TestDatabase.App
            app.Context = AppContext.Reset_NoDemo
            Assert.Equal(key_type.pc, TS_Activator.GetKeyType())

            ' The refused activation returns False, yet the key is still sent in the request, and
            ' TimePro stays invalid.
            Assert.False(TS_Activator.Activate("AAAA-BBBB-CCCC", "owner@example.com"))
            Assert.True(web.Received("activate_key", """key_code"":""AAAA-BBBB-CCCC"""))
            Assert.False(app.Mods.TimePro.valid)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseSignature_NotTheAccountsMainDatabase_KeepsTheModulesOff()
        Using folders As New AppFolders, web As New WebStandIn, db As New TestDatabase()
            Dim app As TS_Application = TestDatabase.App
            app.Context = AppContext.Reset_NoDemo
            Dim mode As AppExecutingMode = app.ExecutingMode
            ' The text stored here becomes the binding token in hashed form: the request below
            ' carries its MD5, not the plain text.
            ToolKit.mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1) VALUES (8, 'tokenbase', @token)", "db-token")
            app.Database.SetEventsForDbCheckChange()
            Try
                ' The refused signature marks the database as not the main one and adds the
                ' DbInvalid flag to the executing mode. Enabling the SmartAccess service then
                ' still leaves its basic module off.
                Assert.Equal(DbSignatureChecker.OnlineCheckResponseCode.DbInvalid, DatabaseMonitor.Check(app.Database.Parameters))
                Assert.Equal(ToolKit.common.SimpleMD5("db-token"), app.Database.BindingToken)
                Assert.True(web.Received("check_db_sign", app.Database.BindingToken))
                Assert.False(app.Database.IsMainDB)
                Assert.True(app.ExecutingMode.HasFlag(AppExecutingMode.DbInvalid))
                app.Services.SmartAccess.Enabled = True
                Assert.False(app.Mods.SmartAccess_Basic.Active)
            Finally
                ' These three settings live on the shared application object, so they are put back
                ' even when an assert fails.
                app.Services.SmartAccess.Enabled = False
                app.Database.BindingToken = ""
                app.ExecutingMode = mode
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnlicensedTrial_CountsTheDaysWrittenInT005()
        Using folders As New AppFolders
            Dim app As TS_Application = TestDatabase.App
            Dim file As String = tsglobal.Folder.App & "t005.tsd"
            Dim trial As New TS_Unlicensed_Trial

            ' ten days used up to five days ago: fifteen of the thirty days are gone
            ToolKit.common.FileWrite(file, app.toAES(Today.AddDays(-5).ToString("yyyyMMdd") & "010"), False, True)
            trial.ReadTSD()
            Assert.Equal(14, trial.giorniTrialResidui)
            Assert.False(trial.expired)

            ' all thirty used up to today: over
            trial = New TS_Unlicensed_Trial
            ToolKit.common.FileWrite(file, app.toAES(Today.ToString("yyyyMMdd") & "030"), False, True)
            trial.ReadTSD()
            ' Thirty days used, with the last one today, gives 30 - 30 - 0 - 1 = -1, and no demo
            ' runs.
            Assert.Equal(-1, trial.giorniTrialResidui)
            Assert.False(trial.RunDemo())

            ' a file that does not read: no trial
            trial = New TS_Unlicensed_Trial
            ToolKit.common.FileWrite(file, "not a trial", False, True)
            trial.ReadTSD()
            Assert.False(trial.RunDemo())
        End Using
    End Sub
End Class
