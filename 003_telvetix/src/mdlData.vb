' Groups several helpers: a mapping from ClientBase values to image numbers, a small pool that
' runs device delegates and feeds queued work to finished slots from a background watchdog thread,
' and the schedule-exception types that load rows from Ts_Schedules_ex and ts_schedules_ex_cloud,
' save and delete them, expand them into per-day entries and compute absence amounts from a
' timeline. A WinForms helper at the end lines up registered controls vertically or horizontally
' from a start point. The schedule types read and write MySQL through ToolKit.mysql, either on a
' connection they open themselves or on one the caller passes in.
Imports System.Collections.Concurrent
Imports System.Web
Imports System.Drawing
Imports System.Windows.Forms
Imports CMITech.Client
Imports CModule
Imports CModule.Devices
Imports ToolKit
Imports System.Threading
Imports Devart.Data.MySql

Public Module mdlData



    ''' <summary>
    ''' The four ClientBase Far/Near Off/On values map to 3, 4, 5 and 6 in that order; any other
    ''' value returns -1, so callers must handle -1 before using the result.
    ''' </summary>
    Public Function CMIConvertCLientEnumToImageEnum(ClientEnum As Integer) As Integer


        If ClientEnum = ClientBase.FarOff Then Return 3
        If ClientEnum = ClientBase.FarOn Then Return 4
        If ClientEnum = ClientBase.NearOff Then Return 5
        If ClientEnum = ClientBase.NearOn Then Return 6

        Return -1

    End Function

    ''' <summary>
    ''' NewJob starts work at once until Jobs holds MaxJobs tasks and queues the rest; the watchdog
    ''' thread then puts each queued item into the slot of a task that has finished. Slots are never
    ''' removed except by Close, so after MaxJobs calls Jobs.Count stays at MaxJobs and slots are
    ''' reused.
    ''' </summary>
    Public Class ThreadPoolForDevices
        Public Queue As New ConcurrentQueue(Of Queueitem)
        Public Jobs As New List(Of Tasks.Task)
        ''' <summary>
        ''' Read by NewJob on each call; lowering it later does not drop existing slots, it only
        ''' stops new ones being added.
        ''' </summary>
        Public MaxJobs As Integer = 5

        Public WatchDog As Thread
        ''' <summary>
        ''' Checked once per watchdog pass, after the slot scan, so the thread ends within one pass
        ''' and one pause after Close sets it.
        ''' </summary>
        Public WatchDogStop As Boolean = False

        ''' <summary>
        ''' Set by Clear and reset by the watchdog once Queue is drained; running tasks are not
        ''' affected, only items still waiting.
        ''' </summary>
        Private ClearQueue As Boolean = False
        ''' <summary>
        ''' Keeps the delegate together with its two arguments so a deferred job runs with the same
        ''' device and node that NewJob received.
        ''' </summary>
        Public Class Queueitem
            Public DeviceTask As DeviceTaskTV
            Public Oggetto As TreeNode
            Public Device As IA_Device

            Public Sub New(DeviceTask_ As DeviceTaskTV, Oggetto_ As TreeNode, Device_ As IA_Device)
                DeviceTask = DeviceTask_
                Oggetto = Oggetto_
                Device = Device_
            End Sub

        End Class
        ''' <summary>
        ''' Keep the work as small as possible
        ''' </summary>
        ''' <param name="device"></param>
        ''' <param name="tvObj">be carefull, modify of the item will happen on other thread, is rather suggested do not modify the object</param>
        Public Delegate Sub DeviceTaskTV(device As IA_Device, ByRef tvObj As TreeNode)
        Public Event ThreadFinished()
        ''' <summary>
        ''' The watchdog starts as soon as the pool is built; IsBackground means it does not keep
        ''' the process alive on exit.
        ''' </summary>
        Public Sub New()
            WatchDog = New Thread(
                Sub()

                    ' Each pass drains the queue if asked, gives idle slots new work, honours the
                    ' global stop flag, then checks WatchDogStop and pauses.
                    Do
                        If ClearQueue Then
                            Dim item As Queueitem = Nothing
                            ' Drained items are discarded without being run.
                            While Queue.Count > 0
                                Queue.TryDequeue(item)
                                item = Nothing
                            End While
                            ClearQueue = False
                        End If

                        ' At most one queued item starts per idle slot per pass, so with MaxJobs 5
                        ' no more than five tasks start in one pass.
                        For i As Integer = 0 To Jobs.Count - 1

                            ' If Clear arrives mid-scan the scan stops, so the next pass drains
                            ' the queue before any more items start.
                            If ClearQueue Then
                                Exit For

                            End If
                            Dim j As Task = Jobs(i)
                            ' A slot NewJob is still adding reads as Nothing: it is not a free one.
                            If j IsNot Nothing AndAlso Not j.IsBusy Then
                                Dim task As Queueitem = Nothing
                                ' When the queue is empty task stays Nothing and the slot stays
                                ' idle until a later pass.
                                If Queue.Count > 0 Then
                                    Queue.TryDequeue(task)
                                End If
                                If Not task Is Nothing Then
                                    ' The new task takes the finished one's slot in Jobs.
                                    UpdateJob(task.DeviceTask, j, task.Device, task.Oggetto)
                                    ' UpdateJob wrote the new task into j through its ByRef
                                    ' parameter; storing j back puts it in the slot so the next
                                    ' pass sees it running.
                                    Jobs(i) = j
                                End If

                            End If

                        Next
                        ' Close only sets WatchDogStop, so when thPool is this pool the loop ends
                        ' at the check just below.
                        If tsglobal.STOP_ALL Then
                            mdlComune.thPool.Close()
                        End If

                        If WatchDogStop Then Exit Do

                        tsglobal.LogSleep(20, "WatchDog", "ThreadPoolForDevices", Environment.StackTrace, "", True)
                    Loop
                End Sub)
            WatchDog.IsBackground = True
            WatchDog.Name = "WatchDog - ThreadPool Devices"
            WatchDog.Start()

        End Sub
        ''' <summary>
        ''' Nothing cancels tasks already running; items left in Queue no longer start because only
        ''' the watchdog dequeues them.
        ''' </summary>
        Public Sub Close()
            WatchDogStop = True
            Jobs.Clear()
        End Sub
        ''' <summary>
        ''' Example: with MaxJobs 5 and five slots present, a sixth call is queued and runs once the
        ''' watchdog finds a finished slot. The lambda captures oggetto, so a ByRef change the
        ''' delegate makes to tvObj lands on that captured variable, not on the caller's.
        ''' </summary>
        Public Sub NewJob(TaskToDo As DeviceTaskTV, Device As IA_Device, oggetto As TreeNode)
            If MaxJobs <= Jobs.Count Then
                Queue.Enqueue(New Queueitem(TaskToDo, oggetto, Device))
            Else


                Jobs.Add(Task.Run(Sub() TaskToDo(Device, oggetto)))


            End If

        End Sub
        ''' <summary>
        ''' Job is ByRef so the caller's variable receives the newly started task.
        ''' </summary>
        Private Sub UpdateJob(TaskToDo As DeviceTaskTV, ByRef Job As Tasks.Task, Device As IA_Device, Oggetto As TreeNode)
            Job = Task.Run(Sub() TaskToDo(Device, Oggetto))

        End Sub
        ''' <summary>
        ''' Only raises the flag; the drain happens on the watchdog thread, so items enqueued before
        ''' its next pass are dropped too.
        ''' </summary>
        Public Sub Clear()
            ClearQueue = True
        End Sub
    End Class

    ''' <summary>
    ''' Holds the exception records of one user or department that overlap a date range. Each
    ''' GetScheduleEx call appends to Records without clearing it, so loading twice can hold the
    ''' same record twice.
    ''' </summary>
    Public Class UserSchedulesEx

        Public Records As New List(Of UserSchedulesEx_Record)

        Public ReadOnly Property HasRecords As Boolean
            Get
                If Records.Count > 0 Then Return True
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Opens its own connection with NewCN(False) and disposes it when the load finishes.
        ''' </summary>
        Public Sub GetScheduleEx(idDeptUser As Integer, Date1 As Date, Date2 As Date, Optional IsUser As Boolean = True)


            Using cn As MySqlConnection = ToolKit.mysql.NewCN(False)
                GetScheduleEx(cn, idDeptUser, Date1, Date2, IsUser)
            End Using


        End Sub
        ''' <summary>
        ''' A row overlaps [Date1, Date2] when it starts on or before Date2 and its last day,
        ''' DayStart + exLen_days - 1, is on or after Date1. Example: DayStart the 10th with
        ''' exLen_days 3 ends the 12th, so a range from the 12th matches and one from the 13th does
        ''' not.
        ''' </summary>
        Public Sub GetScheduleEx(ByRef cn As MySqlConnection, idDeptUser As Integer, Date1 As Date, Date2 As Date, Optional IsUser As Boolean = True)

            Dim dt As DataTable

            ' The two queries differ only in TypeDeptUser (1 when IsUser, else 0); the value array
            ' follows the order the parameters appear in the SQL.
            If IsUser Then
                dt = ToolKit.mysql.FillDT(
                cn,
                "Select * from Ts_Schedules_ex " &
                "WHERE idDeptUser = @idDeptUser And TypeDeptUser = 1 AND (DayStart <= @Date2 AND  DATE_ADD(DayStart, INTERVAL exLen_days - 1 DAY) >= @Date1)",
                {idDeptUser, Date2, Date1})

            Else

                dt = ToolKit.mysql.FillDT(
                cn,
                "Select * from Ts_Schedules_ex " &
                "WHERE idDeptUser = @idDeptUser And TypeDeptUser = 0 AND (DayStart <= @Date2 AND  DATE_ADD(DayStart, INTERVAL exLen_days - 1 DAY) >= @Date1)",
                {idDeptUser, Date2, Date1})
            End If

                For Each row As DataRow In dt.Rows
                    Dim Record As New UserSchedulesEx_Record

                    Record.idEx = CInt(row("IdEx"))

                    Record.subject = telvetix_IUserDept.NewIUserDept(CInt(row("TypeDeptUser")), CInt(row("idDeptUser")), 0)

                    Record.dayStart = CDate(row("dayStart"))
                    ' exwhy and exCode must not be NULL, since CStr on DBNull.Value throws
                    ' InvalidCastException.
                    Record.exWhy = CStr(row("exwhy"))
                    Record.exCode = CStr(row("exCode"))
                    Record.exLen_time = CInt(row("exLen_time"))
                    Record.exLen_days = CInt(row("exLen_days"))
                    Records.Add(Record)
                Next
            dt = Nothing


        End Sub

        ''' <summary>
        ''' Emits one entry per calendar day of each record, not clipped to the loaded range.
        ''' Example: dayStart the 10th, exLen_days 3, exLen_time 90 gives Ore entries for the 10th,
        ''' 11th and 12th, each 90. exLen_time -1 gives TuttoGiorno; exLen_days of 0 or less gives
        ''' no entries.
        ''' </summary>
        Public Function GenerateDaysForReport() As List(Of UserSchedulesExDay)
            Dim Out As New List(Of UserSchedulesExDay)
            For Each ex As UserSchedulesEx_Record In Records
                For exday As Integer = 0 To ex.exLen_days - 1

                    Dim mtype As DayTypeExSched
                    If ex.exLen_time = -1 Then
                        mtype = DayTypeExSched.TuttoGiorno
                    Else
                        mtype = DayTypeExSched.Ore
                    End If
                    Out.Add(New UserSchedulesExDay(ex.dayStart.AddDays(exday), mtype, ex.exLen_time, ex.exWhy, ex.exCode, ex.subject))
                Next
            Next


            Return Out

        End Function
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Loads straight away on a connection of its own.
        ''' </summary>
        Public Sub New(idDeptUser As Integer, Date1 As Date, Date2 As Date, Optional IsUser As Boolean = True)
            GetScheduleEx(idDeptUser, Date1, Date2, IsUser)

        End Sub
        Public Sub New(ByRef cn As MySqlConnection, idDeptUser As Integer, Date1 As Date, Date2 As Date, Optional IsUser As Boolean = True)
            GetScheduleEx(cn, idDeptUser, Date1, Date2, IsUser)

        End Sub
    End Class
    ''' <summary>
    ''' One Ts_Schedules_ex row, optionally linked to a ts_schedules_ex_cloud row through cloud_cod.
    ''' idEx 0 marks a record not yet stored, which Save uses to choose INSERT or UPDATE.
    ''' </summary>
    Public Class UserSchedulesEx_Record

        Public idEx As Integer
        Public subject As IUserDept
        Public dayStart As Date
        Public exWhy As String
        Public exCode As String

        Public exLen_time As Integer
        Public exLen_days As Integer
        Private _EndDay As Date
        ''' <summary>
        ''' Last day, inclusive: dayStart the 10th with exLen_days 3 gives the 12th; exLen_days 0
        ''' gives the day before dayStart.
        ''' </summary>
        Public ReadOnly Property EndDay As Date

            Get
                Return dayStart.AddDays(exLen_days - 1)
            End Get
        End Property

        Public cloud_cod As String = Nothing

        ''' <summary>
        ''' A new TS_User is put in subject so it is not Nothing before a load or Save.
        ''' </summary>
        Public Sub New()

            idEx = 0
            subject = New TS_User ' placeholder
            dayStart = Nothing
            exWhy = ""
            exCode = ""
            exLen_time = 0
            exLen_days = 0

        End Sub

        ''' <summary>
        ''' The INNER JOIN means a record with no cloud row reads nothing; since this constructor
        ''' does not call Me.New, its fields then keep type defaults (subject and strings Nothing).
        ''' If several rows come back, the last one wins.
        ''' </summary>
        Public Sub New(ExID As Integer)

            Using cn As New MySqlConnection(ToolKit.mysql.ConnectionString)
                Dim dr As MySqlDataReader =
                    ToolKit.mysql.Reader(
                        "Select * from Ts_Schedules_ex e " &
                        "INNER JOIN ts_schedules_ex_cloud c USING (IdEx) Where e.IdEx = @ExID",
                        cn, {ExID})
                While dr.Read
                    idEx = CInt(dr("IdEx"))

                    subject = telvetix_IUserDept.NewIUserDept(CInt(dr("TypeDeptUser")), CInt(dr("idDeptUser")),
                                                            CInt(dr("idDeptUser")))

                    dayStart = CDate(dr("dayStart"))

                    exWhy = CStr(dr("exwhy"))
                    exCode = CStr(dr("exCode"))
                    exLen_time = CInt(dr("exLen_time"))
                    exLen_days = CInt(dr("exLen_days"))
                    cloud_cod = CStr(dr("ada_cod"))
                End While
            End Using

        End Sub
        ''' <summary>
        ''' Me.New runs first, so the parameterless defaults remain when no row has this ada_cod.
        ''' </summary>
        Public Sub New(ExCod As String)
            Me.New()
            Using cn As New MySqlConnection(ToolKit.mysql.ConnectionString)
                Dim row As DataRow =
                    ToolKit.mysql.FillDR(cn, "Select * from Ts_Schedules_ex e INNER JOIN ts_schedules_ex_cloud c USING (IdEx) Where c.ada_cod = @cod", {ExCod})
                If Not row Is Nothing Then
                    idEx = CInt(row("IdEx"))

                    subject = telvetix_IUserDept.NewIUserDept(CInt(row("TypeDeptUser")), CInt(row("idDeptUser")),
                                                            CInt(row("idDeptUser")))

                    dayStart = CDate(row("dayStart"))

                    exWhy = CStr(row("exwhy"))
                    exCode = CStr(row("exCode"))
                    exLen_time = CInt(row("exLen_time"))
                    exLen_days = CInt(row("exLen_days"))
                    cloud_cod = CStr(row("ada_cod"))
                End If

            End Using

        End Sub

        ''' <summary>
        ''' Same lookup as the ExCod constructor, but on the caller's connection, which is left
        ''' open.
        ''' </summary>
        Public Sub New(ByRef cn As MySqlConnection, ExCod As String)
            Me.New()
            Dim row As DataRow = ToolKit.mysql.FillDR(
            cn, "Select * from Ts_Schedules_ex e INNER JOIN ts_schedules_ex_cloud c USING (IdEx) Where c.ada_cod = @cod", {ExCod})
            If Not row Is Nothing Then
                idEx = CInt(row("IdEx"))

                subject = telvetix_IUserDept.NewIUserDept(CInt(row("TypeDeptUser")), CInt(row("idDeptUser")),
                                                        CInt(row("idDeptUser")))

                dayStart = CDate(row("dayStart"))

                exWhy = CStr(row("exwhy"))
                exCode = CStr(row("exCode"))
                exLen_time = CInt(row("exLen_time"))
                exLen_days = CInt(row("exLen_days"))
                cloud_cod = CStr(row("ada_cod"))
            End If


        End Sub

        ''' <summary>
        ''' Opens a new connection for each save.
        ''' </summary>
        Public Function Save() As Boolean
            Using Connection As New MySqlConnection(ToolKit.mysql.ConnectionString)
                Return Save(Connection)
            End Using
        End Function
        ''' <summary>
        ''' An INSERT stores the new id in idEx, so a second Save on the same object runs UPDATE.
        ''' dayStart.Date drops the time of day before storing.
        ''' </summary>
        Public Function Save(Conn As MySqlConnection)


            If idEx = 0 Then

                Dim Sql As String = "INSERT INTO Ts_Schedules_ex " &
                                    "(dayStart, idDeptUser, typeDeptUser, exWhy, exCode, exLen_days, exLen_time) " &
                                    "VALUES (@data_inizio, @id_sel, @tipo_sel, @exWhy, @exCode, @exLen_days, @exLen_time)"

                idEx = ToolKit.mysql.Execute_ReturnInsert(Conn, Sql,
                                                          {dayStart.Date, subject.id, CInt(subject.type),
                                                           exWhy, exCode, exLen_days, exLen_time})

                ' The cloud link is written only on first insert and only when cloud_cod is set;
                ' the UPDATE path never touches ts_schedules_ex_cloud.
                If idEx > 0 AndAlso Not String.IsNullOrEmpty(cloud_cod) Then
                    Sql = "INSERT INTO ts_schedules_ex_cloud (idEx, ada_cod, sync_date) VALUES (@id, @cod, NOW());"
                    ToolKit.mysql.Execute(Conn, Sql, {idEx, cloud_cod})
                End If

                Return idEx > 0

            Else

                Dim Sql As String =
                        "UPDATE ts_schedules_ex SET dayStart = @dayStart, idDeptUser = @idDU, typeDeptUser = @typeDU, exWhy = @exWhy, exCode = @exCode, exLen_Days = @lDays, exLen_Time = @lTime WHERE idEx = @idEx"

                Return ToolKit.mysql.Execute(Conn, Sql,
                                             {dayStart.Date, subject.id, subject.type, exWhy, exCode, exLen_days,
                                              exLen_time, idEx})

            End If


        End Function
        Public Function Delete() As Boolean
            If idEx > 0 Then
                Return ToolKit.mysql.Execute("Delete" _
                                             & " From Ts_Schedules_ex " _
                                             & "WHere IdEx = @ID;" _
                                             & "DELETE FROM ts_schedules_ex_cloud WHERE idEx = @ID;",
                                             {idEx})
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Shallow copy: the clone shares the same subject object as the original.
        ''' </summary>
        Public Function Clone() As UserSchedulesEx_Record
            Return DirectCast(MemberwiseClone(), UserSchedulesEx_Record)
        End Function

        ''' <summary>
        ''' Example: exCode "A1" and exWhy "Leave" give "(A1) Leave"; with no code only exWhy is
        ''' shown, and with neither the result is empty.
        ''' </summary>
        Public ReadOnly Property WriteEx As String
            Get
                Dim Out As String = ""
                If Not String.IsNullOrEmpty(exCode) Then
                    Out = String.Format("({0}) {1}", exCode, exWhy)
                ElseIf Not String.IsNullOrEmpty(exWhy) Then
                    Out = exWhy
                Else
                    Out = ""
                End If

                Return Out
            End Get
        End Property
        Public Function DateInsideAbssencePeriod(DateToCheck As Date) As Boolean
            Dim StartSchedule As Date = dayStart
            ' The check runs from dayStart up to, not including, dayStart + exLen_days; e.g.
            ' dayStart 10th, exLen_days 3 is true from the 10th through the end of the 12th.
            Dim EndSchedule As Date = dayStart.AddDays(exLen_days)

            If StartSchedule <= DateToCheck And DateToCheck < EndSchedule Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
    ''' <summary>
    ''' The values are separate bits, but the code here compares type with =, so a combined value
    ''' would not count as TuttoGiorno.
    ''' </summary>
    <Flags>
    Public Enum DayTypeExSched
        Notifica = 1
        Ore = 2
        TuttoGiorno = 4


    End Enum

    ''' <summary>
    ''' Result of CalculateAbsance: Amount plus the day and the exception text copied from the
    ''' UserSchedulesExDay.
    ''' </summary>
    Public Structure CalcAbsence
        Public Amount As Integer
        Public Code As String
        Public Name As String
        Public Day As Date
        Public Title As String
        Public type As DayTypeExSched
    End Structure
    ''' <summary>
    ''' One calendar day of an exception, as built by GenerateDaysForReport.
    ''' </summary>
    Public Class UserSchedulesExDay


        Public Subject As IUserDept
        Public Giorno As Date
        Public type As DayTypeExSched = DayTypeExSched.TuttoGiorno
        Public LengthAsMinutes As Integer = 0
        Public exWhy As String = ""
        Public exCode As String = ""
        Public Sub New()

        End Sub
        Public Sub New(_Giorno As Date, _type As DayTypeExSched, _LengthAsMinutes As Integer, _Exwhy As String, _ExCode As String, _Subject As IUserDept)
            Giorno = _Giorno
            type = _type
            LengthAsMinutes = _LengthAsMinutes
            exWhy = _Exwhy
            exCode = _ExCode
            Subject = _Subject
        End Sub
        Public ReadOnly Property WriteEx As String
            Get
                Dim Out As String = ""
                If Not String.IsNullOrEmpty(exCode) Then
                    Out = String.Format("({0}) {1}", exCode, exWhy)
                ElseIf Not String.IsNullOrEmpty(exWhy) Then
                    Out = exWhy
                Else
                    Out = ""
                End If

                Return Out
            End Get
        End Property
        ''' <summary>
        ''' Metodo per calcolare le assenze ele assenze parziali per le eccezioni
        ''' </summary>
        ''' <returns></returns>
        Public Function CalculateAbsance(CalcDay As TS_CalcPeriodDay) As CalcAbsence

            ' Passes the day's TimeLine, which may be Nothing; the other overload handles that.
            Return CalculateAbsance(CalcDay.TimeLine)

        End Function
        ''' <summary>
        ''' For a full_weekly timeline a TuttoGiorno day is worth
        ''' DayFlexibilityProperties.AbsenceValue; otherwise it is worth TotalService, or 0 with no
        ''' timeline. Any other type is worth LengthAsMinutes regardless of timeline: an Ore day of
        ''' 90 gives 90.
        ''' </summary>
        Public Function CalculateAbsance(Timeline As TS_TimeLine) As CalcAbsence

            Dim CalcAbsence As New CalcAbsence
            If Not Timeline Is Nothing AndAlso Timeline.Flexibility = TimeFlexibility.full_weekly Then
                If type = DayTypeExSched.TuttoGiorno Then
                    CalcAbsence.Amount = Timeline.DayFlexibilityProperties.AbsenceValue
                Else
                    CalcAbsence.Amount = LengthAsMinutes
                End If
            Else
                If type = DayTypeExSched.TuttoGiorno Then
                    CalcAbsence.Amount = If(Timeline Is Nothing, 0, Timeline.TotalService)
                Else
                    CalcAbsence.Amount = LengthAsMinutes
                End If
            End If

            ' Only the date part is kept, so two entries for the same day compare equal.
            CalcAbsence.Day = Giorno.Date
            CalcAbsence.Code = exCode
            CalcAbsence.Name = exWhy
            CalcAbsence.Title = WriteEx
            CalcAbsence.type = type

            Return CalcAbsence

        End Function


    End Class
    Public Enum PositionDirecton
        TopDown
        DownUp
        LeftRight
        RightLeft
    End Enum
    ''' <summary>
    ''' Places registered controls in registration order from a start point, skipping hidden ones
    ''' and moving on by each control's size plus MarginBetween.
    ''' </summary>
    Public Class ControlPositioner

        Public Class InternalControlHolder

            Public Cont As Control
            Public Order As Integer
            Public Sub New(_Cont As Control, i As Integer)
                Cont = _Cont

                Order = i

            End Sub

        End Class
        Public Controls As New List(Of InternalControlHolder)
        Public Sub AddControl(Cont As Control)
            ' Order is the 1-based position in Controls; LayoutControls uses Order - 2 to reach
            ' the previous entry.
            Controls.Add(New InternalControlHolder(Cont, Controls.Count + 1))

        End Sub
        Public FlowDirection As PositionDirecton = PositionDirecton.TopDown
        Public MarginBetween As Integer = 5
        Public FirstSetup As Boolean = True
        Private LastPos As Point
        ''' <summary>
        ''' The start point is kept so ReSize can redo the same layout later.
        ''' </summary>
        Public Sub RepositionFromPoint(x As Integer, y As Integer)

            Dim p As New Point(x, y)
            LastPos = p
            LayoutControls(p)


            FirstSetup = False
        End Sub
        Public Sub ReSize()
            If Not IsNothing(LastPos) Then
                LayoutControls(LastPos)

            End If

        End Sub
        ''' <summary>
        ''' Pos is a copy of a Structure, so moving it along does not change LastPos. Only TopDown
        ''' and LeftRight place controls. Example TopDown: start Y 10, heights 20 and 30, margin 5
        ''' put them at Y 10 and 35.
        ''' </summary>
        Private Sub LayoutControls(Pos As Point)

            For Each contr As InternalControlHolder In Controls
                If contr.Cont.Visible Then
                    If FlowDirection = PositionDirecton.TopDown Then


                        contr.Cont.Location = Pos
                        Pos.Y += contr.Cont.Size.Height + MarginBetween

                    End If

                    If FlowDirection = PositionDirecton.LeftRight Then

                        Dim NewPos As Point = Pos
                        ' A CheckBox after the first entry is centred on the previous registered
                        ' control, even if that one is hidden. Example: previous at Y 10 with
                        ' height 30 has centre 25; a checkbox of height 16 gets 25 - (8 - 1) = 18.
                        If contr.Cont.GetType = GetType(CheckBox) AndAlso contr.Order - 1 > 0 Then
                            Dim poss As Double = Controls((contr.Order - 2)).Cont.Location.Y + Controls((contr.Order - 2)).Cont.Size.Height / 2
                            poss -= (contr.Cont.Size.Height / 2) - 1
                            NewPos.Y = CInt(poss)
                        End If

                        contr.Cont.Location = NewPos
                        ' Only X moves, so controls that are not checkboxes share the start
                        ' point's top edge.
                        Pos.X += contr.Cont.Size.Width + MarginBetween
                    End If


                End If

            Next


        End Sub

    End Class
End Module
