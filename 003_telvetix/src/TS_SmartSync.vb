Imports System.ComponentModel
Imports CModule
Imports Devart.Data.MySql
Imports ToolKit

''' <summary>
''' Counts of one write of downloaded clock records.
''' </summary>
Public Class RecordResult
    Public newRecords As Integer = 0
    Public newUsers As Integer = 0
End Class

''' <summary>
''' The SmartSync service: unattended downloads of the clock records of the terminals. Its switch
''' and logger are kept in the INI section "007", the record count after which a terminal's memory
''' is cleared in ts_settings (Cod 4, Val2). One instance serves the whole application (Link).
''' </summary>
Public Class TS_SmartSync
    Public Const Cod As String = "007"

    Private Shared _Link As TS_SmartSync
    Private Shared ReadOnly LinkLock As New Object

    ''' <summary>
    ''' The application's SmartSync service.
    ''' </summary>
    Public Shared ReadOnly Property Link As TS_SmartSync
        Get
            SyncLock LinkLock
                If _Link Is Nothing Then _Link = New TS_SmartSync
                Return _Link
            End SyncLock
        End Get
    End Property

    Private Sub New()
    End Sub

    Public Enabled As Boolean = False
    ''' <summary>
    ''' A terminal's records are cleared once a download reaches this many.
    ''' </summary>
    Public ClearAfter As Integer = 1000
    ''' <summary>
    ''' Writes the service's work to the log.
    ''' </summary>
    Public Logger As Boolean = False

    Public Sub Load()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Load(cn)
        End Using
    End Sub

    Public Sub Load(cn As MySqlConnection)
        Enabled = extensions.ToBool(IniCommands.Read(Cod, "Enabled", False, ""))
        Logger = extensions.ToBool(IniCommands.Read(Cod, "Logger", False, ""))
        Dim x As Object = mysql.Scalar(cn, "SELECT Val2 FROM ts_settings WHERE Cod = 4")
        ' A missing row or value keeps the default threshold.
        If Not common.IsDBNullOrNothing(x) AndAlso extensions.ToInt(x) > 0 Then ClearAfter = extensions.ToInt(x)
    End Sub

    Public Sub Save()
        Using cn As MySqlConnection = mysql.NewCN(False)
            Save(cn)
        End Using
    End Sub

    Public Sub Save(cn As MySqlConnection)
        IniCommands.Write(Cod, "Enabled", Enabled.ToString, "")
        IniCommands.Write(Cod, "Logger", Logger.ToString, "")
        mysql.Execute(cn, "UPDATE ts_settings SET Val2 = @clear_after WHERE Cod = 4", ClearAfter)
    End Sub

    ''' <summary>
    ''' Writes the records downloaded from a terminal to ts_records and ts_records_shadow, leaving
    ''' out those downloaded before (same user and time in ts_records_shadow, even when deleted from
    ''' ts_records since) and those already in ts_records. A record of a user number not in ts_users
    ''' creates that user in department 1 when AutoCreateUsers is set. With no connection one is
    ''' opened; a worker, when given, receives the progress in percent.
    ''' </summary>
    Public Function ScriviRecord(Records As List(Of TS_Record), cn As MySqlConnection, AutoCreateUsers As Boolean, bgw As BackgroundWorker) As RecordResult
        If cn Is Nothing Then
            Using own_cn As MySqlConnection = mysql.NewCN(False)
                Return ScriviRecord(Records, own_cn, AutoCreateUsers, bgw)
            End Using
        End If

        Dim r As New RecordResult
        If Records Is Nothing OrElse Records.Count = 0 Then Return r

        Dim shadow As Dictionary(Of String, TS_Record) = Nothing
        GetShadowRecords(shadow, cn)
        Dim known_users As New HashSet(Of Integer)
        Dim done As Integer = 0
        For Each rec As TS_Record In Records
            If tsglobal.STOP_ALL Then Exit For
            done += 1
            Dim key As String = New ShadowKey(rec.idUser, rec.logTime).ToString
            If shadow.ContainsKey(key) Then Continue For

            If AutoCreateUsers AndAlso rec.idUser > 0 AndAlso Not known_users.Contains(rec.idUser) Then
                If Not CTS_User.CheckUserExists(rec.idUser, cn) Then
                    Dim u As New TS_User With {.idUser = rec.idUser, .idDept = 1, .enabled = True}
                    Dim save_result As telvetix.UserSaveResult
                    If u.Save(cn, save_result, False) Then
                        r.newUsers += 1
                        If Logger Then tsglobal.WriteLog(String.Format("SmartSync: user {0} created", rec.idUser), False)
                    End If
                End If
                known_users.Add(rec.idUser)
            End If

            If rec.SQLInsert(cn, True, True, True) Then
                r.newRecords += 1
                shadow(key) = rec
            End If

            If bgw IsNot Nothing AndAlso bgw.WorkerReportsProgress Then bgw.ReportProgress(CInt(done * 100 / Records.Count))
        Next

        If Logger Then tsglobal.WriteLog(String.Format("SmartSync: {0} records written of {1}, {2} users created", r.newRecords, Records.Count, r.newUsers), False)
        Return r
    End Function

End Class
