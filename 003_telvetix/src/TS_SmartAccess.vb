' Loads and saves two cloud services together, and implements the SmartAccess client: it resolves
' the licence level from three module objects, keeps settings in an INI section and a ts_settings
' row, and sends HTTP commands to one sync endpoint. Each command builds an sa_request with an
' action name, may add a session key, posts it through the configured proxy as UTF-8, and most
' commands parse the JSON reply. StartSession, StopSession and PingSession replace the shared
' session in APP.Services.SmartAccess.Session. The department tree sent to the server is built by
' CalculateDeptTreeForSmartAccess, which the tree commands run when no tree is cached yet.
Imports CModule
Imports CModule.CloudStructure
Imports Devart.Data.MySql
Imports ToolKit

Public Class TS_Services

    Public SmartAccess As TS_SmartAccess = New TS_SmartAccess
    ''' <summary>
    ''' Taken from TS_SmartSync.Link instead of being constructed here like SmartAccess.
    ''' </summary>
    Public SmartSync As TS_SmartSync = TS_SmartSync.Link

    ''' <summary>
    ''' Opens its own connection, runs both loads on it one after the other, and disposes it when
    ''' they finish.
    ''' </summary>
    Public Sub load()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Me.load(cn)
        End Using
    End Sub
    Public Sub load(cn As MySqlConnection)
        Me.SmartAccess.Load(cn)
        Me.SmartSync.Load(cn)
    End Sub


    Public Sub save()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Me.save(cn)
        End Using
    End Sub
    ''' <summary>
    ''' Both saves share the caller's connection, SmartAccess first, then SmartSync.
    ''' </summary>
    Public Sub save(cn As MySqlConnection)
        Me.SmartAccess.Save(cn)
        Me.SmartSync.Save(cn)
    End Sub

End Class

Public Class TS_SmartAccess

    Private _Enabled As Boolean
    Public Session As ts_web_session = New ts_web_session
    ''' <summary>
    ''' Created on first read of DeptTree, so code in this class reads the tree through that
    ''' property.
    ''' </summary>
    Private _deptTree As DepartmentTree = Nothing
    ''' <summary>
    ''' Last computed tree and its hash; CalculateDeptTreeForSmartAccess replaces both only when the
    ''' hash changes.
    ''' </summary>
    Public tree_for_sa As sa_dept? = Nothing
    Public sa_tree_hash As String = String.Empty
    ''' <summary>
    ''' False while CalculateDeptTreeForSmartAccess is rebuilding the tree, True once it has
    ''' finished.
    ''' </summary>
    Public SaTreeReady As Boolean = False

#Region "Optional DEPT LEVEL tree for SmartAccess "

    Public Property Enabled As Boolean
        Get
            Return Me._Enabled
        End Get
        Set(value As Boolean)
            Me._Enabled = value
        End Set
    End Property
    Public ReadOnly Property DeptTree As DepartmentTree
        Get
            If Me._deptTree Is Nothing Then Me._deptTree = New DepartmentTree(False)
            Return Me._deptTree
        End Get
    End Property

#End Region


#Region "Smart Access MODULES"

    ''' <summary>
    ''' Assigned in Load; Level, Level_trial, Level_module, Active and valid read these fields, so
    ''' they rely on Load having run first.
    ''' </summary>
    Private SA_Basic As TS_SmartAccess_Basic
    Private SA_Pro As TS_SmartAccess_Pro
    Private SA_Ada As TS_SmartAccess_ADA

    ''' <summary>
    ''' Checks modules from highest to lowest, and a trial of a higher module wins over a licence of
    ''' a lower one: with Ada on trial and Pro licensed the result is ada_trial, not pro.
    ''' </summary>
    Public ReadOnly Property Level As ESmartAccess_Level
        Get
            If Me.SA_Ada.valid Then Return ESmartAccess_Level.ada
            If Me.SA_Ada.OnTrial Then Return ESmartAccess_Level.ada_trial
            If Me.SA_Pro.valid Then Return ESmartAccess_Level.pro
            If Me.SA_Pro.OnTrial Then Return ESmartAccess_Level.pro_trial
            If Me.SA_Basic.valid Then Return ESmartAccess_Level.basic
            If Me.SA_Basic.OnTrial Then Return ESmartAccess_Level.basic_trial
            Return ESmartAccess_Level.inactive
        End Get
    End Property
    ''' <summary>
    ''' Looks only at trials and ignores licences: with Pro licensed and Basic on trial it returns
    ''' basic_trial.
    ''' </summary>
    Public ReadOnly Property Level_trial As ESmartAccess_Level
        Get
            If Me.SA_Ada.OnTrial Then Return ESmartAccess_Level.ada_trial
            If Me.SA_Pro.OnTrial Then Return ESmartAccess_Level.pro_trial
            If Me.SA_Basic.OnTrial Then Return ESmartAccess_Level.basic_trial
            Return ESmartAccess_Level.inactive
        End Get
    End Property
    ''' <summary>
    ''' Looks only at licences and ignores trials.
    ''' </summary>
    Public ReadOnly Property Level_module As ESmartAccess_Level
        Get
            If Me.SA_Ada.valid Then Return ESmartAccess_Level.ada
            If Me.SA_Pro.valid Then Return ESmartAccess_Level.pro
            If Me.SA_Basic.valid Then Return ESmartAccess_Level.basic
            Return ESmartAccess_Level.inactive
        End Get
    End Property

    ''' <summary>
    ''' The Enabled switch must be on and at least one module must report Active.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return Me.Enabled = True AndAlso
            (Me.SA_Basic.Active OrElse Me.SA_Pro.Active OrElse Me.SA_Ada.Active)
        End Get
    End Property
    ''' <summary>
    ''' Ignores Enabled: true as soon as any one module can be activated or is on trial.
    ''' </summary>
    Public ReadOnly Property valid As Boolean
        Get
            Return Me.SA_Basic.Activable OrElse Me.SA_Basic.OnTrial OrElse
            Me.SA_Pro.Activable OrElse Me.SA_Pro.OnTrial OrElse
            Me.SA_Ada.Activable OrElse Me.SA_Ada.OnTrial
        End Get
    End Property

#End Region

    ''' <summary>
    ''' INI section name that Load and Save use for the Enabled key.
    ''' </summary>
    Public ReadOnly Cod As String = "009"
    ''' <summary>
    ''' GEO MAP URL
    ''' </summary>
    Public ReadOnly maps_url As String = "https://www.portal.example/geoloc.php"

    Public Sub Load()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Me.Load(cn)
        End Using
    End Sub
    ''' <summary>
    ''' Takes the module objects from APP.Mods, reads Enabled from the INI section, then reads
    ''' Valida from the ts_settings row with Cod 5.
    ''' </summary>
    Public Sub Load(cn As MySqlConnection)
        Me.SA_Basic = APP.Mods.SmartAccess_Basic
        Me.SA_Pro = APP.Mods.SmartAccess_Pro
        Me.SA_Ada = APP.Mods.SmartAccess_ADA
        Me.Enabled = IniCommands.Read(Me.Cod, "Enabled", False, "")
        Dim x As Object = mysql.Scalar(cn, "SELECT Val1 FROM ts_settings WHERE Cod = 5")
        ' A missing row or value counts as 1, so Valida ends up True; only a stored 0 makes it
        ' False.
        If IsNothing(x) Then x = 1
        If x = 0 Then
            Me.Valida = False
        Else
            Me.Valida = True
        End If
    End Sub

    Public Sub Save()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Me.Save(cn)
        End Using
    End Sub
    ''' <summary>
    ''' Reverses the mapping in Load: Valida True is written as 1 and False as 0. An UPDATE only
    ''' changes the Cod 5 row if that row already exists.
    ''' </summary>
    Public Sub Save(cn As MySqlConnection)
        IniCommands.Write(Me.Cod, "Enabled", Me.Enabled, "")
        Dim x As Integer = 1
        If Me.Valida = False Then x = 0
        mysql.Execute(cn, "UPDATE ts_settings SET Val1 = @Autorizza WHERE Cod = 5", x)
    End Sub

    Public Valida As Boolean
    Public Delay As Integer = 5

    Private ReadOnly Property SmartAccess_host As String
        Get
            ' The host_cloud argument replaces the host only when APP.Debug is set and the
            ' argument is not blank, and it is trimmed first.
            If APP.Debug AndAlso Not String.IsNullOrWhiteSpace(APP.GetArg("host_cloud", False)) Then Return APP.GetArg("host_cloud", False).Trim
            Return "https://www.portal.example"
        End Get
    End Property

    ''' <summary>
    ''' This address and the three below are built on SmartAccess_host, so a debug host override
    ''' changes all of them.
    ''' </summary>
    Public ReadOnly Property http_command As String
        Get
            If APP.Debug Then Return $"{Me.SmartAccess_host}/services/sa_sync.php"
            Return $"{Me.SmartAccess_host}/services/sa_sync.php"
        End Get
    End Property
    Public ReadOnly Property http_pull As String
        Get
            If APP.Debug Then Return $"{Me.SmartAccess_host}/services/send_data.php?go=1"
            Return $"{Me.SmartAccess_host}/services/send_data.php?go=1"
        End Get
    End Property
    Public ReadOnly Property http_push As String
        Get
            If APP.Debug Then Return $"{Me.SmartAccess_host}/services/get_data.php?go=1"
            Return $"{Me.SmartAccess_host}/services/get_data.php?go=1"
        End Get
    End Property
    Public ReadOnly Property http_email As String
        Get
            If APP.Debug Then Return $"{Me.SmartAccess_host}/services/send_email.php"
            Return $"{Me.SmartAccess_host}/services/send_email.php"
        End Get
    End Property

#Region "SESSION SUPPORT"

    Public force_update_workcodes As Object = True

    ''' <summary>
    ''' Returns False without touching the session if the reply is not JSON for a session. An
    ''' invalid session in the reply is not stored, and the return value is the validity of whatever
    ''' session is kept, which can be an earlier valid one.
    ''' </summary>
    Public Function StartSession() As Boolean
        Dim cmd As New sa_request("start_ts_connection", Nothing)
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Console.WriteLine("[{0}][StartSession] Risposta dal server: {1}", Date.Now.ToString("HH:mm:ss"), resp)
        Dim ret As ts_web_session = ToolKit.common.FromJson(Of ts_web_session)(resp)
        If IsNothing(ret) Then Return False
        If ret.session_valid Then
            APP.Services.SmartAccess.Session = ret
        End If
        Return APP.Services.SmartAccess.Session.session_valid
    End Function

    Public Sub StopSession()

        ' Without a valid session there is nothing to stop, so no request is sent.
        If Not APP.Services.SmartAccess.Session.session_valid Then Exit Sub

        Dim cmd As New sa_request("stop_ts_connection", Nothing)
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Console.WriteLine("[{0}][StopSession] Risposta dal server: {1}", Date.Now.ToString("HH:mm:ss ffff"), resp)
        'Se la risposta è "1" è andato tutto bene
        If resp = "1" Then
            ' Any reply other than exactly "1" keeps the current session.
            APP.Services.SmartAccess.Session = New ts_web_session
        End If
    End Sub

    Public Sub UpdateProfilesCount()
        Dim cmd As New sa_request("update_profiles_count", Nothing)
        cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Replaces the session only when the server reports it invalid. A valid reply leaves the
    ''' stored session as it is, so an expiry on the server reaches the client, but a valid reply
    ''' does not refresh it.
    ''' </summary>
    Public Sub PingSession()
        Dim cmd As New sa_request("refresh_ts_connection", Nothing)
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        If APP.Debug_Verbose Then Console.WriteLine("[{0}][PingSession] Risposta dal server: {1}", Date.Now.ToString("HH:mm:ss ffff"), resp)
        Dim ret As ts_web_session = ToolKit.common.FromJson(Of ts_web_session)(resp)
        If IsNothing(ret) Then Exit Sub
        If Not ret.session_valid Then
            APP.Services.SmartAccess.Session = ret
        End If
    End Sub

    ''' <summary>
    ''' Clears force_update_workcodes before the upload. The hash joins each work code's Hash in
    ''' query order, adds "wk." and the account code in front, and then takes an MD5 of the result.
    ''' The same codes in a different row order give a different hash.
    ''' </summary>
    Public Sub SetWorkCodes()
        Me.force_update_workcodes = False
        Dim workcodes As New List(Of ts_web_workcode)
        Dim workcodes_hash As String = ""
        ' Opens a new connection from mysql.ConnectionString rather than using mysql.NewCN.
        Using cn As New MySqlConnection(mysql.ConnectionString)
            Dim tb As DataTable = mysql.FillDT(cn, "SELECT WorkCode_Number, WorkCode_Title FROM ts_workcodes")
            For Each ROW As DataRow In tb.Rows
                Dim wc As ts_web_workcode = New ts_web_workcode(CInt(ROW("WorkCode_Number")), ROW("WorkCode_Title").ToString)
                workcodes.Add(wc)
                workcodes_hash &= wc.Hash
            Next
            workcodes_hash = ToolKit.common.SimpleMD5($"wk.{APP.Account.cod}{workcodes_hash}")
        End Using
        'WORKCODES
        Dim cmd As New sa_request("set_workcodes", Nothing)
        cmd.params.Add("workcodes", workcodes)
        cmd.params.Add("workcodes_hash", workcodes_hash)
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Console.WriteLine("[{0}][SetWorkCodes] Risposta dal server: {1}", Date.Now.ToString("HH:mm:ss"), resp)
    End Sub

    Public Function GetAbsences(Optional session_token As String = "") As ts_web_absence()
        Dim cmd As New sa_request("get_absences", Nothing)
        ' An empty token adds no session_key parameter; any other value sets it on the request.
        ' GetRecords, ClearRecords, PullRequests, GetEnvironmnetHashs, PushNewDeptTree and
        ' SendAccessProfiles handle the token the same way.
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Return ToolKit.common.FromJson(Of ts_web_absence())(resp)
    End Function

    Public Function GetRecords(Optional session_token As String = "") As ts_web_record()
        Dim cmd As New sa_request("get_records", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Return ToolKit.common.FromJson(Of ts_web_record())(resp)
    End Function

    Public Sub ClearRecords(Optional session_token As String = "")
        Dim cmd As New sa_request("clear_records", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
    End Sub

    Public Function PullRequests(Optional session_token As String = "") As ts_web_request()
        Dim cmd As New sa_request("pull_requests", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Return ToolKit.common.FromJson(Of ts_web_request())(resp)
    End Function

    Public Function GetEnvironmnetHashs(Optional session_token As String = "") As Dictionary(Of String, String)
        ' Builds the department tree the first time it is needed.
        If Me.tree_for_sa Is Nothing Then Me.CalculateDeptTreeForSmartAccess()
        Dim cmd As New sa_request("get_environment_hashs", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Return ToolKit.common.FromJson(Of Dictionary(Of String, String))(resp)
    End Function

    Public Function PushNewDeptTree(Optional session_token As String = "") As String
        If Me.tree_for_sa Is Nothing Then Me.CalculateDeptTreeForSmartAccess()
        Dim cmd As New sa_request("push_dept_tree", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        ' Sends the cached tree as JSON together with its hash; the server's raw reply is returned
        ' as it is.
        cmd.params("dept_tree") = Me.tree_for_sa?.ToJson
        cmd.params("dept_tree_hash") = Me.sa_tree_hash
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Console.WriteLine("[{0}][Push Dept Tree] Invio dept tree a smartaccess, risposta: {1}", Date.Now.ToString("HH:mm:ss"), resp)
        Return resp
    End Function

    Public Sub CalculateDeptTreeForSmartAccess()
        Me.SaTreeReady = False
        ' The tree excludes inactive entries and loads no pictures or bios.
        Dim base_options As New DTreeUserOptions(True)
        base_options.ShowInactive = False
        base_options.GetPict = False
        base_options.GetBio = False
        ' Clearing the top nodes first makes FillTree start from an empty tree, so nodes from an
        ' earlier fill do not remain.
        Me.DeptTree.TopNodes.Clear()
        Me.DeptTree.HighestVisibileDepartment = 1
        ' Fills officers downward, starting from department 1.
        Me.DeptTree.FillTree(1, UserDeptType.Officer, FillDirection.Downwards, base_options)
        Dim actual_server_tree As sa_dept = Me.DeptTree.GetTreeForSmartAccess
        Dim server_hash As String = actual_server_tree.GetHash
        ' When the hash is unchanged, the cached tree object and hash stay as they are, but
        ' SaTreeReady is still set back to True.
        If server_hash <> Me.sa_tree_hash Then
            Me.tree_for_sa = actual_server_tree
            Me.sa_tree_hash = server_hash
        End If
        Me.SaTreeReady = True
    End Sub

    Public Function SendAccessProfiles(Optional session_token As String = "") As String
        ' Does nothing unless the TimePro module is valid.
        If Not APP.Mods.TimePro.valid Then Return False

        Dim access_profiles As New List(Of CModule.CloudStructure.sa_access_profile)
        Dim access_profiles_hash As String = ""
        Using cn As MySqlConnection = mysql.NewCN(False)
            ' Only profiles with a linked user number and pro_state equal to 1 are sent.
            Dim tb As DataTable = mysql.FillDT(cn, "SELECT pro_privilege, pro_dept, pro_user_num FROM ts_profiles WHERE pro_user_num IS NOT NULL AND pro_state = 1")
            For Each ROW As DataRow In tb.Rows
                Dim ap As New CModule.CloudStructure.sa_access_profile
                ap.level = ToolKit.extensions.ToInt(ROW("pro_privilege").ToString)
                ap.idDept = ROW("pro_dept")
                ap.linkUser = ROW("pro_user_num")
                access_profiles.Add(ap)
                access_profiles_hash &= ap.Hash
            Next
            ' Hashed the same way as work codes, but with an "ap." prefix, so the two kinds of
            ' hash stay distinct even when built from the same input.
            access_profiles_hash = ToolKit.common.SimpleMD5($"ap.{APP.Account.cod}{access_profiles_hash}")
        End Using

        Dim cmd As New sa_request("set_ts_access_profiles", Nothing)
        If session_token <> "" Then
            cmd.params("session_key") = session_token
        End If
        cmd.params("acc_cod") = APP.Account.cod
        ' With no profiles the literal "[]" is sent instead of serializing the empty list.
        cmd.params("access_profiles") = If(access_profiles.Count > 0, ToolKit.common.ToJson(access_profiles, Nothing), "[]")
        cmd.params("access_profiles_hash") = access_profiles_hash
        Dim resp As String = cmd.go(Me.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        Console.WriteLine("[{0}][Send Access Profile] Invio admin a smartaccess, risposta: {1}", Date.Now.ToString("HH:mm:ss"), resp)
        Return resp
    End Function

#End Region

End Class
