Imports System.Drawing
Imports System.Net
Imports Devart.Data.MySql
Imports ToolKit
Imports CModule

Partial Public Module mdlCloud

    ''' <summary>
    ''' Prepares a multipart POST to URL with the application's proxy. Any exception raised while
    ''' building it, such as a malformed URL rejected by New Uri, is caught and dropped, and the
    ''' function returns an empty string whatever happens.
    ''' </summary>
    Public Function InviaGZip(GZip_stream As IO.Compression.GZipStream, URL As String) As String

        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(New Uri(URL)), HttpWebRequest)
            request.Accept = "multipart/form-data"
            request.ContentType = "multipart/form-data"
            request.Method = "POST"
            request.SetProxy(APP.ProxyConf.Proxy)
        Catch ex As Exception
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' A Structure that holds only string constants, used as a named set of command texts and
    ''' referenced as ts_web_commands.Name.
    ''' </summary>
    Public Structure ts_web_commands
        Public Const CheckAccount As String = "check_account_state"
        Public Const StartSession As String = "start_ts_connection"
        Public Const StopSession As String = "stop_ts_connection"
        Public Const PingSession As String = "refresh_ts_connection"

        Public Const GetProfile As String = "get_profile"
        Public Const GetProfiles As String = "get_all_profiles"
        Public Const SetProfile As String = "set_profile"
        Public Const SetProfiles As String = "set_profiles"
        Public Const SetWorkcodes As String = "set_workcodes"
        Public Const GetRecords As String = "get_records"
        Public Const SendUserRecords As String = "send_user_records"
        Public Const ClearRecords As String = "clear_records"
        Public Const CountProfiles As String = "count_profiles"
        Public Const PullRequests As String = "pull_requests"
        Public Const GetAbsences As String = "get_absences"
        Public Const SyncAbsence As String = "sync_absence"
        Public Const UpdateProfilesCount As String = "update_profiles_count"
        Public Const get_environment_hashs As String = "get_environment_hashs"
        Public Const PushDeptTree As String = "push_dept_tree"
        Public Const SendTsAccessProfiles As String = "set_ts_access_profiles"
    End Structure

    ''' <summary>
    ''' undefined is 0, and the members after it take 1 and 2 in order.
    ''' </summary>
    Public Enum com_types
        undefined = 0
        download_records
        upload_records
    End Enum

    Public Interface ITS_Trial
        Property trial_length As Int32
        Property trial_showPopup As Boolean

        Sub Trial_OpenSite()

    End Interface

    Public Class sa_request
        Inherits sr_generic_request

        ''' <summary>
        ''' After the base constructor runs, params is checked again and created when it is empty,
        ''' so the seven identification entries below can always be added to it.
        ''' </summary>
        Public Sub New(_cmd As String, Optional _params As Dictionary(Of String, Object) = Nothing)
            MyBase.New(_cmd, _params)

            If params Is Nothing Then
                params = New Dictionary(Of String, Object)
            End If

            ' Dictionary.Add throws ArgumentException for a key already present, so a caller's
            ' params must not already contain any of these seven keys.
            With params
                .Add("acc_id", APP.Account.id)
                .Add("acc_cod", APP.Account.cod)
                .Add("acc_email", APP.Account.email)
                .Add("session_key", APP.Services.SmartAccess.Session.session_token)
                .Add("server_token", APP.PCTOKEN)
                .Add("server_name", Environment.MachineName)
                .Add("db_sign", APP.Database.BindingToken)
            End With

        End Sub

        ''' <summary>
        ''' Serializes the whole request object (command, params and identification entries) to JSON
        ''' and sends it through a SecureReq set to encryption type 1. The value returned is the
        ''' result member, which this method does not set itself.
        ''' </summary>
        Public Function go(URL_ As String, Optional proxy_ As Net.WebProxy = Nothing, Optional encoding_ As System.Text.Encoding = Nothing) As String

            req = New SecureReq(URL_, proxy_, Nothing, encoding_)
            With req
                .Crypt_key = "YOUR_CRYPT_KEY_HERE"
                .Crypt_iv = Nothing
                .EncryptionType = "1"
            End With

            req.Receive(common.ToJson(Me), False)

            Return result

        End Function

    End Class

    Public Class ts_web_request
        Public com_id As Int32 = 0
        Public com_name As String = ""
        Public com_token As String
        Public com_date As Date
        Public com_session As String = ""
        Public com_acc_id As Int32 = 0
        Public com_pro_usernumber As Int32 = 0
        Public com_data As String
        Public com_params_obj As ts_web_request_params
        ''' <summary>
        ''' Write-only: assigning a JSON text parses it into com_params_obj. On a parse error the
        ''' text is written to the console, and com_params_obj keeps its previous value.
        ''' </summary>
        Public WriteOnly Property com_params As String
            Set(value As String)

                Try
                    com_params_obj = common.FromJson(Of ts_web_request_params)(value)
                Catch ex As Exception
                    Console.WriteLine("com_params:set ... failed! Value=" & value)
                End Try

            End Set
        End Property
    End Class

    Public Class ts_web_request_params
        Public date_start As Date?
        Public date_end As Date?

        ''' <summary>
        ''' True only when both dates are set and the end is not before the start. Equal dates pass,
        ''' and an end one day before the start fails. The IsNothing checks run before .Value, which
        ''' keeps the comparison from throwing.
        ''' </summary>
        Public Function validate_dates() As Boolean

            Try
                Return Not IsNothing(date_start) AndAlso Not IsNothing(date_end) AndAlso Not date_end.Value < date_start.Value
            Catch ex As Exception
                Return False
            End Try

        End Function

    End Class

    Public Class ts_web_send_mail

        Public MailTo As New List(Of mail_address)
        Public MailToCC As New List(Of mail_address)
        Public MailToBCC As New List(Of mail_address)
        Public MailAttachments As New List(Of mail_attachment)
        Public MailFrom As mail_address
        Public MailSubject As String = ""
        Public MailBody As String = ""

        ''' <summary>
        ''' Read once, when the object is created, so later changes to the service address do not
        ''' reach an existing instance.
        ''' </summary>
        Public mail_url As String = APP.Services.SmartAccess.http_email

        ''' <summary>
        ''' Returns False only when CheckAddresses fails. Otherwise it starts the upload on a
        ''' background thread and returns True at once, so the server's answer and any send error
        ''' reach only the console and the log, never the caller.
        ''' </summary>
        Public Function Send() As Boolean

            If Not CheckAddresses() Then Return False

            Dim thSend As New Threading.Thread(Sub()

                                                   Try

                                                       Dim req As New SecureReq(mail_url, APP.ProxyConf.Proxy)

                                                       req.Receive(common.ToJson(Me), False)

                                                       Dim response = req.content

                                                       ' Answers longer than 200 characters are logged by
                                                       ' their length only.
                                                       If response.Length > 200 Then
                                                           Console.WriteLine("[thSend] Risposta dal server (len: " & response.Length & ")")
                                                       Else
                                                           Console.WriteLine("[thSend] Risposta dal server: " & response)
                                                       End If


                                                   Catch ex As Exception
                                                       tsglobal.WriteLog($"[Ex]ts_web_send_mail.Send(): {ex.Message}", True)


                                                   End Try

                                               End Sub) With {.IsBackground = True}
            thSend.Start()

            Return True

        End Function

        ''' <summary>
        ''' Requires at least one To address and a valid address in every To, CC and BCC entry.
        ''' Empty CC and BCC lists pass, and MailFrom is not checked.
        ''' </summary>
        Public Function CheckAddresses() As Boolean

            If MailTo.Count = 0 Then Return False

            For Each mta In MailTo
                If Not common.EmailAddressCheck(mta.address) Then Return False
            Next

            For Each mta In MailToCC
                If Not common.EmailAddressCheck(mta.address) Then Return False
            Next

            For Each mta In MailToBCC
                If Not common.EmailAddressCheck(mta.address) Then Return False
            Next

            Return True

        End Function

    End Class

    Public Class mail_attachment
        Public file_tobase64 As String = ""
        Public file_name As String = ""

        ''' <summary>
        ''' False when either field is empty, as after the FileInfo constructor for a missing file
        ''' or after a conversion that failed.
        ''' </summary>
        Public ReadOnly Property validate As Boolean
            Get
                Return file_tobase64.Length > 0 AndAlso file_name.Length > 0
            End Get
        End Property

        Public Sub New(file_info As IO.FileInfo)
            If file_info.Exists Then
                file_tobase64 = convert_to_string(System.IO.File.ReadAllBytes(file_info.FullName))
                file_name = file_info.Name
            End If
        End Sub

        Public Sub New(file_bytes_ As Byte(), file_name_ As String)
            file_name = file_name_
            file_tobase64 = convert_to_string(file_bytes_)
        End Sub

        ''' <summary>
        ''' Saves the bitmap in the format it was loaded with (RawFormat) before converting it. The
        ''' memory stream is read through ToArray, which copies its whole content.
        ''' </summary>
        Public Sub New(file_image As Bitmap, file_name_ As String)
            file_name = file_name_
            Dim ms As New IO.MemoryStream()
            file_image.Save(ms, file_image.RawFormat)
            file_tobase64 = convert_to_string(ms.ToArray)
        End Sub

        ''' <summary>
        ''' Turns bytes into Base64. An empty array gives an empty string, and a Nothing array fails
        ''' inside the Try, is logged and also gives an empty string.
        ''' </summary>
        Private Function convert_to_string(file_bytes As Byte()) As String

            Dim retval As String = ""

            Try
                If file_bytes.Count > 0 Then
                    retval = Convert.ToBase64String(file_bytes)
                End If
            Catch ex As Exception
                retval = ""
                tsglobal.WriteLog($"[Ex]mail_attachment.convert_to_string(): {ex.Message}", True)
            End Try

            Return retval

        End Function

    End Class

    Public Class mail_address
        Public address As String = ""
        Public name As String = ""
        ''' <summary>
        ''' Gives "name &lt;address&gt;" when both are set, the address alone when the name is
        ''' empty, and an empty string whenever the address is empty, whatever the name.
        ''' </summary>
        Public ReadOnly Property WriteOneLine As Object
            Get
                Dim retval As String = ""
                If address.Length > 0 Then
                    If name.Length > 0 Then
                        retval &= String.Format("{0} <{1}>", name, address)
                    Else
                        retval &= String.Format("{0}", address)
                    End If
                End If
                Return retval
            End Get
        End Property
        Public Sub New(address_ As String, Optional name_ As String = "")
            address = address_
            name = name_
        End Sub
    End Class

End Module
