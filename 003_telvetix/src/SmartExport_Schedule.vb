' Holds one scheduled smart export as a row of ts_export_schedules: which template and subject to
' export, which period of data, and when it is due. The period properties turn export_period into
' a start and end around Today, and must_execute compares the current slot's due time with
' last_execution. Start loads the template's serialized object from ts_export_templates, fills in
' dates and subject, runs a SmartExport_Process synchronously in scheduled mode, then stamps
' exs_last_execute unless the run was interrupted. save, Load and Delete keep object and row in
' step through id, where 0 means not stored.
Imports Devart.Data.MySql
Imports System.Data
Imports ToolKit

Public Class SmartExport_Schedule
    Public id As Integer
    Public SE_id As Integer
    Public name As String
    Public Subject As IUserDept
    ''period
    Public export_period As periodo_da_esportare
    ''' <summary>
    ''' Weeks begin on Monday and months on day 1; the previous week and month step back 7 days or
    ''' one month from the current start, and an unknown value falls back to Today as the end
    ''' property does.
    ''' </summary>
    Public ReadOnly Property export_period_start As Date
        Get
            Select Case export_period
                Case periodo_da_esportare.giorno_corrente : Return Today
                Case periodo_da_esportare.giorno_precedente : Return Today.AddDays(-1)
                Case periodo_da_esportare.settimana_corrente : Return Today.StartOfWeek(DayOfWeek.Monday)
                Case periodo_da_esportare.settimana_scorsa : Return Today.StartOfWeek(DayOfWeek.Monday).AddDays(-7)
                Case periodo_da_esportare.mese_corrente : Return Today.StartOfMonth()
                Case periodo_da_esportare.mese_scorso : Return Today.StartOfMonth().AddMonths(-1)
                Case Else
                    Return Today
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Each end is the last whole second of the period starting at export_period_start. For months
    ''' the length comes from the start's own month, so mese_scorso uses the previous month's days:
    ''' in a 30-day month, day 1 at 23:59:59 plus 29 days gives day 30 at 23:59:59.
    ''' </summary>
    Public ReadOnly Property export_period_end As Date
        Get
            Select Case export_period
                Case periodo_da_esportare.giorno_corrente, periodo_da_esportare.giorno_precedente : Return export_period_start.AddHours(23).AddMinutes(59).AddSeconds(59)
                Case periodo_da_esportare.settimana_corrente, periodo_da_esportare.settimana_scorsa : Return export_period_start.AddDays(6).AddHours(23).AddMinutes(59).AddSeconds(59)
                Case periodo_da_esportare.mese_corrente, periodo_da_esportare.mese_scorso
                    Dim tempdate As Date = export_period_start.AddHours(23).AddMinutes(59).AddSeconds(59)
                    Return tempdate.AddDays(DateTime.DaysInMonth(tempdate.Year, tempdate.Month) - 1)
                Case Else
                    Return Today.AddHours(23).AddMinutes(59).AddSeconds(59)
            End Select
        End Get
    End Property
    ''when
    Public export_when As quando_esportare
    Public export_when_specific As Nullable(Of Date)
    Public export_when_specific_dow As DayOfWeek
    ''' <summary>
    ''' Each case finds the due time of the current hour, day, week or month; before it the result
    ''' is False, after it True only if the schedule never ran or last ran before that time. Hourly
    ''' at minute 15: at 10:05 False, at 10:20 with a last run at 10:16 False, with a last run at
    ''' 9:15 True.
    ''' </summary>
    Public ReadOnly Property must_execute As Boolean
        Get
            ''checks specific exec date
            Dim specific_given As Boolean = Not IsNothing(export_when_specific)
            Dim spec_date As Date
            If specific_given Then spec_date = export_when_specific.Value
            Select Case export_when
                Case quando_esportare.ogni_ora
                    ' Without a specific time the due time is the start of the current hour, so
                    ' the first check in each hour runs it.
                    Dim last_exec_target_dt As Date = Today.AddHours(Now.Hour)
                    If specific_given Then
                        last_exec_target_dt = last_exec_target_dt.AddMinutes(spec_date.Minute)
                        If Now.Minute < spec_date.Minute Then Return False
                    End If
                    Return IsNothing(last_execution) OrElse last_execution < last_exec_target_dt
                Case quando_esportare.ogni_giorno
                    ' Without a specific time the due time is midnight, so the first check each
                    ' day runs it.
                    Dim last_exec_target_dt As Date = Today
                    If specific_given Then
                        last_exec_target_dt = Today.AddHours(spec_date.Hour).AddMinutes(spec_date.Minute)
                        If Now < last_exec_target_dt Then Return False
                    End If
                    Return IsNothing(last_execution) OrElse last_execution < last_exec_target_dt
                Case quando_esportare.ogni_settimana
                    Dim last_exec_target_dt As Date = Today.StartOfWeek(DayOfWeek.Monday)
                    If specific_given Then
                        ' Sunday (0) is mapped to 7 so it falls at the end of a Monday-based week;
                        ' a Sunday target against Monday (1) gives a difference of 6, Sunday of
                        ' the current week. export_when_specific_dow is used only when a specific
                        ' time is set.
                        Dim spec_date_dow As Integer = If(export_when_specific_dow = 0, 7, export_when_specific_dow)
                        Dim last_exec_target_dow As Integer = If(last_exec_target_dt.DayOfWeek = 0, 7, last_exec_target_dt.DayOfWeek)
                        Dim dow_difference As Integer = spec_date_dow - last_exec_target_dow
                        last_exec_target_dt = last_exec_target_dt.AddDays(dow_difference).AddHours(spec_date.Hour).AddMinutes(spec_date.Minute)
                        If Now < last_exec_target_dt Then Return False
                    End If
                    Return IsNothing(last_execution) OrElse last_execution < last_exec_target_dt
                Case quando_esportare.ogni_mese
                    Dim last_exec_target_dt As Date = Today.StartOfMonth()
                    If specific_given Then
                        ' The day is clamped to the month length, so day 31 in a 30-day month
                        ' becomes day 30.
                        last_exec_target_dt = last_exec_target_dt.AddDays(Math.Min(spec_date.Day, DateTime.DaysInMonth(last_exec_target_dt.Year, last_exec_target_dt.Month)) - 1).AddHours(spec_date.Hour).AddMinutes(spec_date.Minute)
                        If Now < last_exec_target_dt Then Return False
                    End If
                    Return IsNothing(last_execution) OrElse last_execution < last_exec_target_dt
                Case quando_esportare.singola_esecuzione
                    ' A single run needs a date; it runs once that moment has passed and no run is
                    ' recorded at or after it.
                    If IsNothing(export_when_specific) Then Return False
                    If Now < export_when_specific.Value Then Return False
                    Return IsNothing(last_execution) OrElse last_execution < export_when_specific.Value
                Case Else : Return False
            End Select
        End Get
    End Property
    ''others
    Public last_execution As Nullable(Of Date)
    Public state As Boolean
    Private languageSection As Object

    ''' <summary>
    ''' Defaults describe an enabled weekly run, due from the start of Monday, exporting the
    ''' previous week for department 1.
    ''' </summary>
    Public Sub New()
        languageSection = "SmartExport"
        id = 0
        SE_id = 0
        name = GLS(languageSection, "SubNew")
        Subject = New TS_Department(1)
        export_when_specific_dow = DayOfWeek.Monday
        export_when = quando_esportare.ogni_settimana
        export_period = periodo_da_esportare.settimana_scorsa
        export_when_specific = Nothing
        state = True
    End Sub

    ''' <summary>
    ''' salva le impostazioni nel db
    ''' </summary>
    ''' <returns>valore booleano di avvenuto salvataggio</returns>
    Public Function save() As Boolean
        Using cn As MySqlConnection = mysql.NewCN()
            Return save(cn)
        End Using
    End Function

    ''' <summary>
    ''' id 0 inserts and keeps the new key, returning True only for a positive key; otherwise the
    ''' row with this id is updated. Values bind in placeholder order.
    ''' </summary>
    Public Function save(ByRef cn As MySqlConnection) As Boolean
        If id = 0 Then
            Dim qry As String = "INSERT INTO ts_export_schedules (
                                exs_name, exs_template_id, exs_subj_id, exs_subj_type, exs_period, exs_execute, exs_execute_dow, exs_execute_dt, exs_state
                              ) VALUES (
                                @name, @schema, @subj_id, @subj_type, @period, @when, @when_dow, @when_dt, @state
                              );"
            id = mysql.Execute_ReturnInsert(qry, cn, name, SE_id, Subject.id, Subject.type, export_period, export_when, export_when_specific_dow, export_when_specific, state.ToInt)
            Return (id > 0)
        Else
            Return mysql.Execute("UPDATE ts_export_schedules SET 
                                exs_name = @name,
                                exs_template_id = @schema,
                                exs_subj_id = @subj_id,
                                exs_subj_type = @subj_type,
                                exs_period = @period,
                                exs_execute = @when,
                                exs_execute_dow = @when_dow,
                                exs_execute_dt = @when_dt,
                                exs_state = @state
                              WHERE exs_id = @id;",
                                                 cn, name, SE_id, Subject.id, Subject.type, export_period, export_when, export_when_specific_dow, export_when_specific, state.ToInt, id)
        End If
    End Function

    ''' <summary>
    ''' Carica lo schedule da una DataRow di una riga della tabella ts_export_schedules
    ''' </summary>
    Public Sub Load(schedule As DataRow)
        With schedule
            id = CType(.Item("exs_id"), Integer)
            state = (CType(.Item("exs_state"), Integer) = 1)
            name = .Item("exs_name").ToString()
            SE_id = CType(.Item("exs_template_id"), Integer)
            ' Any subject type other than department is loaded as a user.
            Subject = If(CType(.Item("exs_subj_type"), Integer) <> UserDeptType.Department, New TS_User(CType(.Item("exs_subj_id"), Integer)), New TS_Department(CType(.Item("exs_subj_id"), Integer)))
            export_period = CInt(.Item("exs_period"))
            export_when = CInt(.Item("exs_execute"))
            export_when_specific_dow = CType(.Item("exs_execute_dow"), Integer)
            ' Database nulls become Nothing, which must_execute treats as no specific time and no
            ' previous run.
            If common.IsDBNullOrNothing(.Item("exs_execute_dt")) Then export_when_specific = Nothing Else export_when_specific = CDate(.Item("exs_execute_dt"))
            If common.IsDBNullOrNothing(.Item("exs_last_execute")) Then last_execution = Nothing Else last_execution = CDate(.Item("exs_last_execute"))
        End With
    End Sub

    ''' <summary>
    ''' carica lo schedule in questione da db
    ''' </summary>
    Public Sub Load(sched_id As Integer)
        Using cn As MySqlConnection = mysql.NewCN
            Load(cn, sched_id)
        End Using
    End Sub

    ''' <summary>
    ''' carica lo schedule in questione da db
    ''' </summary>
    Public Sub Load(ByRef cn As MySqlConnection, sched_id As Integer)
        ' When no row matches, the object keeps its current values.
        Dim DT As DataTable = mysql.FillDT("SELECT * FROM ts_export_schedules WHERE exs_id = @id LIMIT 1", cn, sched_id)
        If DT.Rows.Count > 0 Then
            Load(DT.Rows(0))
        End If
        DT.Dispose()
    End Sub

    ''' <summary>
    ''' elimina lo schedulingo in db
    ''' </summary>
    Public Sub Delete()
        Using cn As MySqlConnection = mysql.NewCN()
            Delete(cn)
        End Using
    End Sub

    ''' <summary>
    ''' elimina lo schedule in db
    ''' </summary>
    Public Sub Delete(ByRef cn As MySqlConnection)
        ' id returns to 0 only after a successful delete, so a later save inserts a new row.
        If id > 0 AndAlso mysql.Execute("DELETE FROM ts_export_schedules WHERE exs_id = @id", cn, id) Then
            id = 0
        End If
    End Sub

    ''' <summary>
    ''' lancia l'esecuzione
    ''' </summary>
    Public Sub Start()
        Using cn As MySqlConnection = mysql.NewCN()
            Start(cn)
        End Using
    End Sub

    Public Sub Start(ByRef cn As MySqlConnection)
        ' A schedule not yet saved is skipped.
        If id = 0 Then Exit Sub
        Dim SE_mngr_res As Object = mysql.Scalar("SELECT tp_object FROM ts_export_templates WHERE tp_id = @id", cn, SE_id)
        ' A missing template row or a template that does not deserialize ends the call with no log
        ' entry and no stamp.
        If SE_mngr_res IsNot Nothing Then
            Dim SE As SmartExportManager = SmartExportManager.DeSerializeTemplate(SE_mngr_res.ToString)
            If Not IsNothing(SE) Then
                SmartExportMethods.RegenerateSmartExport(SE)
                ''updates stuff
                SE.DateStart = export_period_start
                SE.DateEnd = export_period_end
                SE.Subject = Subject
                ' Clears any ThInterrupt value carried in the stored template before the run.
                SE.ThInterrupt = False
                Dim ExpProc As New SmartExport_Process(SE, SmartExport_Process.SE_mode.scheduled)
                ' Runs without a dialog and synchronously on the same connection, so result is
                ' read straight after start returns.
                ExpProc.start(cn, False)
                ' Interrupted runs leave exs_last_execute unchanged, so the schedule stays due;
                ' failed, successful and undefined results stamp it.
                If ExpProc.result <> FinishState.interrupted Then Update(cn)
            End If
        End If
    End Sub

    Private Sub Update(ByRef cn As MySqlConnection)
        If id = 0 Then Exit Sub
        mysql.Execute("UPDATE ts_export_schedules SET exs_last_execute = NOW() WHERE exs_id = @id", cn, id)
    End Sub

    ''' <summary>
    ''' Load turns the exs_period number into this enum, so the values must stay as they are.
    ''' </summary>
    Public Enum periodo_da_esportare As Integer
        giorno_corrente = 0
        giorno_precedente = 1
        settimana_corrente = 2
        settimana_scorsa = 3
        mese_corrente = 4
        mese_scorso = 5
    End Enum

    ''' <summary>
    ''' Load maps exs_execute numbers onto these members the same way.
    ''' </summary>
    Public Enum quando_esportare As Integer
        singola_esecuzione = 0
        ogni_ora = 1
        ogni_giorno = 2
        ogni_settimana = 3
        ogni_mese = 4
    End Enum

End Class
