Imports CModule
Imports Newtonsoft.Json
Imports ToolKit

''' <summary>
''' A module of the application sold under its own product code (Cod): whether a licence for it is
''' valid and whether it runs on trial. Licences and trials come only from the licence service
''' (ModuleValidationController); with none, a module is neither valid nor on trial.
''' </summary>
Public Class TS_Module
    Implements ITS_Trial

    ''' <summary>
    ''' Product code of the module, e.g. "020" for TimePro.
    ''' </summary>
    Public Cod As String = ""
    Public ModName As String = ""

    ''' <summary>
    ''' Product code of a licence entry listed by the licence service.
    ''' </summary>
    Public cod_prod As String = ""

    ''' <summary>
    ''' A module with can_be_trial False takes no trial.
    ''' </summary>
    <JsonIgnore> Public can_be_trial As Boolean = True

#Region "Trial dates"
    Public first_start_date As Date?
    Public last_start As Date?
    Public expire_date As Date?
    ''' <summary>
    ''' Days from the last update to the expiry date; negative once the trial is over.
    ''' </summary>
    Public days_left As Integer?

    <JsonIgnore> Public ReadOnly Property started As Boolean
        Get
            Return first_start_date.HasValue
        End Get
    End Property

    <JsonIgnore> Public ReadOnly Property expired As Boolean
        Get
            Return days_left.HasValue AndAlso days_left.Value < 0
        End Get
    End Property

    ''' <summary>
    ''' Counts the days left up to the expiry date as of the given day. Without an expiry date, one is
    ''' set days_left days after the last start (a trial just begun).
    ''' </summary>
    Public Sub UpdateDaysLeft(day As Date)
        If Not expire_date.HasValue AndAlso days_left.HasValue Then
            Dim start As Date = If(last_start.HasValue, last_start.Value, If(first_start_date.HasValue, first_start_date.Value, day))
            expire_date = start.Date.AddDays(days_left.Value)
        End If
        If expire_date.HasValue Then days_left = (expire_date.Value.Date - day.Date).Days
    End Sub
#End Region

#Region "ITS_Trial"
    <JsonIgnore> Public Property trial_length As Integer = 0 Implements ITS_Trial.trial_length
    <JsonIgnore> Public Property trial_showPopup As Boolean = True Implements ITS_Trial.trial_showPopup

    ''' <summary>
    ''' Opens the shop page where the module is sold.
    ''' </summary>
    Public Sub Trial_OpenSite() Implements ITS_Trial.Trial_OpenSite
        Process.Start(APP.Mods.shop_url)
    End Sub
#End Region

    Private _valid As Boolean = False
    Private _OnTrial As Boolean = False
    Private _Enabled As Boolean = False

    ''' <summary>
    ''' A licence entry for this module was listed by the licence service.
    ''' </summary>
    <JsonIgnore> Public Overridable ReadOnly Property valid As Boolean
        Get
            Return _valid
        End Get
    End Property

    ''' <summary>
    ''' A trial of this module was listed by the licence service, has started and is not over.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property OnTrial As Boolean
        Get
            Return _OnTrial AndAlso started AndAlso Not expired
        End Get
    End Property

    <JsonIgnore> Public Overridable Property Enabled As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the licence entry of this module (Nothing when the licence service lists none).
    ''' </summary>
    Public Overridable Sub Load(Optional ByVal base As TS_Module = Nothing)
        _valid = base IsNot Nothing AndAlso base.cod_prod = Cod
        If _valid Then cod_prod = base.cod_prod
    End Sub

    ''' <summary>
    ''' Takes the trial of this module (Nothing when the licence service lists none).
    ''' </summary>
    Public Sub Load(trial As ts_web_trial)
        _OnTrial = False
        If trial Is Nothing OrElse Not can_be_trial OrElse trial.trl_cod_prod <> Cod Then Exit Sub
        first_start_date = trial.trl_start_date
        expire_date = trial.trl_expire_date
        last_start = trial.trl_last_start
        days_left = trial.trl_days_left
        UpdateDaysLeft(Today)
        _OnTrial = trial.Started
    End Sub

End Class

''' <summary>
''' The licences and trials of this installation as the licence service lists them, kept in mvc.tsd
''' (encrypted with the application's runtime key).
''' </summary>
Public Class ModuleValidationController
    Public modules As New List(Of TS_Module)
    Public trials As New List(Of ts_web_trial)

    ''' <summary>
    ''' The PC token and the day of the last confirmation by the licence service.
    ''' </summary>
    Public pc_token As String = ""
    Public check_date As Date?

    Public Const FileName As String = "mvc.tsd"

    ''' <summary>
    ''' Online, the licence service is asked for the licences and trials of this installation and
    ''' they replace the lists; a refusal or no answer fails. Offline, the lists hold only when an
    ''' earlier online check confirmed them for this PC.
    ''' </summary>
    Public Function Load(online As Boolean) As Boolean
        If online Then
            Dim answer As ModuleValidationController = Nothing
            Try
                Dim req As New sa_request("check_modules")
                req.params("modules") = modules.Select(Function(m) m.cod_prod).ToList
                answer = common.FromJson(Of ModuleValidationController)(req.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8))
            Catch ex As Exception
                tsglobal.WriteLog(String.Format("Ex[mvc.Load]: {0}", ex.Message), False)
            End Try
            If answer Is Nothing OrElse answer.modules Is Nothing Then Return False

            modules = answer.modules
            trials = If(answer.trials, New List(Of ts_web_trial))
            pc_token = APP.PCTOKEN
            check_date = Today
            Return True
        End If

        Return check_date.HasValue AndAlso Not String.IsNullOrEmpty(pc_token) AndAlso pc_token = APP.PCTOKEN
    End Function

    ''' <summary>
    ''' The encrypted JSON of the lists; with save it is written to mvc.tsd too.
    ''' </summary>
    Public Function toTSD(Optional save As Boolean = True) As String
        Dim tsd As String = APP.toAES(common.ToJson(Me))
        If save Then common.FileWrite(tsglobal.Folder.App & FileName, tsd, False, True)
        Return tsd
    End Function
End Class
