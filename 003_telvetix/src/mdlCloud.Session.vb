Partial Public Module mdlCloud

    ''' <summary>
    ''' Holds a session's validity flag and its token.
    ''' </summary>
    Public Class ts_web_session

        Public session_valid As Boolean
        Public session_token As String

        Public Sub New()
        End Sub

    End Class

End Module
