' Records each smart export run in ts_export_logs and, when a dialog is given, keeps that dialog
' in step with the run. The constructor binds the dialog first and then wires events, so the
' dialog handlers exist only for a bound process. start inserts the log row once per instance,
' attaches the finish handler and runs the manager either on a thread or inline. When the manager
' raises ExportFinished, the handler stores the exit state in result and SaveLog updates the same
' row with the end time and that state.
Imports Devart.Data.MySql
Imports System.Text
Imports ToolKit

''' <summary>
''' Rappresenta il processo di SmartExport e offre utility per la compilazione del log
''' </summary>
Public Class SmartExport_Process
    ''' <summary>
    ''' Key of this process's row in ts_export_logs; 0 means no row yet, and start inserts one only
    ''' in that case, so a rerun of the same instance reuses and overwrites its row.
    ''' </summary>
    Public id As Integer
    Public SE As SmartExportManager
    Public binded As Boolean = False
    Public binded_dlg As frmSmartExport_Dialog = Nothing
    Public mode As SE_mode
    ''' <summary>
    ''' Exit state of the last run; start resets it to undefined and the finish handler sets it, and
    ''' SaveLog writes nothing while it is still undefined.
    ''' </summary>
    Public result As FinishState = FinishState.undefined
    Private languageSection As Object
    ''' <summary>
    ''' Kept in a field because RemoveHandler only detaches a delegate equal to the one attached; a
    ''' new lambda would never match, and the handler would stay on the manager.
    ''' </summary>
    Private FinishedHandler As SmartExportManager.ExportFinishedEventHandler

    ''' <summary>
    ''' BindForm must run before Init_Events, which wires the dialog events only when binded_dlg is
    ''' already set.
    ''' </summary>
    Public Sub New(_SE As SmartExportManager, _mode As SE_mode, Optional ByRef dlg As frmSmartExport_Dialog = Nothing)
        languageSection = "SmartExport"
        id = 0
        SE = _SE
        mode = _mode
        BindForm(dlg)
        Init_Events()
    End Sub

    Private Sub BindForm(ByRef dlg As frmSmartExport_Dialog)
        If dlg IsNot Nothing Then
            binded = True
            binded_dlg = dlg
        End If
    End Sub

    Private Sub Init_Events()
        ' Records the exit state, then writes the final log fields. SaveLog opens its own
        ' connection, because with async the caller's connection is disposed once start returns.
        ' The handler takes itself off when the run ends, so a later process on the same manager
        ' does not write this process's log row; start attaches it again for each run.
        FinishedHandler = Sub(sender, e)
                              RemoveHandler SE.ExportFinished, FinishedHandler
                              result = e.ExitState
                              SaveLog()
                          End Sub
        AddHandler SE.ExportFinished, FinishedHandler
        If binded_dlg IsNot Nothing Then

            ''per evitare troppi eventi
            ' this event handler wraps you to the GUI thread
            Dim lastupdate As Date = DateTime.UtcNow
            ' lastupdate is captured by the lambda and shared by all calls, so a label update no
            ' more than 350 ms after the last shown one is dropped; counting from the wiring time,
            ' events at 100, 400, 500 and 800 ms show only the ones at 400 and 800.
            binded_dlg.Ev_CounterChanged = Sub(s, ev)
                                               Try
                                                   binded_dlg.Invoke(Sub()
                                                                         If (DateTime.UtcNow - lastupdate).TotalMilliseconds > 350 Then
                                                                             binded_dlg.Lb_CounterTest.Text = GPS(languageSection, "initEvents_elaboration", ev.Counter)
                                                                             lastupdate = DateTime.UtcNow
                                                                         End If
                                                                     End Sub)
                                               Catch ex As Exception
                                                   Console.WriteLine(String.Format("[Ex]Ev_CounterChanged event: {0}", ex.Message))
                                               End Try
                                           End Sub


            ' wraps a possible cross-thread access to this event
            binded_dlg.Ev_ExportFinished = Sub(s, ev)
                                               If binded Then
                                                   Try
                                                       binded_dlg.Invoke(Sub()
                                                                             binded_dlg.Lb_CounterTest.Text = GPS(languageSection, "initEvents_elaboration", ev.Counter)
                                                                             binded_dlg.Bu_Stop.Enabled = False
                                                                             binded_dlg.Bu_Exit.Enabled = True
                                                                             ' Both this handler and Ev_SendInterrupt dispose the
                                                                             ' timer; clearing the field lets whichever runs
                                                                             ' second skip it.
                                                                             If Not IsNothing(binded_dlg.TimerUpdate) Then binded_dlg.TimerUpdate.Dispose() : binded_dlg.TimerUpdate = Nothing
                                                                             binded_dlg.Sp.Stop()
                                                                             ' Maps the exit state to icon and text; undefined
                                                                             ' and any other value fall to the anomaly case.
                                                                             Select Case ev.ExitState
                                                                                 Case FinishState.success
                                                                                     binded_dlg.la_status.Image = My.Resources.circle_green_32x32
                                                                                     binded_dlg.la_exitstate.Text = GLS(languageSection, "initEvents_completed")
                                                                                 Case FinishState.interrupted
                                                                                     binded_dlg.la_status.Image = My.Resources.circle_gray_32x32
                                                                                     binded_dlg.la_exitstate.Text = GLS(languageSection, "initEvents_stopped")
                                                                                 Case FinishState.Failed
                                                                                     binded_dlg.la_status.Image = My.Resources.circle_red_32x32
                                                                                     binded_dlg.la_exitstate.Text = GLS(languageSection, "initEvents_failed")
                                                                                 Case Else '' anomaly
                                                                                     binded_dlg.la_status.Image = My.Resources.circle_gray_32x32
                                                                                     binded_dlg.la_exitstate.Text = GLS(languageSection, "initEvents_anomaly")
                                                                             End Select
                                                                         End Sub)
                                                   Catch ex As Exception
                                                       Console.WriteLine(String.Format("[Ex]Ev_ExportFinished event: {0}", ex.Message))
                                                   End Try
                                               End If
                                           End Sub
            binded_dlg.Ev_SendInterrupt = Sub(s, Ev)
                                              ' Only raises the manager's ThInterrupt flag and
                                              ' switches the buttons; it does not wait for the run
                                              ' or set result itself.
                                              SE.ThInterrupt = True
                                              binded_dlg.Bu_Stop.Enabled = False
                                              binded_dlg.Bu_Exit.Enabled = True
                                              If Not IsNothing(binded_dlg.TimerUpdate) Then binded_dlg.TimerUpdate.Dispose() : binded_dlg.TimerUpdate = Nothing
                                          End Sub

        End If
    End Sub

    ''' <summary>
    ''' avvia il processo di SmartExport
    ''' </summary>
    Public Sub start(Optional async As Boolean = True)
        ' The connection serves the log insert and is disposed as soon as the inner start returns.
        Using cn As MySqlConnection = mysql.NewCN
            start(cn, async)
        End Using
    End Sub

    Public Sub start(ByRef cn As MySqlConnection, Optional async As Boolean = True)
        ' Fails before any log row is written when no manager is set.
        If SE Is Nothing Then Throw New Exception(GLS(languageSection, "StartEx"))

        '' Log part 1: initializing log
        Dim SubjectType As String = If(SE.Subject.type = UserDeptType.department, "[Department]", "[User]")
        Dim Subject As String = SubjectType & String.Format("{0}[{1}]", SE.Subject.FullName, SE.Subject.id.ToString)
        result = FinishState.undefined

        If id = 0 Then
            ' Values follow the order of the placeholders; operator and template are logged as
            ' name[id], and the file and process modes as their enum names.
            id = mysql.Execute_ReturnInsert("INSERT INTO ts_export_logs (exl_operator, exl_machine_name, exl_subject, exl_template_name, exl_period_start, exl_period_end, exl_filename, exl_file_mode, exl_process_mode)
              VALUES (@op_id, @pcname, @subject, @template, @start, @end, @filename, @file_mode, @proc_mode)", cn, _
          String.Format("{0}[{1}]", APP.Profile.name, APP.Profile.id), My.Computer.Name, Subject, String.Format("{0}[{1}]", SE.SchemaName, SE.id_db.ToString), SE.DateStart, SE.DateEnd, SE.ExportFileSettings.WriteFullName(Me.SE), SE.ExportFileSettings.FileAction.ToString(), mode.ToString)
        End If
        ' A zero id after the insert stops here, so no export starts without a log row to finish.
        If id = 0 Then Throw New Exception(GLS(languageSection, "StartEx2"))

        ' The constructor already attached the handler and a finished run detaches it; removing
        ' before adding keeps exactly one subscription whether or not an earlier run has ended.
        RemoveHandler SE.ExportFinished, FinishedHandler
        AddHandler SE.ExportFinished, FinishedHandler
        ' SmartExport_Schedule passes False and reads result right after this call returns.
        If async Then
            SE.StartOnThread()
        Else
            SE.StartExport()
        End If
    End Sub

    Private Function SaveLog() As Boolean
        Using cn As MySqlConnection = mysql.NewCN()
            Return SaveLog(cn)
        End Using
    End Function

    Private Function SaveLog(ByRef cn As MySqlConnection) As Boolean
        ' Returns False without touching the database when there is no row or no exit state
        ' recorded.
        If id = 0 OrElse result = FinishState.undefined Then Return False
        ' log part 4: final
        Dim qry As New StringBuilder
        qry.Append("UPDATE ts_export_logs SET ")
        ' The end time comes from the database server clock, not this machine.
        qry.Append("exl_process_end = NOW(), ")
        qry.Append("exl_process_state = @result")
        qry.Append(" WHERE exl_id = @id")
        ' The state is stored as the enum name, such as success or interrupted; the values bind in
        ' order to @result and @id.
        Return mysql.Execute(qry.ToString, cn, result.ToString, id)
    End Function

    ''' <summary>
    ''' Logged through ToString into exl_process_mode, so renaming a member changes the stored text.
    ''' </summary>
    Public Enum SE_mode As Integer
        manual = 0
        scheduled = 1
    End Enum
End Class
