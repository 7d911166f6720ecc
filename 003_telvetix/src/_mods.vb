' Loads the licensing state and hands each product module its licence and trial records, then
' answers module questions for the rest of the app. TS_Modules.Load reads mvc.tsd from the app
' folder, decrypts it and deserialises it, asks the controller to validate it (online when
' system_online is set), and feeds every module the record whose product code matches its Cod. The
' modules' valid and Active properties then chain into one another; for example, NFR Pro validity
' unlocks TimePro, SmartExport Pro and SmartSync Pro. Nearly every Active result also requires
' APP.Database.IsMainDB, so all of them read false on any other database.
Imports CModule
Imports ToolKit.AES
Imports ToolKit.common

Public Class TS_Modules
    Public mvc As New ModuleValidationController
    Public NFR_old As New TS_NFR_old
    Public NFR As New TS_NFR
    Public Planner As New TS_Planner
    Public Plus As New TS_Plus
    Public TimePro As New TS_TimePro
    Public SmartSync As New TS_SmartSync_Basic
    Public SmartSync_Pro As New TS_SmartSync_Pro
    Public SmartAccess_Basic As New TS_SmartAccess_Basic
    Public SmartAccess_Pro As New TS_SmartAccess_Pro
    Public SmartAccess_ADA As New TS_SmartAccess_ADA
    Public SmartExport As New TS_SmartExport
    Public SmartExport_Pro As New TS_SmartExport_Pro

    Public Sync_Done As Boolean = False

    Public Function Load(system_online As Boolean) As Boolean
        ' The path is the App folder followed by "mvc.tsd"; the text is decrypted with APP.fromAES
        ' and then parsed as JSON into the controller.
        mvc = FromJson(Of ModuleValidationController)(APP.fromAES(FileRead(
                                                                                 String.Format("{0}mvc.tsd", tsglobal.Folder.App))))
        ' Without a readable mvc.tsd there are no lists yet: only the licence service can give them.
        If mvc Is Nothing Then mvc = New ModuleValidationController
        ' When validation fails, no module receives a record and the caller gets False.
        If Not mvc.Load(system_online) Then
            Return False
        Else
            ' toTSD(True) runs only after a successful Load and before any module is fed.
            mvc.toTSD(True)
            ' In demo mode both parsing passes are skipped, yet Load still returns True.
            If Not APP.Demo Then
                'parsing modules list
                If mvc.modules IsNot Nothing Then
                    ' FirstOrDefault gives Nothing when no record carries the code, so that
                    ' module's Load gets the same value as its optional default. If a code appears
                    ' twice, only the first record is used.
                    NFR_old.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = NFR_old.Cod))
                    NFR.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = NFR.Cod))
                    Planner.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = Planner.Cod))
                    Plus.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = Plus.Cod))
                    TimePro.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = TimePro.Cod))
                    SmartSync.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartSync.Cod))
                    SmartSync_Pro.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartSync_Pro.Cod))
                    SmartAccess_Basic.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartAccess_Basic.Cod))
                    SmartAccess_Pro.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartAccess_Pro.Cod))
                    SmartAccess_ADA.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartAccess_ADA.Cod))
                    SmartExport.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartExport.Cod))
                    SmartExport_Pro.Load(mvc.modules.FirstOrDefault(Function(x) x.cod_prod = SmartExport_Pro.Cod))
                End If

                'parsing trials list
                If mvc.trials IsNot Nothing Then
                    ' The trials pass runs after the modules pass, so a code found in both lists
                    ' has Load called twice, with the trial record last. NFR, NFR_old and
                    ' SmartSync basic are not looked up in the trials list.
                    Planner.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = Planner.Cod))
                    Plus.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = Plus.Cod))
                    TimePro.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = TimePro.Cod))
                    SmartSync_Pro.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartSync_Pro.Cod))
                    SmartAccess_Basic.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartAccess_Basic.Cod))
                    SmartAccess_Pro.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartAccess_Pro.Cod))
                    SmartAccess_ADA.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartAccess_ADA.Cod))
                    SmartExport.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartExport.Cod))
                    SmartExport_Pro.Load(mvc.trials.FirstOrDefault(Function(x) x.trl_cod_prod = SmartExport_Pro.Cod))
                End If
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Of the module Save methods called here, only SmartExport_Pro's writes anything (its
    ''' Scheduling flag). The SmartSync entry goes to the service object, not the module.
    ''' </summary>
    Public Sub Save()
        Planner.Save()
        Plus.Save()
        TimePro.Save()
        APP.Services.SmartSync.Save()
        SmartExport.Save()
        SmartExport_Pro.Save()
    End Sub

    ''' <summary>
    ''' Appends the three-character Cod of each valid module in a fixed order. If only NFR Pro is
    ''' valid on the main DB, the overridden valid checks make TimePro, SmartSync Pro and
    ''' SmartExport Pro count too, giving "020024021023". SmartAccess_ADA and trial state are not
    ''' consulted.
    ''' </summary>
    Public Function GetString() As String
        Dim result = ""
        If Planner.valid Then
            result &= Planner.Cod
        End If
        If Plus.valid Then
            result &= Plus.Cod
        End If
        If TimePro.valid Then
            result &= TimePro.Cod
        End If
        If SmartSync.valid Then
            result &= SmartSync.Cod
        End If
        If SmartSync_Pro.valid Then
            result &= SmartSync_Pro.Cod
        End If
        If SmartAccess_Basic.valid Then
            result &= SmartAccess_Basic.Cod
        End If
        If SmartAccess_Pro.valid Then
            result &= SmartAccess_Pro.Cod
        End If
        If SmartExport.valid Then
            result &= SmartExport.Cod
        End If
        If SmartExport_Pro.valid Then
            result &= SmartExport_Pro.Cod
        End If
        If NFR_old.valid Then
            result &= NFR_old.Cod
        End If
        If NFR.valid Then
            result &= NFR.Cod
        End If
        Return result
    End Function

    ''' <summary>
    ''' Trims the input and returns True only for the listed codes; " 024 " passes, while "025" or
    ''' an empty string returns False. quickEnable is not read.
    ''' </summary>
    Public Function RegisterCod(module_cod As String, Optional quickEnable As Boolean = False) As Boolean
        Dim Result = False

        Select Case Trim(module_cod)
            Case "006"
                Result = True
            Case "007"
                Result = True
            Case "009"
                Result = True
            Case "014", "026"
                Result = True
            Case "015"
                Result = True
            Case "016"
                Result = True
            Case "017"
                Result = True
            Case "020"
                Result = True
            Case "021"
                Result = True
            Case "022"
                Result = True
            Case "023"
                Result = True
            Case "024"
                Result = True
            Case "027"
                Result = True
        End Select
        Return Result
    End Function

    ''' <summary>
    ''' Maps a code to a display name. Unlike RegisterCod, it does not trim the input, and unknown
    ''' codes return "".
    ''' </summary>
    Public Function GetModName(module_cod As String) As String
        Select Case module_cod
            Case "006"
                Return APP.Mods.Planner.ModName
            Case "007"
                Return APP.Mods.SmartSync.ModName
            Case "009"
                ' Codes 009, 014/026, 017, 022, 023 and 027 call APP.Account.ASync() before
                ' returning their name.
                APP.Account.ASync()
                Return APP.Mods.SmartAccess_Basic.ModName
            Case "014", "026"
                APP.Account.ASync()
                Return "Profiles pack for SmartAccess"
            Case "015"
                Return APP.Mods.SmartExport.ModName
            Case "016"
                Return APP.Mods.Plus.ModName
            Case "017"
                APP.Account.ASync()
                Return "NFR Modules Pack"
            Case "020"
                Return APP.Mods.TimePro.ModName
            Case "021"
                Return APP.Mods.SmartExport_Pro.ModName
            Case "022"
                APP.Account.ASync()
                Return APP.Mods.SmartAccess_Pro.ModName
            Case "023"
                APP.Account.ASync()
                Return "NFR Modules Pack"
            Case "027"
                APP.Account.ASync()
                Return APP.Mods.SmartAccess_ADA.ModName
            ' Case clauses are tested in order, so this comparison with SmartSync_Pro.Cod ("024")
            ' is reached only after every literal code above has failed to match.
            Case APP.Mods.SmartSync_Pro.Cod
                Return APP.Mods.SmartSync_Pro.ModName
            Case Else
                Return ""
        End Select

    End Function

    Public ReadOnly shop_url As String = "https://www.timeshop.example/31-software-time-studio-per-terminali-marcatempo"

End Class

''' <summary>
''' Planner is active when it is itself valid or when Plus is active, on the main DB only. Through
''' Plus, TimePro and NFR, a valid NFR Pro is enough: NFR.valid makes TimePro.valid true, which
''' makes TimePro.Active true, then Plus.Active, then Planner.Active.
''' </summary>
Public Class TS_Planner
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "006"
        ModName = "Planner"
    End Sub

    Public ReadOnly Property Active As Boolean
        Get
            ' OrElse short-circuits, but And always evaluates IsMainDB.
            Return (valid OrElse APP.Mods.Plus.Active) And APP.Database.IsMainDB
        End Get
    End Property

    Public Sub Save()

    End Sub
End Class


Public Class TS_Plus
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "016"
        ModName = "TimePlus"
    End Sub

    Public ReadOnly Property Active As Boolean
        Get
            ' A trial of Plus counts here, as does an active TimePro.
            Return (valid Or OnTrial OrElse APP.Mods.TimePro.Active) And APP.Database.IsMainDB
        End Get
    End Property

    Public Sub Save()

    End Sub
End Class


Public Class TS_TimePro
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "020"
        ModName = "TimePro"
    End Sub

    ''' <summary>
    ''' The override lets a valid NFR Pro stand in for TimePro's own licence; both depend on the
    ''' main DB.
    ''' </summary>
    Public Overrides ReadOnly Property valid As Boolean
        Get
            Return (MyBase.valid OrElse APP.Mods.NFR.valid) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return (valid OrElse OnTrial) And APP.Database.IsMainDB
        End Get
    End Property

    Public Sub Save()

    End Sub

End Class


Public Class TS_SmartExport
    Inherits TS_Module

    ''' <summary>
    ''' LibraryPath is reset to the templates folder on every Load, so any value assigned between
    ''' loads is overwritten.
    ''' </summary>
    Public Settings As New TS_SmartExportSettings

    Public Sub New()
        MyBase.New()

        Cod = "015"
        ModName = "SmartExport"
    End Sub

    Public ReadOnly Property Active As Boolean
        Get
            ' An active SmartExport Pro also activates the basic SmartExport.
            Return (valid Or OnTrial OrElse APP.Mods.SmartExport_Pro.Active) And APP.Database.IsMainDB
        End Get
    End Property

    Public Overrides Sub Load(Optional ByVal base As TS_Module = Nothing)
        MyBase.Load(base)
        Settings.LibraryPath = tsglobal.Folder.SE_Templates
    End Sub

    Public Sub Save()

    End Sub
End Class

Public Class TS_SmartExport_Pro
    Inherits TS_Module

    Public Settings As New TS_SmartExportSettings
    Public Enable_Scheduling As Boolean = False

    Public Sub New()
        MyBase.New()

        Cod = "021"
        ModName = "SmartExport Pro"
    End Sub

    ''' <summary>
    ''' As with TimePro, a valid NFR Pro counts as a SmartExport Pro licence.
    ''' </summary>
    Public Overrides ReadOnly Property valid As Boolean
        Get
            Return (MyBase.valid OrElse APP.Mods.NFR.valid) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return (valid OrElse OnTrial) And APP.Database.IsMainDB
        End Get
    End Property

    Public Overrides Sub Load(Optional ByVal base As TS_Module = Nothing)
        MyBase.Load(base)
        Settings.LibraryPath = tsglobal.Folder.SE_Templates
        ' Reads the flag from the ini section named by Cod ("021"), key "Scheduling", defaulting
        ' to False. Save writes it back to the same place.
        Enable_Scheduling = IniCommands.Read(Cod, "Scheduling", False, "")
    End Sub

    Public Sub Save()
        IniCommands.Write(Cod, "Scheduling", Enable_Scheduling, "")
    End Sub

    Public ReadOnly Property Scheduling As Boolean
        Get
            ' Scheduling needs both the stored flag and either an active module or demo mode. In
            ' demo mode, TS_Modules.Load never calls this Load, so the flag keeps whatever value
            ' it already has.
            Return Enable_Scheduling AndAlso (Active Or APP.Demo)
        End Get
    End Property
End Class

''' <summary>
''' Carries the template library path used by SmartExport and SmartExport Pro, each holding its own
''' instance.
''' </summary>
Public Class TS_SmartExportSettings
    Public LibraryPath As String = ""

End Class

Public Class TS_SmartSync_Basic
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "007"
        ModName = "SmartSync"
        ' can_be_trial is cleared here; TS_Modules.Load also never looks this module up in the
        ' trials list.
        can_be_trial = False
    End Sub

    ''' <summary>
    ''' Reads and writes the shared SmartSync service flag, so toggling the basic module also
    ''' toggles SmartSync Pro, and the reverse.
    ''' </summary>
    Public Overrides Property Enabled As Boolean
        Get
            Return APP.Services.SmartSync.Enabled
        End Get
        Set

            APP.Services.SmartSync.Enabled = Value
        End Set
    End Property

    Public ReadOnly Property Activable As Boolean
        Get
            ' The basic SmartSync can be enabled when it is licensed itself or when the Pro
            ' edition could be.
            Return (valid OrElse APP.Mods.SmartSync_Pro.Activable) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            ' Because AndAlso binds tighter than OrElse, this reads as (Activable AndAlso service
            ' enabled) OrElse Pro active, with the main-DB check applied to the whole result.
            Return (Activable AndAlso APP.Services.SmartSync.Enabled OrElse APP.Mods.SmartSync_Pro.Active) And APP.Database.IsMainDB
        End Get
    End Property
End Class

Public Class TS_SmartSync_Pro
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "024"
        ModName = "SmartSync Pro"
    End Sub

    Public Overrides Property Enabled As Boolean
        Get
            Return APP.Services.SmartSync.Enabled
        End Get
        Set
            APP.Services.SmartSync.Enabled = Value
        End Set
    End Property

    Public ReadOnly Property Activable As Boolean
        Get
            ' Unlike its valid check, this also accepts an active NFR Pro, and it accepts a
            ' running trial.
            Return (valid OrElse OnTrial OrElse APP.Mods.NFR.Active) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            ' A licence or trial is not enough on its own; the shared SmartSync service must also
            ' be enabled.
            Return ((valid OrElse OnTrial) AndAlso APP.Services.SmartSync.Enabled) And APP.Database.IsMainDB
        End Get
    End Property

    Public Overrides ReadOnly Property valid As Boolean
        Get
            Return (MyBase.valid OrElse APP.Mods.NFR.valid) And APP.Database.IsMainDB
        End Get
    End Property
End Class

''' <summary>
''' The basic, Pro and ADA SmartAccess modules all read and write the same
''' APP.Services.SmartAccess.Enabled flag.
''' </summary>
Public Class TS_SmartAccess_Basic
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "009"
        ModName = "SmartAccess"
    End Sub

    Public Overrides Property Enabled As Boolean
        Get
            Return APP.Services.SmartAccess.Enabled
        End Get
        Set
            APP.Services.SmartAccess.Enabled = Value
        End Set
    End Property

    Public ReadOnly Property Activable As Boolean
        Get
            Return valid AndAlso APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            ' Access comes from a licence, a trial, or a debug run unless APP.GetArg("nomods",
            ' True) is true. In every case, the service must be enabled and the database must be
            ' the main one.
            Return (Activable OrElse OnTrial OrElse (APP.Debug AndAlso (Not APP.GetArg("nomods", True)))) AndAlso APP.Services.SmartAccess.Enabled And APP.Database.IsMainDB
        End Get
    End Property
End Class

Public Class TS_SmartAccess_Pro
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "022"
        ModName = "SmartAccess Pro"
        ' trial_length is set to 30 here and in SmartAccess ADA; the other modules keep the base
        ' value.
        trial_length = 30
    End Sub

    Public Overrides Property Enabled As Boolean
        Get
            ' The getter requires the main DB, but the setter changes the shared flag whatever
            ' database is open.
            Return APP.Services.SmartAccess.Enabled And APP.Database.IsMainDB
        End Get
        Set
            APP.Services.SmartAccess.Enabled = Value
        End Set
    End Property

    Public ReadOnly Property Activable As Boolean
        Get
            Return (valid OrElse OnTrial) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return (Activable OrElse OnTrial OrElse (APP.Debug AndAlso (Not APP.GetArg("nomods", True)))) AndAlso APP.Services.SmartAccess.Enabled And APP.Database.IsMainDB
        End Get
    End Property

End Class

Public Class TS_SmartAccess_ADA
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "027"
        ModName = "SmartAccess ADA"
        trial_length = 30
    End Sub

    Public Overrides Property Enabled As Boolean
        Get
            ' Same shared SmartAccess flag as the basic and Pro modules, with the main-DB
            ' condition on reads only.
            Return APP.Services.SmartAccess.Enabled And APP.Database.IsMainDB
        End Get
        Set
            APP.Services.SmartAccess.Enabled = Value
        End Set
    End Property

    Public ReadOnly Property Activable As Boolean
        Get
            Return (valid OrElse OnTrial) And APP.Database.IsMainDB
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return (Activable OrElse OnTrial OrElse (APP.Debug AndAlso (Not APP.GetArg("nomods", True)))) AndAlso APP.Services.SmartAccess.Enabled And APP.Database.IsMainDB
        End Get
    End Property
End Class

''' <summary>
''' Apart from TS_Modules.Load, this module's validity is used only by GetString; no other module's
''' property checks it.
''' </summary>
Public Class TS_NFR_old
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "017"
        ModName = "NFR Basic"
    End Sub

    Public ReadOnly Property Active As Boolean
        Get
            Return valid And APP.Database.IsMainDB
        End Get
    End Property
End Class


''' <summary>
''' NFR Pro's valid result feeds the valid overrides of TimePro, SmartExport Pro and SmartSync Pro.
''' Its Active result feeds SmartSync Pro's Activable.
''' </summary>
Public Class TS_NFR
    Inherits TS_Module

    Public Sub New()
        MyBase.New()

        Cod = "023"
        ModName = "NFR Pro"
    End Sub

    Public ReadOnly Property Active As Boolean
        Get
            Return valid And APP.Database.IsMainDB
        End Get
    End Property
End Class
