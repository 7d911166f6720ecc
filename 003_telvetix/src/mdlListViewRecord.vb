' Fills a WinForms ListView with the time records of a user or department selector over a period,
' one row per record, with icons and colours showing direction, validity and items needing
' attention. Populate_ListViewRecords builds a department tree, indexes its departments and users
' in dictionaries, and gets corrected records grouped by user from a calculation engine. It then
' loads device names and turns each record into a ListView_Record, adding them in one batch before
' ResizeColumns fits the columns. RecordViewOptions holds filter flags read from the INI file.
' EStep reports each FillingPhase so a listener can show progress.
Imports System.Drawing
Imports System.Windows.Forms
Imports CModule
Imports ToolKit
Imports Devart.Data.MySql

Public Module mdlListViewRecord

    Public Class RecordViewOptions

        ''' <summary>
        ''' Four flags are read from the "UserDept" INI section, overriding their initialisers, with
        ''' the given text as default; ShowCorrections and MaintainPosition keep their initialisers.
        ''' A stored value that is not boolean text makes Boolean.Parse throw.
        ''' </summary>
        Sub New(Optional load_current_values As Boolean = False)

            ShowDoorOpen = Boolean.Parse(IniCommands.Read("UserDept", "ApriPorta", "True", "").ToString)
            ShowInvalid = Boolean.Parse(IniCommands.Read("UserDept", "Valid", "False", "").ToString)
            ShowOnlyManual = Boolean.Parse(IniCommands.Read("UserDept", "ShowOnlyManual", "False", "").ToString)
            ShowOnlyEdited = Boolean.Parse(IniCommands.Read("UserDept", "ShowOnlyEdited", "False", "").ToString)

        End Sub

        Public Property ShowInvalid As Boolean = False
        Public Property ShowCorrections As Boolean = True
        Public Property ShowDoorOpen As Boolean = True
        Public Property MaintainPosition As Boolean = False
        Public Property ShowOnlyManual As Boolean = False
        Public Property ShowOnlyEdited As Boolean = False
    End Class

    ''' <summary>
    ''' Phases in the order EStep reports them; GettingUsers and ElaboratingData are raised once per
    ''' group or record, so a listener can advance a progress bar sized by the preceding count.
    ''' </summary>
    Public Enum FillingPhase
        GettingRecords
        GettingUsers
        StartElaborating
        ElaboratingData
        Finalizing
    End Enum

    ''' <summary>
    ''' args(0) is always a FillingPhase; for GettingRecords and StartElaborating args(1) is the
    ''' number of steps that follow.
    ''' </summary>
    Public Event EStep(args() As Object)

    ''' <summary>
    ''' *** Popola il ListView con le presenze dei dipendenti... ***
    ''' </summary>
    Public Function Populate_ListViewRecords(ByRef report_code As String,
                                             ByVal ISel As IUserDept,
                                             ByVal PeriodStart As Date,
                                             ByVal PeriodEnd As Date,
                                             ByRef Lv As ListView,
                                             Optional ByVal Options As RecordViewOptions = Nothing) As Boolean

        ' Without explicit options the filters come from the INI file via the constructor.
        If Options Is Nothing Then Options = New RecordViewOptions(True)

        ' Snapshot used to cancel: report_code is ByRef, so if the caller's variable changes while
        ' the loops run, the fill stops and returns False.
        Dim report_code_loc As String = report_code

        ' The Using block disposes the connection on every exit, including the early Return False
        ' paths and the Catch.
        Using cn As MySqlConnection = mysql.NewCN(True)
            cn.ConnectionTimeout = 30

            ' O1 is the background for records needing attention, A3 the background for records
            ' not valid for service, and A4/A5 alternate as the day-name text colour.
            Dim O1 As Color = Color.FromArgb(234, 184, 31) 'Color.Orange
            Dim O0 As Color = Color.FromArgb(10, 0, 162, 232)
            Dim A1 As Color = Color.Pink
            Dim A0 As Color = Color.Teal
            Dim A3 As Color = Color.FromArgb(217, 200, 255) 'Color.Plum
            Dim A4 As Color = Color.Indigo
            Dim A5 As Color = Color.Navy

            Try

                '* Popola il DepartmentTree interno
                Dim DT As New DepartmentTree(cn)
                Dim opts As New DTreeUserOptions(True)
                opts.ShowInactive = True
                ' Nodes of this tree become Depts_, which later must contain the department of
                ' every user shown, or the lookup at Depts_(UR.idDept) throws.
                DT.FillTree(ISel, FillDirection.Upwards, opts)

                '* Restituisce tutti gli Utenti e i Dipartimenti relativi al selettore
                ISel.IsMinimal = False
                Dim Users As New Dictionary(Of Integer, TS_User)
                Dim Depts_ As New Dictionary(Of Integer, TS_Department)
                ' A duplicate IdDept would make Add throw, ending the fill through the Catch.
                For Each D As TS_Department In DT.ListAllNodes
                    Depts_.Add(D.IdDept, D)
                Next

                '* Definisce eventuali Opzioni
                Dim DirFlags As RecordDirections = If(Options.ShowDoorOpen, RecordDirections.All, RecordDirections.CheckIn Or RecordDirections.CheckOut)
                Dim RInfo As RecordExtraInformation = RecordExtraInformation.ManualInsertReason Or RecordExtraInformation.Changelog Or RecordExtraInformation.Positioning
                ' Validity data is requested only when invalid records are to be shown.
                If Options.ShowInvalid Then RInfo = RInfo Or RecordExtraInformation.Validity

                Dim CalcEngine = APP.CreateCalculationEngine(False, Nothing, False)
                CalcEngine.CalendarsEnabled = False

                ' For a single-user selector all users of the upward tree are collected; otherwise
                ' only those under the selector.
                If ISel.type = UserDeptType.User Then
                    DT.GetUsers(False).ForEach(Sub(User) Users.Add(User.idUser, User))
                Else
                    DT.GetUsers(ISel, False).ForEach(Sub(User) Users.Add(User.idUser, User))
                End If

                '* Ottiene i TimeRecords
                Dim itemTrecords_col As Dictionary(Of Integer, List(Of TS_Record)) = CalcEngine.GetCorrectedRecordsDividedByUser(DT, ISel, PeriodStart, PeriodEnd, DirFlags, RInfo)
                Dim AllTrecords As New List(Of TS_Record)

                RaiseEvent EStep(New Object() {FillingPhase.GettingRecords, itemTrecords_col.Count})
                For Each rx In itemTrecords_col
                    ' Cancellation is checked once per user group, before any row is built.
                    If tsglobal.STOP_ALL OrElse report_code <> report_code_loc Then Return False

                    '* Ottengo solo le Presenze degli utenti
                    If ISel.type <> UserDeptType.User OrElse Users.ContainsKey(rx.Key) Then
                        AllTrecords.AddRange(rx.Value)
                        RaiseEvent EStep(New Object() {FillingPhase.GettingUsers})
                    End If

                Next

                '* Carica tutta la Lista dei Dispositivi... [TS_Device]
                Dim itemTDbDevices As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                ' Device number to name map, passed to WriteDeviceName for each row.
                Dim dtDevices As DataTable = mysql.FillDT("SELECT DevNum,DevName FROM ts_devices")
                For Each row As DataRow In dtDevices.Rows
                    itemTDbDevices.Add(row.Field(Of Integer)("DevNum"), row.Field(Of String)("DevName"))
                Next

                '*** Carica i nominativi... da mdlTimeSel.vb, ISel()
                Lv.Items.Clear()
                ' prev_day starts at Date.MinValue, so the first record normally toggles
                ' last_color from A4 to A5.
                Dim prev_day As New Date
                Dim prev_uid As Integer = 0
                Dim last_color As Color = A4
                ' Rows are gathered here and added at once; since Lv was cleared just before, a
                ' cancelled or failed fill leaves the list empty.
                Dim ListViewItems As New List(Of ListView_Record)

                RaiseEvent EStep(New Object() {FillingPhase.StartElaborating, AllTrecords.Count})
                For Each rh In AllTrecords
                    If tsglobal.STOP_ALL OrElse report_code <> report_code_loc Then Return False

                    RaiseEvent EStep(New Object() {FillingPhase.ElaboratingData})

                    ' Shift and work-code records are dropped, as are records whose Day lies
                    ' outside PeriodStart..PeriodEnd (both ends included).
                    If rh.RecordState = RecordSource.ShiftRecord Or rh.RecordState = RecordSource.WorkCodeRecord Or (rh.Day < PeriodStart Or rh.Day > PeriodEnd) Then Continue For
                    If Not rh.IsModified AndAlso Options.ShowOnlyEdited Then Continue For
                    ' With ShowOnlyManual only Manual records pass.
                    If rh.logMode <> TS_RecordMode.Manual AndAlso Options.ShowOnlyManual Then Continue For

                    '* Aggiunge un nuovo Item...
                    Dim lv1 As New ListView_Record
                    If Not rh.Valid Then lv1.ForeColor = Color.Gray
                    lv1.geoloc = rh.GeoInfo
                    ' Must stay False so subitems can carry their own colours; the loop at the end
                    ' of the iteration relies on it.
                    lv1.UseItemStyleForSubItems = False
                    lv1.Text = ""
                    lv1.Name = rh.idLog
                    lv1.Tag = rh  ' salva una copia del Timerecord all'interno del ListViewItem... [Please Note: non sarà MAI il
                    'oRecord: daremo priorità a TABELLA <ts_log> piuttosto che agli elementi del ListView !!!]
                    Dim UR = Users(rh.idUser)
                    Dim D_ = Depts_(UR.idDept)
                    lv1.SubItems.Add(UR.GetFullName)
                    lv1.SubItems.Add(D_.FullName)

                    Dim current_uid As Integer = UR.idUser
                    Dim ActualDay As Date = rh.logTime
                    ' The day colour flips whenever the date or the user changes, e.g. records
                    ' Mon/user 1, Mon/user 1, Tue/user 1 give A5, A5, A4.
                    If ActualDay.Date <> prev_day.Date Or Not current_uid = prev_uid Then
                        If last_color = A4 Then
                            last_color = A5
                        Else
                            last_color = A4
                        End If
                    End If

                    ' Named "DaySubItem" so the final styling loop keeps its alternating colour;
                    ' Tag keeps the DayOfWeek value.
                    Dim WDay As New ListViewItem.ListViewSubItem
                    WDay.Name = "DaySubItem"
                    WDay.Tag = ActualDay.DayOfWeek
                    WDay.ForeColor = last_color
                    WDay.BackColor = lv1.BackColor
                    WDay.Text = APP.WriteDayShort(ActualDay.DayOfWeek, AppMultilanguage.MultilanguageLangs.undefined)
                    lv1.SubItems.Add(WDay)
                    lv1.SubItems.Add(Format(ActualDay, "dd/MM/yyyy"))
                    lv1.SubItems.Add(Format(ActualDay, "HH:mm:ss"))

                    Dim sAction As String = ""
                    sAction = rh.WriteAction

                    ' Image indexes 0, 1, 2 mark valid check-in, check-out and other directions;
                    ' 5, 6, 7 are their invalid counterparts.
                    Select Case rh.logAction
                        Case ts_directions.CheckIn
                            If rh.Valid Then
                                lv1.ImageIndex = 0
                            Else
                                lv1.ImageIndex = 5
                            End If
                        Case ts_directions.CheckOut
                            If rh.Valid Then
                                lv1.ImageIndex = 1
                            Else
                                lv1.ImageIndex = 6
                            End If
                        Case Else
                            If rh.Valid Then
                                lv1.ImageIndex = 2
                            Else
                                lv1.ImageIndex = 7
                            End If
                    End Select
                    lv1.SubItems.Add(sAction)
                    lv1.SubItems.Add(rh.WriteDeviceName(itemTDbDevices, cn))
                    ' Uses the display name for the record mode when one is registered, otherwise
                    ' the enum name.
                    lv1.SubItems.Add(If(CModule.Devices.devices_shared.TS_RecordMode_name.ContainsKey(rh.logMode),
                                        CModule.Devices.devices_shared.TS_RecordMode_name(rh.logMode), rh.logMode.ToString))

                    Dim sWorkCode As String = ""
                    ' Number "0" means no work code; a code found in the database shows its title,
                    ' otherwise its raw number.
                    If rh.WorkCode.Number <> "0" Then
                        If rh.WorkCode.ExistsInDB Then
                            sWorkCode = rh.WorkCode.OutputTitle
                        Else
                            sWorkCode = rh.WorkCode.Number
                        End If
                    End If
                    lv1.SubItems.Add(sWorkCode)

                    Dim sExtraInfo As String = ""

                    ' Builds e.g. "Modificata; note text", with line breaks in the note turned
                    ' into spaces.
                    If rh.IsModified Then sExtraInfo &= GFG("Modificata")
                    If Not (rh.ExtraInfo Is Nothing) AndAlso rh.ExtraInfo.LogNote.Length > 0 Then
                        If sExtraInfo.Length > 0 Then sExtraInfo &= "; "
                        sExtraInfo &= rh.ExtraInfo.LogNote.Replace(NL, " ")
                    End If

                    lv1.SubItems.Add(sExtraInfo.Trim)
                    ListViewItems.Add(lv1)

                    'Salva i contatori...
                    prev_day = ActualDay
                    prev_uid = current_uid

                    ' Only valid records get attention colouring; invalid ones stay grey.
                    If rh.Valid Then
                        If rh.WorkCode.ValidForService Then
                            '*** Colora i possibili errori nella validazione delle Timbrature... ***
                            If rh.Corrections.CalculationState = RecordCalculationState.Pending Or rh.Corrections.CalculationState = RecordCalculationState.CalculationLocked Or rh.Corrections.HasCorrection Then
                                Dim window_past As Date = Now.AddMinutes(-APP.TimeSettings.MaxTimeBetweenRecords)
                                Dim window_fut As Date = Now.Date.AddDays(1).AddSeconds(-1)
                                ' The user's latest valid record, if it is a check-in whose time
                                ' lies between Now minus MaxTimeBetweenRecords minutes
                                ' and 23:59:59 today, is left uncoloured. With 600 minutes the
                                ' window opens 10 hours ago.
                                If Not (rh.logAction = ts_directions.CheckIn AndAlso rh.logTime.Between(window_past, window_fut) AndAlso rh Is itemTrecords_col(rh.idUser).Last(Function(m) m.Valid)) Then
                                    lv1.BackColor = O1
                                End If
                            End If
                        Else
                            '* Presenza non valida per il servizio
                            lv1.ForeColor = Color.DimGray
                            ' Records whose work code is not valid for service show dim gray text
                            ' on lilac.
                            lv1.BackColor = A3
                        End If
                    End If

                    ' Copies the item's final colours onto every subitem, since they are not
                    ' inherited; the day subitem keeps its own text colour.
                    If Not lv1.UseItemStyleForSubItems Then
                        For Each si As ListViewItem.ListViewSubItem In lv1.SubItems
                            si.Font = New Font(lv1.Font, FontStyle.Regular)
                            If si.Name <> "DaySubItem" Then si.ForeColor = lv1.ForeColor
                            si.BackColor = lv1.BackColor
                        Next
                    End If

                Next

                If Not IsNothing(ListViewItems) Then
                    ' One AddRange instead of per-item adds keeps the ListView from redrawing per
                    ' row.
                    Lv.Items.AddRange(ListViewItems.ToArray)
                    ListViewItems = Nothing 'e lascia dispose!
                End If

                RaiseEvent EStep(New Object() {FillingPhase.Finalizing})

                'Riempie automaticamente le colonne orizzontalmente...
                ResizeColumns(Lv)

                Lv.EndUpdate()
                Return True

            Catch ex As Exception
                ' Any exception is logged, optionally shown in debug mode, and turned into False;
                ' no rows are added because the AddRange comes after the loop.
                WriteLog("Ex[popola_lPresenze]:" & ex.Message, False)
                If APP.Debug_talk = True Then
                    MessageBox.Show("[Debug] prepara_pOre:" & NL & ex.Message, "Oops!",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return False
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Fits each column to the wider of its header and its content, then widens the last column
    ''' to fill what is left of the list's width.
    ''' </summary>
    Private Sub ResizeColumns(ByVal Lv As ListView)
        ' With no columns there is nothing to size and Columns(Count - 1) would fail.
        If Lv.Columns.Count = 0 Then Return
        Dim used As Integer = 0
        For Each col As ColumnHeader In Lv.Columns
            ' The header width is measured first so content sizing can never shrink a column below
            ' its header.
            col.AutoResize(ColumnHeaderAutoResizeStyle.HeaderSize)
            Dim header_width As Integer = col.Width
            If Lv.Items.Count > 0 Then
                col.AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
                ' Example: header 80 px and content 50 px leave the column at 80 px.
                If col.Width < header_width Then col.Width = header_width
            End If
            used += col.Width
        Next
        Dim last As ColumnHeader = Lv.Columns(Lv.Columns.Count - 1)
        ' Example: client width 800 px and columns totalling 650 px widen the last column by 150
        ' px; a negative remainder leaves widths unchanged.
        Dim free As Integer = Lv.ClientSize.Width - used
        If free > 0 Then last.Width += free
    End Sub

End Module
