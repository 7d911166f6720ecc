Imports CModule
Imports Devart.Data.MySql
Imports ToolKit

''' <summary>
''' The signature of a database and its check with the cloud service, which tells whether this is
''' the main database of the account.
''' </summary>
Public Class DbSignatureChecker

    Public Enum OnlineCheckResponseCode
        ''' <summary>
        ''' No answer from the service (offline, no reply, an unknown reply).
        ''' </summary>
        NoResponse = 0
        ''' <summary>
        ''' The service knows this database as the account's main database.
        ''' </summary>
        DbValid = 1
        ''' <summary>
        ''' The service knows another database as the account's main one.
        ''' </summary>
        DbInvalid = 2
        ''' <summary>
        ''' The database carries no token (ts_settings Cod 8), so it has no signature: it was not
        ''' loaded from an installation or a restore.
        ''' </summary>
        DbNotLoaded = 3
    End Enum

    ''' <summary>
    ''' Where a database is and how to log in to it.
    ''' </summary>
    Public Class DataBaseConnectionInfo
        Public Property Address As String
        Public Property Port As Integer
        Public Property Name As String
        Public Property User As String
        Public Property Password As String

        Public Sub New(Address As String, Port As Integer, Name As String, User As String, Password As String)
            Me.Address = Address
            Me.Port = Port
            Me.Name = Name
            Me.User = User
            Me.Password = Password
        End Sub

        Public Function GetConnectionString() As String
            Return String.Format("server={0}; user={1}; database={2}; port={3}; password={4}; default command timeout=30;", Address, User, Name, Port, Password)
        End Function
    End Class

    ''' <summary>
    ''' The signature of the database: the MD5 of its token (ts_settings Cod 8, "tokenbase"); ""
    ''' when it has none or cannot be read.
    ''' </summary>
    Public Shared Function GetSignature(info As DataBaseConnectionInfo) As String
        Try
            Using cn As MySqlConnection = mysql.NewCN(info.GetConnectionString, True)
                Dim token As Object = mysql.Scalar(cn, "SELECT Val1 FROM ts_settings WHERE Cod = 8")
                If common.IsDBNullOrNothing(token) OrElse token.ToString.Trim.Length = 0 Then Return ""
                Return common.SimpleMD5(token.ToString.Trim)
            End Using
        Catch ex As Exception
            tsglobal.WriteLog(String.Format("Ex[GetSignature]: {0}", ex.Message), False)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Asks the cloud service whether the database with this signature is the account's main
    ''' database ("check_db_sign"; the service answers with a response code).
    ''' </summary>
    Public Shared Function CheckOnline(signature As String) As OnlineCheckResponseCode
        If String.IsNullOrEmpty(signature) Then Return OnlineCheckResponseCode.DbNotLoaded
        Try
            Dim req As New sa_request("check_db_sign")
            req.params("db_sign") = signature
            Dim reply As String = req.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
            Dim code As Integer
            If Integer.TryParse(reply.Trim, code) AndAlso [Enum].IsDefined(GetType(OnlineCheckResponseCode), code) Then
                Return CType(code, OnlineCheckResponseCode)
            End If
        Catch ex As Exception
            tsglobal.WriteLog(String.Format("Ex[CheckOnline]: {0}", ex.Message), False)
        End Try
        Return OnlineCheckResponseCode.NoResponse
    End Function
End Class

''' <summary>
''' The state of the database as the cloud service answered it.
''' </summary>
Public Class DatabaseStatusEventArgs
    Inherits EventArgs

    Public ReadOnly Property StatusCode As DbSignatureChecker.OnlineCheckResponseCode

    Public Sub New(StatusCode As DbSignatureChecker.OnlineCheckResponseCode)
        Me.StatusCode = StatusCode
    End Sub
End Class

''' <summary>
''' Watches whether the application's database is the main database of the account and tells when
''' that changes: OnlineDbNoMoreInvalid when it becomes valid, OnlineDbNoMoreValid when it stops
''' being (or cannot be) valid. No answer from the service changes nothing.
''' </summary>
Public Class DatabaseMonitor
    Public Shared Event OnlineDbNoMoreValid As EventHandler(Of DatabaseStatusEventArgs)
    Public Shared Event OnlineDbNoMoreInvalid As EventHandler(Of DatabaseStatusEventArgs)

    ''' <summary>
    ''' Whether the last answer made the database valid (Nothing before any answer).
    ''' </summary>
    Private Shared LastValid As Boolean? = Nothing

    ''' <summary>
    ''' Checks the database once: its signature becomes the application's BindingToken, the service
    ''' is asked about it, and a change of state raises the event. Returns the service's answer.
    ''' </summary>
    Public Shared Function Check(info As DbSignatureChecker.DataBaseConnectionInfo) As DbSignatureChecker.OnlineCheckResponseCode
        Dim signature As String = DbSignatureChecker.GetSignature(info)
        If APP IsNot Nothing Then APP.Database.BindingToken = signature

        Dim code As DbSignatureChecker.OnlineCheckResponseCode = DbSignatureChecker.CheckOnline(signature)
        If code = DbSignatureChecker.OnlineCheckResponseCode.NoResponse Then Return code

        Dim valid As Boolean = (code = DbSignatureChecker.OnlineCheckResponseCode.DbValid)
        If Not LastValid.HasValue OrElse LastValid.Value <> valid Then
            LastValid = valid
            If valid Then
                RaiseEvent OnlineDbNoMoreInvalid(Nothing, New DatabaseStatusEventArgs(code))
            Else
                RaiseEvent OnlineDbNoMoreValid(Nothing, New DatabaseStatusEventArgs(code))
            End If
        End If
        Return code
    End Function
End Class
