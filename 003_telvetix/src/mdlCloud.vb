Imports Devart.Data.MySql
Imports ToolKit

Partial Public Module mdlCloud

    ''' <summary>
    ''' Base for requests; it carries only the action name, which subclasses inherit.
    ''' </summary>
    Public Class json_request
        Public ts_action As String

        Public Sub New(_ts_action As String)
            ts_action = _ts_action
        End Sub

    End Class

    Public Class json_activator_request
        Inherits json_request

        ''' <summary>
        ''' String fields start as empty rather than Nothing, and ts_app_code starts as "005".
        ''' </summary>
        Public ts_key As String = ""
        Public ts_app_code As String = "005"
        Public ts_product As String = ""
        Public ts_pc_name As String = ""
        Public ts_token As String = ""
        Public ts_account As String = ""
        Public email As String = ""
        Public p1 As String = ""
        Public p2 As String = ""
        Public ts_key_type As key_type

        ''' <summary>
        ''' The parameterless constructor leaves the action empty.
        ''' </summary>
        Public Sub New()
            MyBase.New("")
        End Sub

        Public Sub New(_ts_action As String)
            MyBase.New(_ts_action)
        End Sub

    End Class

    Public Class sr_activate_license

        ''' <summary>
        ''' Builds an "activate_key" request. An empty app_cod falls back to APP.cod. Since
        ''' account_id and pin_id default to Nothing, which is 0 for Int32, omitting them sends 0
        ''' for both.
        ''' </summary>
        Public Shared Function create_req(key_code As String, TokenMD5 As String, email As String, Optional account_id As Int32 = Nothing, Optional pin_id As Int32 = Nothing, Optional app_cod As String = "") As sr_generic_request

            If app_cod = "" Then
                app_cod = APP.cod
            End If

            Dim req As New sr_generic_request("activate_key")
            With req
                .params("acc_id") = account_id
                .params("app_cod") = app_cod
                .params("key_code") = key_code
                ' The key type comes from TS_Activator and is converted with ToInt, not passed in
                ' by the caller.
                .params("key_type") = TS_Activator.GetKeyType.ToInt
                .params("pc_name") = My.Computer.Name
                .params("token") = TokenMD5
                .params("email") = email
                ' Every request built here has act_type set to 1.
                .params("act_type") = 1
                .params("pin_id") = pin_id
            End With

            Return req
        End Function

    End Class

End Module
