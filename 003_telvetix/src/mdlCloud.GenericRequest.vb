Imports Newtonsoft.Json
Imports ToolKit

Partial Public Module mdlCloud

    ''' <summary>
    ''' A command for the cloud services: its name and parameters go to the service as JSON in an
    ''' encrypted POST (SecureReq); the decrypted reply is read back as result.
    ''' </summary>
    Public Class sr_generic_request
        Public cmd As String
        Public params As Dictionary(Of String, Object)

        <JsonIgnore> Public req As SecureReq

        Public Sub New(_cmd As String, Optional _params As Dictionary(Of String, Object) = Nothing)
            cmd = _cmd
            params = If(_params, New Dictionary(Of String, Object))
        End Sub

        ''' <summary>
        ''' The reply to the last request sent ("" before one is sent or when it failed).
        ''' </summary>
        <JsonIgnore> Public ReadOnly Property result As String
            Get
                If req Is Nothing OrElse req.content Is Nothing Then Return ""
                Return req.content
            End Get
        End Property

        ''' <summary>
        ''' Sends the request to URL_ and returns the reply.
        ''' </summary>
        Public Function send(URL_ As String, Optional proxy_ As Net.WebProxy = Nothing, Optional encoding_ As System.Text.Encoding = Nothing) As String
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

End Module
