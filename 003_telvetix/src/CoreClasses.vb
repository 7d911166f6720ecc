Imports telvetix.mdlComune
Imports ToolKit
Imports CModule
Imports Devart.Data.MySql
Imports System.Globalization

''' <summary>
''' Global code that is currently active at runtime. Allows indipendence from global code and easier testability<br/>
''' </summary>
Public Class TS_Application
    Inherits appbase
    Implements ITS_Application
    Implements CModule.CTS_Application

    Sub New(app_cod As String)
        MyBase.New(app_cod, "app")
        Mods = New TS_Modules
        Services = New TS_Services
        DayNight = New TS_DayNight
        TimeSettings = New TS_TimeSettings(1, 0)
        Advanced = New TS_Advanced_settings
        Database = New TS_Database

        Log = New TS_Log(mdlComune.Logger_Prefix)
        Version = New VersionController
        Debug = False
        Debug_Verbose = False

        Theme = New ImageList

        Demo = False

        Me.ProxyConf = New CModule.ts_proxy
        ' Provisional; PreparaLangs replaces it with the application culture.
        Me.Culture = System.Threading.Thread.CurrentThread.CurrentCulture
        _Account_page = "https://service.lannevex.com/account/"

        beat = CModule.HeartBeat.GetInstance
        Me.Status = EApplicationStatus.NOT_STARTED
    End Sub

    Public ReadOnly Property shortcut_smartsync_clearafter As Integer Implements ITS_Application.shortcut_smartsync_clearafter
        Get
            Return Services.SmartSync.ClearAfter
        End Get
    End Property

    Public ReadOnly Property shortcut_smartsync_logger As Boolean Implements ITS_Application.shortcut_smartsync_logger
        Get
            Return Services.SmartSync.Logger
        End Get
    End Property

    Public ReadOnly Property shortcut_PersonalInfo_use As Boolean Implements ITS_Application.shortcut_PersonalInfo_use
        Get
            Return Advanced.PersonalInfo_use
        End Get
    End Property

    Public Mods As TS_Modules
    Public Services As TS_Services
    Public TimeSettings As TS_TimeSettings
    Public Advanced As TS_Advanced_settings
    Public Database As TS_Database
    ''' <summary>
    ''' Lingua coi metadati dell'account di riferimento
    ''' </summary>
    ''' <remarks>Non estende tsaccount perchè è controindicato.</remarks>
    Public Property Lang As CModule.AppMultilanguage.MultilanguageLangs
        Get
            Return Advanced.Lang
        End Get
        Set(value As CModule.AppMultilanguage.MultilanguageLangs)
            Advanced.Lang = value
        End Set
    End Property

    Private _Account_page As String
    Public Profile As TS_Profile
    Public Log As TS_Log
    Public Version As VersionController
    Public Theme As ImageList
    Public Password As New Security.SecureString ' come oggetto della password usiamo una SecureString, vedremo dopo il perchè

    Public ReadOnly Property Account_page As String
        Get
            Dim lang_code As String = "eng"
            If CModule.AppMultilanguage.LanguageCode = "it-IT" Then lang_code = "ita"
            ' Only it-IT maps to "ita", every other language to "eng"; the company parameter is
            ' added only for a non-empty account code. Context must be set, since Account reads
            ' through it.
            Return _Account_page & String.Format("change-lang?lang={0}", lang_code) & If(Account.cod.Length > 0, String.Format("&company={0}", Account.cod.ToString), "")
        End Get
    End Property

    Public ReadOnly Property Help_page As String
        Get
            Return "https://www.lannevex.eu/content/6-assistenza-clienti"
        End Get
    End Property

    ''' <summary>
    ''' contesto di esecuzione, definisce se demo, sola consultazione, ecc
    ''' </summary>
    Public Context As AppContext
    Private _executingMode As AppExecutingMode
    Public Property ExecutingMode As AppExecutingMode
        Get
            Return Me._executingMode
        End Get
        Set(value As AppExecutingMode)
            Me._executingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Dictionary with index -2 as app base language, moreover the ProfileBase ID
    ''' </summary>
    ''' <remarks>
    ''' Taken as image of globalization in mdl_datecalculator see all "cultures" variable assignment
    ''' </remarks>
    Private Cultures As Collections.Generic.Dictionary(Of Integer, CultureInfo)

#Region "Properties for account in context and its collegted sub data"
    Public Property Account As TS_Account
        Get
            Return Me.Context.account
        End Get
        Set(value As TS_Account)
            Me.Context.account = value
        End Set
    End Property
    Public Property Unlicensed_Trial As TS_Unlicensed_Trial
        Get
            Return Me.Context.demo
        End Get
        Set(value As TS_Unlicensed_Trial)
            Me.Context.demo = value
        End Set
    End Property

    Private Property _SuperAdminMode As Boolean = False
    Public Property SuperAdminMode As Boolean
        Get
            ' True if set directly or if ExecutingMode carries the SuperAdmin flag; setting False
            ' does not clear the flag.
            Return Me._SuperAdminMode OrElse Me.ExecutingMode.HasFlag(AppExecutingMode.SuperAdmin)
        End Get
        Set(value As Boolean)
            Me._SuperAdminMode = value
        End Set
    End Property
#End Region

    ' Idealmente li metteremo in impostazioni avanzate, colleggati alle proprietà degli app switches.
    ' Per ora li fissiamo qui.
    Public Property UILastPeriodStartSelected As Date = New Date(Now.Year, Now.Month, 1)

    ''' <summary>
    ''' First of the month at 23:59:59, plus one month, minus one day: the last day of the current
    ''' month at 23:59:59. Both dates are computed once, when the instance is built.
    ''' </summary>
    Public Property UILastPeriodLastSelected As Date = New Date(Now.Year, Now.Month, 1, 23, 59, 59).AddMonths(1).AddDays(-1)

#Region "Password For Local Connection to Database"
    ''' <summary>
    ''' PC_Token è la stringa utilizzata per proteggere la password locale
    ''' </summary>
    Public Property PCTOKEN As String Implements ITS_Application.PCTOKEN, CModule.CTS_Application.PCTOKEN
        Set(value As String)
            '' contiene l'id del PC e dell'utente del PC. Non può mutare nel runtime.
            '' l'unica valanga assegnabile è String.Empty
            If Me._pc_token.Length = 0 Then
                ' Only the first non-empty value sticks, so the AES key used by toAES and fromAES
                ' cannot change mid-run; assigning an empty string leaves it open for a later
                ' value.
                Me._pc_token = value
            End If
        End Set
        Get
            Return Me._pc_token
        End Get
    End Property
    Private _pc_token As String = "" ' contiene l'id del PC e dell'utente del PC
    Private Property aes_key As String = "<AES_KEY>"

    Public Sub LoadPsw() ' recupera e decripta la password della connessione locale al database
        Dim my_psw As String = mysql.Scalar("SELECT Val2 FROM ts_settings WHERE Cod = 3")
        ' A missing settings row gives an empty string, so decoding still runs on empty input.
        If IsNothing(my_psw) Then my_psw = ""
        Dim psw As New Security.SecureString

        ' Characters are appended one by one, then the string is made read-only so APP.Password
        ' cannot be altered after assignment.
        For Each ch In CType(cryptStr(ToolKit.common.cryptNum(my_psw), True), IEnumerable)
            psw.AppendChar(ch)
        Next
        psw.MakeReadOnly()
        APP.Password = psw
    End Sub

#End Region
#Region "Supplement Private Properties"
    Private languageSection = "mdlTS_Classes"
#End Region

    ''' <summary>
    ''' Initialize local variables from settings
    ''' </summary>
    Public Function Inizializza() As Boolean
        Me.Status = EApplicationStatus.IN_INITIALIZATION
        tsglobal.async_logs = New Concurrent.ConcurrentBag(Of CModule.AsyncOperationLog)

        ' inizializza i socket
        Devices.devices_shared.init_devices_sockets(True, True, True)

        ' The "noping" argument turns device pinging off.
        MustPingDevice = Not APP.GetArg("noping", True)
        APP.Log.Init()
        ' Languages are prepared before the profile images and before Context, since PreparaLangs
        ' sets Lang and profile_names.
        APP.PreparaLangs()

        ' fromTSD may return Nothing; the fallback guarantees Context is set before Account or
        ' Unlicensed_Trial are read.
        Me.Context = AppContext.fromTSD
        If Me.Context Is Nothing Then
            Me.Context = AppContext.Reset_NoDemo ' costruisce a tutti gli effetti un contesto base
        End If

        APP.popola_il_principali()
        ' The mails of the C# classes (QR cards) go to the cloud host's mail service, as the VB ones.
        CModule.WebMail.ServiceUrl = Services.SmartAccess.http_email
        Return True
    End Function

    ''' <summary>
    ''' Controlla nella cartella utente locale per assenza di file app.tsd e mvc.tsd
    ''' <br/> sia il file INI che la presenza di questi file confermano che il programma non è una novità
    ''' </summary>
    Public Function IsFreshInstall() As Boolean
        Dim my_app_path As String = String.Format("{0}app.tsd", tsglobal.Folder.App)
        Dim my_mvc_path As String = String.Format("{0}mvc.tsd", tsglobal.Folder.App)
        ' True only when none of the three files exist.
        Return (Not IO.File.Exists(my_app_path) And Not IO.File.Exists(my_mvc_path) AndAlso Not IO.File.Exists(CModule.IniCommands.iniPath))
    End Function


    ''' <returns>Nome app aggiornato, con i marker di configurazione</returns>
    Public ReadOnly Property updated_app_name As String
        Get
            Dim my_app_name As String = "TimeStudio"
            If APP.Debug Then my_app_name += String.Format(" [Debug-v{0}]", APP.GetVersionWithBuild)
            ' Profile is not set by the constructor; it must be assigned before this is read.
            my_app_name += String.Format(" - {0}", APP.Profile.name)
            If APP.ExecutingMode.HasFlag(AppExecutingMode.ReadOnly) Then
                my_app_name += String.Format(" - {0}", GFG("limitedMode"))
            End If
            If APP.ExecutingMode.HasFlag(AppExecutingMode.LiveDemo) Then ' scrive nella barra del titolo che il programma è in modalità demo
                my_app_name += String.Format(" - {0}", GFG("demoMode"))
            End If
            Return my_app_name
        End Get
    End Property

    ''' <summary>
    ''' Popola la lista delle operazioni che richiedono l'elenco profili
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub popola_il_principali()
        popola_il_profiles()
    End Sub

    ''' <summary>
    ''' Carica l'elenco profili e le corrispondenti immagini
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub popola_il_profiles()
        il_profiles = New ImageList
        With il_profiles
            .ImageSize = New Drawing.Size(64, 64)
            .ColorDepth = ColorDepth.Depth32Bit
            .Images.Add(My.Resources.profile_0s)
            .Images.Add(My.Resources.profile_1s)
            .Images.Add(My.Resources.profile_2s)
            .Images.Add(My.Resources.profile_3s)
            .Images.Add(My.Resources.profile_4s)
        End With

    End Sub

    ''' <summary>
    ''' Apre le stringhe tradotte dei campi nell'underlayer
    ''' </summary>
    Private Sub PreparaLangs()

        Dim presel_lang_str As String = CModule.IniCommands.Read("main", "Culture", System.Globalization.CultureInfo.CurrentCulture.Name, IniCommands.UserRoamingSettingsPath)
        Dim presel_lang_sys As Boolean = False
        ' "system" means follow the OS culture; in that case the choice is not written back, so
        ' the OS setting keeps being followed.
        If presel_lang_str = "system" Then
            presel_lang_str = System.Globalization.CultureInfo.CurrentCulture.Name
            presel_lang_sys = True
        End If

        ' Unsupported cultures fall back to en-GB, and that fallback is what gets saved.
        If Not CModule.AppMultilanguage.SupportedLanguages.Contains(presel_lang_str) Then presel_lang_str = "en-GB"
        If Not presel_lang_sys Then CModule.IniCommands.Write("main", "Culture", presel_lang_str, String.Format("{0}mysettings.ini", tsglobal.Folder.User))


        Try
            CModule.AppMultilanguage.init(presel_lang_str) ' inizializza la traduzione statica (in memoria)
        Catch ex As Exception
            Throw ex
        End Try

        CModule.AppMultilanguage.Apprendimento = Me.Debug ' se abilitiamo il debug, abilitiamo anche l'apprendimento

        APP.Culture = CModule.AppMultilanguage.AppCultureInfo

        Cultures = New Collections.Generic.Dictionary(Of Integer, CultureInfo)

        ' Key -2 holds the chosen culture; keys 0 to 2 must follow the order of
        ' SupportedLanguages, because Lang is set from that index and WriteDay uses it as the key.
        Cultures.Add(-2, System.Globalization.CultureInfo.CreateSpecificCulture(presel_lang_str))
        Cultures.Add(0, System.Globalization.CultureInfo.CreateSpecificCulture("en-GB"))
        Cultures.Add(1, System.Globalization.CultureInfo.CreateSpecificCulture("it-IT"))
        Cultures.Add(2, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))

        ' This index becomes APP.Lang below; a language whose index has no key in Cultures makes
        ' the Write properties throw KeyNotFoundException.
        Dim sysLang As Integer = Array.IndexOf(CModule.AppMultilanguage.SupportedLanguages, presel_lang_str)


        profile_names = New Dictionary(Of Integer, String)
        profile_names.Add(profile_level.SuperAdmin, GLS(Me.languageSection, "level6_name"))
        profile_names.Add(profile_level.Supervisor, GLS(Me.languageSection, "level4_name"))
        profile_names.Add(profile_level.Admin, GLS(Me.languageSection, "level3_name"))
        profile_names.Add(profile_level.User, GLS(Me.languageSection, "level2_name"))

        APP.Lang = sysLang

    End Sub

#Region "Write Day/Month"
    Default Public ReadOnly Property WriteDay(idDay As DayOfWeek, Optional LangToUse As CModule.AppMultilanguage.MultilanguageLangs = CModule.AppMultilanguage.MultilanguageLangs.undefined) As String
        Get
            ' undefined (-1) means the current Lang; key -2 is reached only when passed explicitly.
            If LangToUse = CModule.AppMultilanguage.MultilanguageLangs.undefined Then LangToUse = Me.Lang
            Dim culture = Me.Cultures(LangToUse)
            Return culture.DateTimeFormat.GetDayName(idDay).FirstCharToUpper
        End Get
    End Property

    ''' <summary>
    ''' The day's name in the application language, for CModule's presence classes.
    ''' </summary>
    Private Function CTS_Application_WriteDay(day As DayOfWeek) As String Implements CModule.CTS_Application.WriteDay
        Return WriteDay(day)
    End Function
    Public ReadOnly Property WriteDayShort(idDay As DayOfWeek, Optional LangToUse As CModule.AppMultilanguage.MultilanguageLangs = CModule.AppMultilanguage.MultilanguageLangs.undefined) As String
        Get
            If LangToUse = CModule.AppMultilanguage.MultilanguageLangs.undefined Then LangToUse = Me.Lang
            Dim culture = Me.Cultures(LangToUse)
            Return culture.DateTimeFormat.GetAbbreviatedDayName(idDay).FirstCharToUpper
        End Get
    End Property

    Public ReadOnly Property WriteMonth(Month As Integer, Optional LangToUse As CModule.AppMultilanguage.MultilanguageLangs = CModule.AppMultilanguage.MultilanguageLangs.undefined) As String
        Get
            If LangToUse = CModule.AppMultilanguage.MultilanguageLangs.undefined Then LangToUse = Me.Lang
            Dim culture = Me.Cultures(LangToUse)
            ' GetMonthName accepts 1 to 13 and throws ArgumentOutOfRangeException outside that
            ' range.
            Return culture.DateTimeFormat.GetMonthName(Month).UppercaseFirst
        End Get
    End Property

    Public ReadOnly Property WriteMonthShort(Month As Integer, Optional LangToUse As CModule.AppMultilanguage.MultilanguageLangs = CModule.AppMultilanguage.MultilanguageLangs.undefined) As String
        Get
            If LangToUse = CModule.AppMultilanguage.MultilanguageLangs.undefined Then LangToUse = Me.Lang
            Dim culture = Me.Cultures(LangToUse)
            Return culture.DateTimeFormat.GetAbbreviatedMonthName(Month)
        End Get
    End Property


#End Region
    ''' <summary>
    ''' Carica tutte le impostazioni nelle classi database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Load()
        ' Online, the account is synced from the cloud first: the licence service and the cloud are asked with it.
        If tsglobal.system_online Then Account.Load()
        Mods.Load(tsglobal.system_online)
        Services.load()
        DayNight.Load()
        TimeSettings.Load()
        Database.Load()
        Advanced.Load()
        LoadPsw()
    End Sub

    ''' <summary>
    ''' Esporta tutte le impostazioni nelle classi database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Save()
        DayNight.Save()
        TimeSettings.Save()
        Advanced.Save()
        Database.Save()
        ' Account comes from Context, so Inizializza must have run before Save.
        Account.Save()
    End Sub

    ''' <summary>
    ''' Crea l'opportuno motore di calcolo fornendolo di un gestore di progetti opportunamente definito.
    ''' </summary>
    ''' <param name="CorrectionsEnabled"></param>
    ''' <param name="ProjectManager">Pre-existing Project Manager, originally used as reference but then sets a local clone to work on. This is intentional and done through the manager getter method.</param>
    ''' <returns></returns>
    Public Function CreateCalculationEngine(Optional CorrectionsEnabled As Boolean = True, Optional ByRef ProjectManager As TS_ProjectsManager = Nothing, Optional IgnorePersonalRules As Boolean = False) As TS_CalculationEngine
        ' ByRef: when nothing is passed, the caller's variable receives the fresh clone of the
        ' shared manager.
        If ProjectManager Is Nothing Then ProjectManager = TS_ProjectsManager.GetManager(True).Clone

        Dim engine As New TS_CalculationEngine(New TS_CalcOptions, ProjectManager)
        engine.CorrectionsEnabled = CorrectionsEnabled
        ' Demo mode unlocks every optional feature regardless of module activation.
        engine.CalendarsEnabled = APP.Demo Or APP.Mods.Planner.Active
        engine.SequentialFlipEnabled = APP.Demo Or APP.Mods.Plus.Active
        If IgnorePersonalRules Then
            ' IgnorePersonalRules overrides demo and the TimePro module.
            engine.CanUsePersonalRules = False
        Else
            engine.CanUsePersonalRules = APP.Demo Or APP.Mods.TimePro.Active
        End If

        Return engine
    End Function

#Region "Version"

    Public Function GetVersion(Optional forceNumeric As Boolean = False) As String
        ' Version 1 with build 242 gives "1.0242"; with forceNumeric it becomes "10242".
        Dim res As String = Version.TimeStudio_Version.ToString & "." & Version.TimeStudio_Build.ToString.PadLeft(4, "0"c)
        If forceNumeric Then res = res.Replace(".", "")
        Return res
    End Function
    Public ReadOnly Property GetVersionWithBuild As String
        Get
            ' Appends the build date as yyMMdd after the version string.
            Return String.Format("{0} (build {1})", GetVersion(False), Version.TimeStudio_Build_Date.ToString("yyMMdd"))
        End Get
    End Property

    ''' <summary>
    ''' Legacy
    ''' </summary>
    Function API_GetVersion() As Integer
        Return Version.API_Version
    End Function
#End Region

    ''' <summary>
    ''' Risponde al controllo implicito in "if debug_talk then ..." senza bisogno di mdlComune standard.
    ''' </summary>
    ''' <returns></returns>
    Function Debug_talk()
        Return Debug And Debug_Verbose
    End Function
#Region "Run-level Security Manager"
    ''' <summary>
    ''' Encrypt data at runtime only
    ''' </summary>
    Function toAES(input As String) As String
        ' The key joins aes_key and PCTOKEN with a dot, so text from toAES reads back only under
        ' the same PC token.
        Return AES_Encrypt(input, String.Format("{0}.{1}", aes_key, PCTOKEN))
    End Function

    ''' <summary>
    ''' Decrypt runtime data 
    ''' </summary>
    Function fromAES(input As String) As String
        ' Nothing to decrypt (a file that is missing or empty), or text written under another key,
        ' reads as empty.
        If String.IsNullOrEmpty(input) Then Return ""
        Try
            Return AES_Decrypt(input, String.Format("{0}.{1}", aes_key, PCTOKEN))
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region
    Public Sub GetTheme()
        Dim saved_theme As Object = IniCommands.Read("main", "Theme", Nothing, "")
        ' A missing or unknown saved value falls through to the default theme below.
        If saved_theme = il_main_black.Tag.ToString Then Theme = il_main_black : Exit Sub
        If saved_theme = il_main_blue.Tag.ToString Then Theme = il_main_blue : Exit Sub
        ' in ultimo caso si usa un tema preimpostato
        Theme = il_main_black
        ' The default is written back so the next start finds a known value.
        IniCommands.Write("main", "Theme", Theme.Tag.ToString, "")
    End Sub

    Public Function SetTheme(il_new_theme As ImageList) As Boolean
        Try
            ' The INI write happens first, so on failure the theme in memory stays unchanged.
            IniCommands.Write("main", "Theme", il_new_theme.Tag.ToString, "")
            Theme = il_new_theme
            Return True
        Catch ex As Exception
            WriteLog(String.Format("Ex[setTheme]:{0}", ex.Message), False)
            Return False
        End Try
    End Function
    Public Sub GetProxy()
        Try
            ProxyConf = ts_proxy.from_ini("")
            tsProxy = ProxyConf 'required!! otherwise the app use a non initialized proxy var
        Catch ex As Exception
            WriteLog(String.Format("Ex[getProxy]:{0}", ex.Message), True)
        End Try
        If APP.Debug_Verbose Then
            If ProxyConf.Proxy Is Nothing Then
                WriteLog("Proxy null", False)
            Else
                ' The proxy password is never logged, only masked.
                WriteLog(String.Format("Proxy set: {0},{1},{2},{3}", ProxyConf.Proxy.Address.AbsoluteUri, ProxyConf.Proxy.Address.Port, ProxyConf.credentials.UserName, "***"), False)
            End If
        End If
    End Sub

    Public Sub SetProxy()
        Try
            ProxyConf.set_ini("")
            WriteLog("SetProxy: new valid proxy configuration saved!", False)
        Catch ex As Exception
            WriteLog(String.Format("Ex[setProxy]:{0}", ex.Message), True)
        End Try
    End Sub

End Class

Public Class VersionController

    Public ReadOnly Property TimeStudio_Version As Integer
        Get
            '' main | Cifre : 3 | Significato 1-cifra significativa e 2-sottoversione
            Return 1
        End Get
    End Property

    Public ReadOnly Property TimeStudio_Build As Integer
        Get
            Return 242
        End Get
    End Property

    Public ReadOnly Property API_Version As Integer
        Get
            Return 1
        End Get
    End Property
    Public ReadOnly Property TimeStudio_Build_Date As Date
        Get
            Return TS_build_date
        End Get
    End Property

End Class
''' <summary>
''' Giorni durata versione demo senza abbonamento - limitata a forma legacy
''' </summary>
Public Class TS_Unlicensed_Trial
    Public ReadOnly Property started As Boolean
        Get
            Return DemoMod IsNot Nothing AndAlso DemoMod.started
        End Get
    End Property
    Public ReadOnly Property expired As Boolean
        Get
            Return DemoMod IsNot Nothing AndAlso DemoMod.expired
        End Get
    End Property

    Public ReadOnly Property giorniTrialResidui As Integer?
        Get
            ' With no trial module yet, the full maxGiorni is reported as remaining.
            If DemoMod Is Nothing Then Return maxGiorni
            Return DemoMod.days_left
        End Get
    End Property
    Public DemoMod As TS_Module = Nothing
    Public maxGiorni As Integer = 30
    Public giorniTrialUsati As Integer = 0
    Public possible As Boolean = True

    Public Sub ReadTSD()
        Dim d_string As String = APP.fromAES(common.FileRead(tsglobal.Folder.App & "t005.tsd"))
        ' Res contains "YYYYMMDDXXX"
        Dim app_last_start As New Date(2001, 1, 1) ' none initialization date
        Dim app_Install_day As Date = Today
        If d_string.Length >= 11 AndAlso IsNumeric(d_string) Then
            Try
                ' The first eleven characters must be digits: eight for the year, month and day of
                ' the stored day, then three for trial days already used. A suffix of 012 gives 12
                ' used days; any extra characters after the eleventh are ignored.
                app_Install_day = New Date(d_string.Substring(0, 4), d_string.Substring(4, 2), d_string.Substring(6, 2))
                giorniTrialUsati = d_string.Substring(8, 3)
                ' This branch is taken only when the stored day equals the fixed placeholder date
                ' above and no days were used; DemoMod then stays Nothing.
                If app_last_start = app_Install_day And giorniTrialUsati = 0 Then
                    ' do nothing
                    ' test terminato
                Else
                    DemoMod = New TS_Module
                    DemoMod.Cod = APP.cod
                    DemoMod.last_start = app_Install_day
                    ' assegna come prima data il numero di giorni precedenti trascorsi nella pseudo-demo reale, senza licenza
                    DemoMod.first_start_date = app_Install_day.AddDays(-giorniTrialUsati)
                    DemoMod.expire_date = DemoMod.first_start_date.Value.AddDays(maxGiorni - 1)
                    DemoMod.UpdateDaysLeft(Today)
                End If
            Catch ex As Exception
                ' Any parse failure, like short or non-numeric content below, disables the trial,
                ' and RunDemo then always returns False.
                possible = False
            End Try
        Else
            possible = False
        End If
    End Sub

    Function RunDemo() As Boolean
        ' il trial è inibito
        If Not possible Then Return False
        Try
            If DemoMod Is Nothing Then
                DemoMod = New TS_Module
                ' 3 step, inizializza il demo, lo inizializza e ferma il conteggio dei giorni residui
                DemoMod.Cod = APP.cod
                DemoMod.first_start_date = Today
                DemoMod.last_start = Today
                ' definisce quando scadrà fornendo giorni pari a 1 meno il valore definito in precedenza 
                DemoMod.days_left = maxGiorni - 1
            End If
            DemoMod.UpdateDaysLeft(Today)
            ' True only while the module is not expired; any exception also counts as no trial.
            Return Not DemoMod.expired
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

Public Class TS_Log
    Sub New()
        ' Names carry the time to the second; two logs created in the same second share one file.
        current_log_file = String.Format("TS_log_{0}.txt", Now.ToString("yyyyMMdd_HHmmss"))
    End Sub
    Sub New(prefix As String)
        current_log_file = String.Format("{0}_log_{1}.txt", prefix, Now.ToString("yyyyMMdd_HHmmss"))
    End Sub

    Public current_log_file As String ' contiene il nome del file in uso per la scrittura attiva
    Sub Init()
        ' Creates the file up front so it exists before the first asynchronous write.
        FileWrite(Folder.UserLocalLog & current_log_file, "", True, False)
        logger = New LogWriter
        logger.Start(AddressOf LogMethod, Nothing) ' inizializza scrittura asincrona del log
    End Sub
    Sub LogMethod(log_message As String)
        FileWrite(Folder.UserLocalLog & current_log_file, String.Format("{0}: {1}", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), log_message), True, False)
    End Sub
    ''' <summary>
    ''' scrive
    ''' </summary>
    ''' <param name="text"></param>
    Sub Write(text As String)
        Try
            ' Before Init the logger is Nothing; the exception is caught and only shown on the
            ' console.
            logger.WriteLine(text)
        Catch ex As Exception
            Console.WriteLine("LogWriter error! " + ex.Message)
        End Try
    End Sub
End Class
Public Class TS_Advanced_settings
    ''' <summary>
    ''' autocrea nuovi utenti timestudio con uno scan batch dei componenti della clock. qui non disponibili.
    ''' </summary>
    ''' <remarks></remarks>
    Public Users_AutoCreate As Boolean = True

    Public PersonalInfo_use As Boolean = False
    Public PersonalInfo_notify As Boolean = True
    Public ShowLocation As Boolean
    Public ClockSync As Boolean = True
    Public Lang As AppMultilanguage.MultilanguageLangs = AppMultilanguage.MultilanguageLangs.it

    Public Sub Load()
        ' Opens its own connection, disposed when loading ends.
        Using cn As New MySqlConnection(mysql.ConnectionString)
            Load(cn)
        End Using
    End Sub

    Public Sub Load(ByRef Cn As MySqlConnection)
        Try

            Dim rData As MySqlDataReader = mysql.Reader("SELECT * FROM ts_settings WHERE Cod = 6 LIMIT 1", Cn)
            ' LIMIT 1 allows at most one row; with no row the fields keep their current values.
            While rData.Read()
                Users_AutoCreate = rData("Val1").ToString.ToBool
                ' Val2 packs two flags: bit 0 is notify, bit 1 is use. Save must pass them to
                ' ManyBinToInt in that same order.
                Dim pi_bin = ManyBinFromInt(rData("Val2"), 2, False)
                ' \/ richedi per uso a 0 od assenza di attivazione di default le informazioni
                PersonalInfo_notify = pi_bin.Item(0)
                PersonalInfo_use = pi_bin.Item(1)
            End While
            rData.Close()
            ' ClockSync lives in the INI file, not the database, and defaults to True.
            ClockSync = IniCommands.Read("main", "ClockSync", True, "")

        Catch ex As Exception
            ' Any failure restores defaults for these four fields only; Lang is left as it was.
            Users_AutoCreate = True
            PersonalInfo_use = False
            PersonalInfo_notify = True
            ClockSync = True
        End Try

    End Sub

    Public Sub Save()
        Dim pi_val As Integer = ManyBinToInt(PersonalInfo_notify, PersonalInfo_use)
        mysql.Execute("UPDATE ts_settings SET Val1 = @create_users, Val2 = @personalInfo WHERE Cod = 6", Users_AutoCreate, pi_val)
        IniCommands.Write("main", "ClockSync", ClockSync, "")
    End Sub
End Class
