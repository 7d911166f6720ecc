Imports CModule
Imports ToolKit

''' <summary>
''' What an activation key is bound to: the cloud account, or this PC alone.
''' </summary>
Public Enum key_type
    undefined = 0
    pc = 1
    account = 2
End Enum

''' <summary>
''' Activation of a licence key through the licence service. The service decides; a module becomes
''' valid only when the licence service then lists it (TS_Modules.Load).
''' </summary>
Public Class TS_Activator

    ''' <summary>
    ''' A key activated on an installation linked to a cloud account is bound to the account;
    ''' otherwise to this PC.
    ''' </summary>
    Public Shared Function GetKeyType() As key_type
        If APP IsNot Nothing AndAlso APP.Context IsNot Nothing AndAlso APP.Account IsNot Nothing AndAlso APP.Account.id > 0 Then Return key_type.account
        Return key_type.pc
    End Function

    ''' <summary>
    ''' Sends the key to the licence service ("activate_key"), which answers "1" when it accepts it;
    ''' the modules are then loaded again from the licence service. Any other answer refuses the key.
    ''' </summary>
    Public Shared Function Activate(key_code As String, email As String) As Boolean
        If String.IsNullOrWhiteSpace(key_code) Then Return False
        Dim req As sr_generic_request = sr_activate_license.create_req(key_code.Trim, common.SimpleMD5(APP.PCTOKEN), email, APP.Account.id)
        Dim reply As String = req.send(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, System.Text.Encoding.UTF8)
        tsglobal.WriteLog(String.Format("[Activate] {0}: {1}", key_code.Trim, reply), False)
        If reply.Trim <> "1" Then Return False
        Return APP.Mods.Load(True)
    End Function

End Class
