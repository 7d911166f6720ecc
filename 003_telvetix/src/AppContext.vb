Imports CModule
Imports Newtonsoft.Json
Imports ToolKit

''' <summary>
''' The context the application runs in: the cloud account it is linked to and the unlicensed
''' trial. The account is kept in app.tsd (encrypted with the application's runtime key); the trial
''' keeps its own file, t005.tsd.
''' </summary>
Public Class AppContext
    Public account As New TS_Account

    <JsonIgnore> Public demo As New TS_Unlicensed_Trial

    Public Const FileName As String = "app.tsd"

    ''' <summary>
    ''' The context saved in app.tsd, with the trial read from t005.tsd; Nothing when there is no
    ''' readable app.tsd.
    ''' </summary>
    Public Shared Function fromTSD() As AppContext
        Dim path As String = tsglobal.Folder.App & FileName
        If Not IO.File.Exists(path) Then Return Nothing
        Dim ctx As AppContext = Nothing
        Try
            ctx = common.FromJson(Of AppContext)(APP.fromAES(common.FileRead(path)))
        Catch ex As Exception
            tsglobal.WriteLog(String.Format("Ex[AppContext.fromTSD]: {0}", ex.Message), False)
        End Try
        If ctx Is Nothing Then Return Nothing
        If ctx.account Is Nothing Then ctx.account = New TS_Account
        ctx.demo = New TS_Unlicensed_Trial
        ctx.demo.ReadTSD()
        Return ctx
    End Function

    ''' <summary>
    ''' A base context: no account, and no unlicensed trial.
    ''' </summary>
    Public Shared Function Reset_NoDemo() As AppContext
        Dim ctx As New AppContext
        ctx.demo.possible = False
        Return ctx
    End Function

    ''' <summary>
    ''' The encrypted JSON of the context; with save it is written to app.tsd too.
    ''' </summary>
    Public Function toTSD(Optional save As Boolean = True) As String
        Dim tsd As String = APP.toAES(common.ToJson(Me))
        If save Then common.FileWrite(tsglobal.Folder.App & FileName, tsd, False, True)
        Return tsd
    End Function
End Class
