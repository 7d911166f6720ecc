Imports Devart.Data.MySql
Imports Newtonsoft.Json
Imports ToolKit

Partial Public Module mdlCloud

    ''' <summary>
    ''' Mirrors a cloud service profile. The six permission flags are JsonIgnore and travel only
    ''' packed in pro_options, so WriteOptionsToInt before sending and ReadOptions after receiving
    ''' keep the two in step.
    ''' </summary>
    Public Class ts_web_profile

        Public pro_id As Int32 = 0
        Public pro_acc_id As Int32 = 0
        Public pro_usernumber As Int32 = 0
        Public pro_username As String = ""

        <JsonIgnore>
        Public ReadOnly Property pro_username_with_number As Object
            Get
                ' Trim acts on the whole string, so an empty username with number 5 gives "[5]"
                ' rather than " [5]".
                Return String.Format("{0} [{1}]", pro_username, pro_usernumber).Trim()
            End Get
        End Property

        Public pro_email As String = Nothing
        Public pro_level As Int32 = 0
        Public pro_password As String = "" ' Solo al recupero? tanto non sarebbe ricambiabile in locale.
        Public pro_firstname As String = ""
        Public pro_lastname As String = ""
        Public pro_state As Int32 = 1 ' 1=attivo 2=eliminato 3=disabilitato

        ' [Options]
        Public pro_options As Int32
        ''' <summary>
        ''' These flags, in this order, map to bits 0 to 5 of pro_options, and WriteOptionsToInt and
        ''' ReadOptions both rely on that same order.
        ''' </summary>
        <JsonIgnore> Public pro_allow_geoloc As Boolean = False
        <JsonIgnore> Public pro_allow_record As Boolean = True
        <JsonIgnore> Public pro_allow_history As Boolean = True
        <JsonIgnore> Public pro_allow_calendar As Boolean = True
        <JsonIgnore> Public pro_allow_custom_workcodes As Boolean = False
        <JsonIgnore> Public pro_allow_ada As Boolean = True

        ' [Date]
        Public pro_date_update As Date?

        Public Sub New()
            ' Packs the default flags at once, so a new profile carries pro_options 46 (binary
            ' 101110) rather than 0.
            WriteOptionsToInt()
        End Sub

        ''' <summary>
        ''' Aggiorna le opzioni nel formato interno
        ''' </summary>
        ''' <remarks>I nomi dei parametri discendono dalla struttura DB</remarks>
        Public Sub WriteOptionsToInt()

            ' Each call prepends its digit, so the first flag added ends up rightmost, as the
            ' lowest bit.
            Dim options As String = ""

            AddOptionToString(options, pro_allow_geoloc)
            AddOptionToString(options, pro_allow_record)
            AddOptionToString(options, pro_allow_history)
            AddOptionToString(options, pro_allow_calendar)
            AddOptionToString(options, pro_allow_custom_workcodes)
            AddOptionToString(options, pro_allow_ada)

            ' With the defaults the string reads "101110" (ada, custom workcodes, calendar,
            ' history, record, geoloc from left) and parses in base 2 to 46.
            pro_options = Convert.ToInt32(options, 2)

        End Sub

        Private Sub AddOptionToString(ByRef options As String, value As Boolean)
            ' The Boolean becomes its 0 or 1 digit, which the base-2 parse in WriteOptionsToInt
            ' needs.
            AddOptionToString(options, value.ToInt)
        End Sub

        Private Sub AddOptionToString(ByRef options As String, value As Int32)
            options = value.ToString & options
        End Sub

        ''' <summary>
        ''' Ricava le opzioni leggibili dal formato interno
        ''' </summary>
        ''' <remarks>I nomi dei parametri discendono dalla struttura DB</remarks>
        Public Sub ReadOptions()
            ' Convert.ToString drops leading zeros, so 3 gives "11": geoloc and record come out
            ' True, and the four higher flags find the string used up and fall to False.
            Dim options As String = Convert.ToString(pro_options, 2)
            ReadSingleOption(options, pro_allow_geoloc)
            ReadSingleOption(options, pro_allow_record)
            ReadSingleOption(options, pro_allow_history)
            ReadSingleOption(options, pro_allow_calendar)
            ReadSingleOption(options, pro_allow_custom_workcodes)
            ReadSingleOption(options, pro_allow_ada)
        End Sub

        ''' <summary>
        ''' Takes the rightmost digit and shortens the string, so successive calls walk up from the
        ''' lowest bit.
        ''' </summary>
        Private Sub ReadSingleOption(ByRef options As String, ByRef value As Boolean)
            If options.Length > 0 Then
                value = options.Substring(options.Length - 1, 1).ToBool
                options = options.Substring(0, options.Length - 1)
            Else
                value = False
            End If
        End Sub

        ''' <summary>
        ''' Aggiorna in blocco i profili nel cloud
        ''' </summary>
        ''' <param name="profiles">Lista profili da inviare</param>
        ''' <param name="response">ByRef JSON ricevuto dal server</param>
        ''' <returns>ERRORE - OK - SOSTITUITO - PROFILI MASSIMI</returns>
        Public Shared Function UpdateCloud(profiles As List(Of ts_web_profile), Optional ByRef response As String = "") As EWebProfileUpdateResult

            ' The whole list goes in one set_profiles command, each profile's pro_options as last
            ' packed.
            Dim req As New sa_request("set_profiles")
            req.params("profiles") = profiles
            response = req.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, Text.Encoding.UTF8)

            ' Proviamo a convertire la risposta
            Try
                ' A numeric reply is cast without checking that the enum has that member, so an
                ' unknown code comes back as a bare number. A reply too large for Integer makes
                ' CInt throw and ends in the catch as generic_error.
                If IsNumeric(response) Then
                    Return CType(CInt(response), EWebProfileUpdateResult)
                Else
                    ' Probabilmente ricevuto null
                    Return EWebProfileUpdateResult.generic_error
                End If
            Catch ex As Exception
                Return EWebProfileUpdateResult.generic_error
            End Try

        End Function

        ''' <summary>
        ''' Aggiorna profilo nella tabella dei profili aziendali su lanneVex Cloud
        ''' </summary>
        ''' <returns>Risposta del server</returns>
        Public Function UpdateCloud(Optional ByRef response As String = "") As EWebProfileUpdateResult

            Dim req As New sa_request("set_profile")
            ' The profile is serialized as it stands, so flag changes reach the service only after
            ' WriteOptionsToInt has repacked pro_options.
            req.params("profile") = Me
            response = req.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, Text.Encoding.UTF8)

            ' Proviamo a convertire la risposta
            Try
                If IsNumeric(response) Then
                    Return CType(CInt(response), EWebProfileUpdateResult)
                Else
                    ' Probabilmente ricevuto null
                    Return EWebProfileUpdateResult.generic_error
                End If
            Catch ex As Exception
                Return EWebProfileUpdateResult.generic_error
            End Try

        End Function

        Public Function SendEmail(Optional target As String = Nothing, Optional SendPassword As Boolean = True) As Boolean

            ' Without a target, the profile's own address is used. An address that fails the check
            ' returns False before any mail is built.
            If target Is Nothing Then target = pro_email

            If Not common.EmailAddressCheck(target) Then Return False

            ' In caso sendpassword false, al posto lo inviamo nulla.
            Dim password As String = If(SendPassword, Me.pro_password, "******")

            Dim retval As Boolean = False

            Dim EmailObj As New ts_web_send_mail With {
                .MailTo = {New mail_address(target)}.ToList,
                .MailFrom = New mail_address("profiles@cloud-services.example", "lanneVex Cloud Services"),
                .MailSubject = "lanneVex Cloud Services - Il tuo profilo",
                .MailBody = My.Resources.email_profilo_cloud
                }

            With EmailObj
                ' Text placeholders are HTML-encoded for the body, while the two URL_ placeholders
                ' are URL-encoded instead.
                .MailBody = .MailBody.Replace("[$AZIENDA]", Web.HttpUtility.HtmlEncode(APP.Account.cod))
                .MailBody = .MailBody.Replace("[$NUM_PROFILO]", Web.HttpUtility.HtmlEncode(Me.pro_usernumber))
                .MailBody = .MailBody.Replace("[$USERNAME]", Web.HttpUtility.HtmlEncode(Me.pro_username))
                .MailBody = .MailBody.Replace("[$PASSWORD]", Web.HttpUtility.HtmlEncode(password))
                .MailBody = .MailBody.Replace("[$URL_COMPANY]", Web.HttpUtility.UrlEncode(APP.Account.cod))
                .MailBody = .MailBody.Replace("[$URL_PROFILE]", Web.HttpUtility.UrlEncode(Me.pro_username))

                retval = .Send
            End With

            Return retval
        End Function

        ''' <summary>
        ''' Numeric codes returned by set_profile and set_profiles. The client also returns
        ''' generic_error itself for a non-numeric or unparsable reply.
        ''' </summary>
        Public Enum EWebProfileUpdateResult As Int32
            undefined = -1
            _error = 0
            success = 1
            failed = 2
            max_profiles_reached = 3
            duplicated_number = 4
            duplicated_name = 5
            duplicated_email = 6
            generic_error = 99
        End Enum

        ''' <summary>
        ''' Same codes as pro_state. UpdateUserData reads undefined as "no new state given".
        ''' </summary>
        Public Enum EWebProfileState As Int32
            undefined = 0
            active = 1
            deleted = 2
            disabled = 3
        End Enum

        ''' <summary>
        ''' Inizializza campi del profilo per email, numero utente, nome e stato.
        ''' </summary>
        ''' <param name="User">Utente in uso</param>
        ''' <remarks></remarks>
        Public Sub New(User As TS_User)
            ' Runs the default constructor first, so pro_options is packed before the user fields
            ' are copied.
            Me.New
            Me.pro_firstname = User.Nome
            Me.pro_lastname = User.Cognome
            Me.pro_usernumber = User.idUser
            Me.pro_email = User.email
            Me.pro_password = User.Pwd
            ' An enabled user maps to state 1 and a disabled one to 3; deleted is never chosen
            ' here.
            Me.pro_state = If(User.enabled, EWebProfileState.active, EWebProfileState.disabled)
        End Sub

        ''' <summary>
        ''' Aggiorna campi del profilo per email, nome e stato.
        ''' </summary>
        ''' <param name="User">Utente in uso</param>
        ''' <remarks></remarks>
        Public Sub UpdateUserData(User As TS_User, Optional newState As EWebProfileState = EWebProfileState.undefined)
            Me.pro_firstname = User.Nome
            Me.pro_lastname = User.Cognome
            Me.pro_email = User.email
            ' An explicit state, such as deleted, overrides the one derived from User.enabled.
            If Not newState = EWebProfileState.undefined Then
                Me.pro_state = newState
            Else
                Me.pro_state = If(User.enabled, EWebProfileState.active, EWebProfileState.disabled)
            End If
            ' The password is cleared on every update, whereas the constructor copies User.Pwd;
            ' pro_usernumber and pro_username are left unchanged.
            Me.pro_password = ""
        End Sub

    End Class

End Module
