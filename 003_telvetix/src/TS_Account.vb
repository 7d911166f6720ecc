' Holds the account's id, email and code, and fills them either from an encrypted local file or
' from a cloud request. Load picks the path: with no id yet, Sync runs on the calling thread, so
' the caller waits for it; otherwise Sync runs on a background thread. Sync parses the JSON reply
' into a new TS_Account and copies id, cod and email onto APP.Account, not onto this instance,
' then calls Save. Save hands off to APP.Context.toTSD. Any failure in Sync is logged and
' swallowed.
Imports telvetix.mdlComune.APP
Imports CModule.tsglobal
Imports CModule
Imports telvetix.mdlCloud
Imports ToolKit
Public Class TS_Account
#Region "PROPERTIES"
    Public Property id As Integer
    Public Property email As String
    Public Property cod As String
    Public Property max_profiles As Integer
    Public Property current_profiles As Integer

#End Region
#Region "FUNCTIONS & SUBS"

    Public Sub New()
        id = 0
        email = ""
        cod = ""

    End Sub

    Public Sub Load()
        If id = 0 Then
            Sync()
        Else
            ASync()
        End If
    End Sub

    Public Sub LoadOffline()
        ' If the file is missing, every field keeps its current value.
        If System.IO.File.Exists(tsglobal.Folder.App + "acu.tsd") Then
            Dim j = APP.fromAES(ToolKit.common.FileRead(tsglobal.Folder.App + "acu.tsd"))

            email = mdlComune.checkXMLval("eml", j, 0, "")
            ' An invalid email is blanked, which makes a later Sync exit at once.
            If Not EmailAddressCheck(email, False) Then
                email = ""
            End If

            cod = mdlComune.checkXMLval("cod", j, 0, "")
            ' The text value goes into an Integer by implicit conversion, so a missing tag gives
            ' id 0.
            id = mdlComune.checkXMLval("ido", j, 0, "0")

        End If

    End Sub
    Public Sub Save()
        APP.Context.toTSD(True)

    End Sub

    ''' <summary>
    ''' Effettua il SYNC dal cloud
    ''' METODO : check_account_state
    ''' </summary>
    Public Sub Sync()
        Try

            ' With `Or`, both conditions are always evaluated. Sync does nothing in demo mode or
            ' without a valid email.
            If Not ToolKit.common.EmailAddressCheck(email, False) Or APP.Demo Then Exit Sub
            Dim r As New sa_request("check_account_state", Nothing)
            Dim txt As String = r.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
            Console.WriteLine("Risposta dal server: " & txt)
            ' max_profiles and current_profiles from the reply are not copied below.
            Dim a As TS_Account = common.FromJson(Of TS_Account)(txt)

            ' If the reply does not parse, nothing is copied and nothing is saved.
            If IsNothing(a) Then Exit Sub
            APP.Account.id = a.id
            APP.Account.cod = a.cod
            APP.Account.email = a.email
            APP.Account.Save()

        Catch ex As Exception
            tsglobal.WriteLog("[Sync] WebSync Account failed!", True)

        End Try

    End Sub
    ''' <summary>
    ''' Effettua il SYNC dal cloud in background
    ''' </summary>
    Public Sub ASync()
        Dim thc As New Threading.Thread(AddressOf Sync)
        ' The thread is not joined, so Load returns before the sync finishes. Being a background
        ' thread, it won't keep the process alive.
        thc.IsBackground = True
        thc.Start()


    End Sub
#End Region


End Class
