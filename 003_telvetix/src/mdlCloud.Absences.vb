Imports Devart.Data.MySql
Imports ToolKit

Partial Public Module mdlCloud

    ''' <summary>
    ''' Carries an absence request's fields; Save turns them into a UserSchedulesEx_Record, and
    ''' params must hold the abs_shortcode, abs_validity, abs_time, abs_length and abs_start_date
    ''' keys.
    ''' </summary>
    Public Class ts_web_absence ' REQUEST
        Public ada_id As Int32
        Public profile_num As Int32
        Public params As Dictionary(Of String, Object)
        Public ada_cod As String
        Public subject As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Does nothing unless both profile_num and ada_id are nonzero. A record is filled and
        ''' saved only when the one built from ada_cod has idEx 0 and the user is found. The sync
        ''' still runs whenever the ids are nonzero, even if no record was saved. ada_cod and
        ''' subject must not be Nothing, because Trim is called on them.
        ''' </summary>
        Public Sub Save(ByVal cn As MySqlConnection, Optional sync As Boolean = True)
            If Not profile_num = 0 AndAlso Not ada_id = 0 Then
                Dim ada As New UserSchedulesEx_Record(ada_cod)
                If ada.idEx = 0 Then
                    Dim _user As New TS_User(profile_num, False, cn)
                    If Not _user.idUser = 0 Then
                        With ada
                            .cloud_cod = ada_cod.Trim
                            .subject = _user
                            subject = subject.Trim
                            ' Also overwrites the subject field itself, so a 200-character subject
                            ' keeps only its first 150 characters.
                            If subject.Length > 150 Then
                                subject = subject.Substring(0, 150)
                            End If
                            .exWhy = subject
                            .exCode = params("abs_shortcode").ToString
                            ' An abs_validity of 0 stores -1 as exLen_time; any other value stores
                            ' abs_time.
                            If extensions.ToInt(params("abs_validity")) = 0 Then
                                .exLen_time = -1
                            Else
                                .exLen_time = extensions.ToInt(params("abs_time"))
                            End If
                            .exLen_days = extensions.ToInt(params("abs_length"))
                            .dayStart = CDate(params("abs_start_date"))
                            .Save(cn)
                        End With
                    End If
                End If
                If sync Then
                    ' Runs on a background task, so Save returns without waiting for the HTTP
                    ' call, and its errors never reach the caller.
                    Task.Run(Sub()
                                 SyncCloud()
                             End Sub)
                End If
            End If
        End Sub

        Public Sub SyncCloud()
            ' Sends only ada_id with the SyncAbsence command, through the configured proxy and in
            ' UTF-8.
            Dim req As New sa_request(ts_web_commands.SyncAbsence)
            req.params("ada_id") = ada_id
            req.go(APP.Services.SmartAccess.http_command, APP.ProxyConf.Proxy, Text.Encoding.UTF8)
        End Sub

    End Class

End Module
