' Holds one shared, in-memory set of workcodes, projects, the department tree and the built-in
' workcode functions, all loaded from MySQL and written back to it. GetManager creates the single
' instance. The constructor registers the function templates before RefreshFromDB loads combo
' lists, workcodes, projects and departments, because loading a workcode matches its stored
' function rows to those templates by DelegateID. During day calculation, RaiseWorkCodeHook runs a
' record's workcode functions, whose delegates here change that day's timeline and add messages.
' Edits are saved by SaveWorkcodes, which diffs each workcode's functions against the
' LastFunctions snapshot taken at load or at the last save.
Imports System.ComponentModel
Imports ToolKit

Public Class TS_ProjectsManager


    ''' <summary>
    ''' Section key passed to GPS for every workcode message the hook delegates add to a day's
    ''' observations.
    ''' </summary>
    Dim languageSection As String = "CalculationEngine"


    ''' <summary>
    ''' The one shared manager, created on the first GetManager call; Clone builds extra instances
    ''' that are not stored here.
    ''' </summary>
    Private Shared Instance As TS_ProjectsManager

    Public Projects As ProjectTree

    Public DeptTree As DepartmentTree

    ''' <summary>
    ''' Loaded workcodes, replaced wholesale by GetWorkcodes(conn); RefreshWorkCode and the Save
    ''' methods work on the entries in place.
    ''' </summary>
    Private WorkCodes As New List(Of TS_WorkCode)

    ''' <summary>
    ''' Built-in function templates, filled once per instance by InizializeFunctions; stored
    ''' function rows are turned into clones of these.
    ''' </summary>
    Private Functions As New List(Of TS_WorkCode_Function)

    ''' <summary>
    ''' Timetable choices (name, idtime), refilled by FillComboLists and given to the
    ''' timetable-changing function as its parameter source.
    ''' </summary>
    Private TimeTables As New BindingList(Of mdlComune.ComboElement)

    Private Absences As New BindingList(Of mdlComune.ComboElement)

    ''' <summary>
    ''' Shared switch checked by all five hook delegates; while it is False each of them returns
    ''' without touching the day.
    ''' </summary>
    Public Shared CalendarsEnabled = False

    ''' <summary>
    ''' Counter behind AssignDelegateID; starting at -1 makes the first template get DelegateID 0.
    ''' </summary>
    Private _DelegateID As Integer = -1

    ''' <summary>
    ''' Each read increments the counter, so reading it has a side effect and every read yields a
    ''' new ID.
    ''' </summary>
    Private ReadOnly Property AssignDelegateID As Integer
        Get
            _DelegateID += 1
            Return _DelegateID
        End Get
    End Property

#Region "Constructors"

    ''' <summary>
    ''' Fill is False only for Clone, which then builds an instance without touching the database,
    ''' so SqlConn may be Nothing.
    ''' </summary>
    Private Sub New(ByRef SqlConn As Devart.Data.MySql.MySqlConnection, Optional Fill As Boolean = True)
        ' Templates must exist before RefreshFromDB, because LoadFunctionsFromDB looks them up by
        ' DelegateID.
        InizializeFunctions()
        If Fill Then
            RefreshFromDB(SqlConn)
        End If
    End Sub

    ''' <summary>
    ''' Get the ProjectsManager singleton istance
    ''' </summary>
    ''' <param name="SqlConn">The database connection to use if the method will do another query</param>
    ''' <param name="TryUpdate">True to allow the method to update the data if this is the first time</param>
    ''' <returns></returns>
    Public Overloads Shared Function GetManager(ByRef SqlConn As Devart.Data.MySql.MySqlConnection, TryUpdate As Boolean) As TS_ProjectsManager
        ' The first call decides whether the instance loads data: with TryUpdate False it starts
        ' empty. Later calls reuse it and reload only when TryUpdate is True.
        If Instance Is Nothing Then
            Instance = New TS_ProjectsManager(SqlConn, TryUpdate)
        ElseIf TryUpdate Then
            Instance.RefreshFromDB(SqlConn)
        End If
        Return Instance
    End Function

    ''' <summary>
    ''' Get the ProjectsManager singleton istance
    ''' </summary>
    ''' <param name="fill">User true to do a full first initialization of the workcode manager otherwise false</param>
    ''' <returns></returns>
    Overloads Shared Function GetManager(fill As Boolean) As TS_ProjectsManager
        ' The connection is disposed on return; the instance does not keep it, and each later
        ' reload opens or receives its own.
        Using SqlConn = ToolKit.mysql.NewCN
            Return GetManager(SqlConn, fill)
        End Using
    End Function

#End Region

#Region "Public Methods"

    Public Function Clone() As TS_ProjectsManager
        ' The new instance gets its own freshly registered templates, DelegateIDs 0 to 4 again,
        ' but its combo lists stay empty because no refresh runs.
        Dim newTcm As New TS_ProjectsManager(Nothing, False)
        newTcm.Projects = Projects.DeepClone
        newTcm.DeptTree = New DepartmentTree()
        ' Department top nodes are added as they are, not cloned, unlike the projects and
        ' workcodes.
        newTcm.DeptTree.TopNodes.AddRange(DeptTree.TopNodes)
        newTcm.WorkCodes.Clear()
        For Each WC As TS_WorkCode In WorkCodes
            newTcm.WorkCodes.Add(WC.Clone())
        Next
        Return newTcm
    End Function

    ''' <summary>
    ''' Refresh the data for the workcode inside the DB
    ''' </summary>
    ''' <param name="FilterExpression">User this variable to load temporary only some workcodes, don't change the persistent data</param>
    Public Overloads Sub RefreshFromDB(Optional FilterExpression As String = Nothing)
        Using SqlConn = mysql.NewCN
            RefreshFromDB(SqlConn, FilterExpression)
        End Using
    End Sub

    ''' <summary>
    ''' Refresh the data for the workcode inside the DB
    ''' </summary>
    ''' <param name="SqlConn">The mysql connection to use</param>
    ''' <param name="FilterExpression">User this variable to load temporary only some workcodes, don't change the persistent data</param>
    Public Overloads Sub RefreshFromDB(ByRef SqlConn As Devart.Data.MySql.MySqlConnection, Optional FilterExpression As String = Nothing)
        ' Order matters: combo lists first, then workcodes with their functions, then projects and
        ' finally the department tree.
        FillComboLists(SqlConn)
        GetWorkcodes(SqlConn, FilterExpression)
        GetProjects(SqlConn)
        ' The department tree is rebuilt from department ID 1, filled downwards.
        DeptTree = New DepartmentTree(False)
        Dim Dept = New TS_Department
        Dept.IdDept = 1
        ' FillTree receives only the root department with its ID set and expands from it.
        DeptTree.FillTree(Dept, FillDirection.Downwards, New DTreeUserOptions(False))
    End Sub

    Public Function CheckWorkCode(WC As TS_WorkCode, User As TS_User) As Boolean
        ' Workcode number 0 is accepted for any user without consulting projects.
        If WC.Number = 0 Then
            Return True
        End If
        ' Otherwise the result is that of Projects.ForEach, given a test that needs the user to
        ' belong to a project, checked against DeptTree, and the workcode to belong to the same
        ' project.
        Return (Projects.ForEach(Function(x) x.UserInProject(User, DeptTree) AndAlso x.WorkCodeInProject(WC)))

    End Function

    ''' <summary>
    ''' Raise a workcode hook for a its record
    ''' </summary>
    ''' <param name="Rec">The record</param>
    ''' <param name="Obj">The object to be passed as parameter to all the functions having the required woorkcode hook</param>
    ''' <param name="HookToRaise">The hook to call</param>
    Public Sub RaiseWorkCodeHook(ByRef Rec As TS_Record, ByRef Obj As Object, HookToRaise As WorkCodeHooks)

        If Rec.WorkCode IsNot Nothing Then
            ' Binds the record to its workcode when it is not yet set, because every hook delegate
            ' reads the record through LS.Parent.ParentWC.Record.
            If Rec.WorkCode.Record Is Nothing Then
                Rec.WorkCode.Record = Rec
            End If

            ' Skips all work, including setting HasExecuted, when the workcode does not declare
            ' this hook.
            If Rec.WorkCode.Hooks.Contains(HookToRaise) Then

                ' Functions are picked by flag test on their hook and run in ascending Order. Each
                ' one calls the delegate registered for this hook, and its return value is
                ' discarded.
                For Each _WCFunc As TS_WorkCode_Function In (From f As IWorkCode_Function In Rec.WorkCode.Functions Where f.hook.HasFlag(HookToRaise) Order By f.Order)
                    _WCFunc.FunctionToRun(HookToRaise)(_WCFunc.Parameters, Obj)
                Next
                Rec.WorkCode.HasExecuted = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Return a list of the available workcode functions
    ''' </summary>
    ''' <returns></returns>
    Public Function GetWorkcodeFunctions() As List(Of TS_WorkCode_Function)
        ' Returns the template list itself, so callers see the same objects LoadFunctionsFromDB
        ' clones from.
        Return Functions
    End Function

    ''' <summary>
    ''' Get the list of all workcodes
    ''' </summary>
    ''' <returns></returns>
    Public Function GetWorkcodes() As List(Of TS_WorkCode)
        ' An empty or missing list is replaced by a list holding one placeholder workcode numbered
        ' 0, so callers always get at least one entry.
        If WorkCodes Is Nothing OrElse WorkCodes.Count = 0 Then
            WorkCodes = New List(Of TS_WorkCode) From {
                GenarateFakeWorkcode(0)
            }
        End If
        Return WorkCodes
    End Function

    ''' <summary>
    ''' Get one workcode by ID
    ''' </summary>
    ''' <param name="ID"></param>
    ''' <returns></returns>
    Public Function GetWorkcode(ID As Integer) As TS_WorkCode
        ' A missing number gives a new placeholder carrying that number; it is not added to
        ' WorkCodes, so repeated calls return different objects.
        Try
            Dim lwc = (From x In WorkCodes Where x.Number = ID).FirstOrDefault
            If lwc IsNot Nothing Then
                Return lwc
            Else
                Return GenarateFakeWorkcode(ID)
            End If
        Catch ex As Exception
            ' Any exception during lookup gives the number-0 placeholder instead.
            Return GenarateFakeWorkcode(0)
        End Try
    End Function

    ''' <summary>
    ''' Get one workcode by its number
    ''' </summary>
    ''' <param name="PNumber"></param>
    ''' <returns></returns>
    Public Function GetWorkcode(PNumber As String) As TS_WorkCode
        Try
            ' The Integer Number is compared with a String. A numeric string such as "12" matches
            ' workcode 12; a non-numeric one fails the conversion and ends in the catch, giving
            ' placeholder 0.
            Dim lwc = (From x In WorkCodes Where x.Number = PNumber).FirstOrDefault
            If lwc IsNot Nothing Then
                Return lwc
            Else
                ' The string is converted to Integer for the placeholder; a non-numeric string
                ' reaches here only when WorkCodes is empty, and its conversion also lands in the
                ' catch.
                Return GenarateFakeWorkcode(PNumber)
            End If
        Catch ex As Exception
            Return GenarateFakeWorkcode(0)
        End Try
    End Function

#End Region

#Region "Private Methods"

#Region "Functions Initialization"

    Private Sub InizializeFunctions()
        ' DelegateIDs come from AssignDelegateID in registration order, 0 to 4, and are what
        ' ts_workcodes_functions stores in wcf_delegate_id. Changing this order changes which
        ' delegate a saved row resolves to.
        Dim NW As TS_WorkCode_Function

        NW = New TS_WorkCode_Function()
        NW.DelegateID = AssignDelegateID
        ' ID -1 marks a template that has no database row.
        NW.ID = -1
        NW.Title = "Cambia orario di lavoro"
        ' Each template is registered for BeforeCalculateWholeDay only, both in its FunctionToRun
        ' table and in its hook flag, so RaiseWorkCodeHook reaches it only for that hook.
        NW.FunctionToRun.Add(WorkCodeHooks.BeforeCalculateWholeDay, AddressOf TS_Timetable_Changer)
        NW.hook = WorkCodeHooks.BeforeCalculateWholeDay
        NW.Repeatable = False
        ' Single parameter, read as LS(0) by TS_Timetable_Changer: a timetable ID chosen from
        ' TimeTables, which is still empty here and filled by the later refresh.
        NW.Parameters.Add(TimeTables, 1, "Calendario")
        Functions.Add(NW)

        NW = New TS_WorkCode_Function()
        NW.DelegateID = AssignDelegateID
        NW.ID = -1
        NW.Title = "Estendi lo straordinario massimo del giorno"
        NW.FunctionToRun.Add(WorkCodeHooks.BeforeCalculateWholeDay, AddressOf TS_MaxOvertime_Extender)
        NW.hook = WorkCodeHooks.BeforeCalculateWholeDay
        NW.Repeatable = False
        ' Single parameter, read as LS(0) by TS_MaxOvertime_Extender, which treats its value as
        ' minutes.
        NW.Parameters.Add(0, GetType(TimeSpan), "Ore")
        Functions.Add(NW)

        NW = New TS_WorkCode_Function()
        NW.DelegateID = AssignDelegateID
        NW.ID = -1
        ' This and the two functions after it take no parameters; their delegates use only the
        ' record time and the day's timeline.
        NW.Title = "Forza flessibilita"
        NW.hook = WorkCodeHooks.BeforeCalculateWholeDay
        NW.Repeatable = False
        NW.FunctionToRun.Add(WorkCodeHooks.BeforeCalculateWholeDay, AddressOf TS_Forze_Flexibility)
        Functions.Add(NW)

        NW = New TS_WorkCode_Function()
        NW.DelegateID = AssignDelegateID
        NW.ID = -1
        NW.Title = "Completamento automatico del giorno di lavoro"
        NW.hook = WorkCodeHooks.BeforeCalculateWholeDay
        NW.Repeatable = False
        NW.FunctionToRun.Add(WorkCodeHooks.BeforeCalculateWholeDay, AddressOf TS_Automatic_Work_Day_Complete)
        Functions.Add(NW)

        NW = New TS_WorkCode_Function()
        NW.DelegateID = AssignDelegateID
        NW.ID = -1
        NW.Title = "Chiusura automatica del servizio attuale"
        NW.hook = WorkCodeHooks.BeforeCalculateWholeDay
        NW.Repeatable = False
        NW.FunctionToRun.Add(WorkCodeHooks.BeforeCalculateWholeDay, AddressOf TS_Automatic_Current_Service_Close)
        Functions.Add(NW)


    End Sub

#Region "Workcode functions hooks delegates"

#Region "Workcode"

    ''' <summary>
    ''' Question: quale calendario usare per il giorno X in particolare?
    ''' Criteri di validità:
    '''     - Nelle impostazioni, l'opzione sul giorno deve essere attivata
    '''     - Il codice intervento utilizzato è relativo alla logica del calendario
    ''' Questa funzione cambia l'orario di lavoro applicato per un dato giorno specifico.
    ''' Può essere utilizzata anche per facilitare un'esemzione in quel giorno o per aggiungere/controllare dati nei giorni di ferie/malattia/festivià/riposo ecc...
    ''' </summary>
    ''' <param name="LS">La lista dei parametri</param>
    ''' <param name="RepDay">Giorno da riaprire</param>
    ''' <returns></returns>
    Private Function TS_Timetable_Changer(ByRef LS As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef RepDay As Object) As Object
        ' RepDay must be a TS_CalcPeriodDay; any other object makes DirectCast throw.
        Dim Day As TS_CalcPeriodDay = DirectCast(RepDay, TS_CalcPeriodDay)
        If CalendarsEnabled Then
            ' Builds a one-day calendar for the chosen timetable, with no schedule, and takes the
            ' generated timeline for this day's weekday.
            Dim x As New TS_Calendar
            x.StartDate = Day.Day
            x.EndDate = Day.Day
            x.IdSched = -1
            x.IdTime = LS(0).Value
            x.TimeLines = Nothing
            x.TimeTable = Nothing
            x.GenerateTimeLine()
            ' The deep copy gives the day its own timeline object.
            Day.TimeLine = x.TimeLines(Day.Day.DayOfWeek).DeepClone()
            Dim Rec As TS_Record = LS.Parent.ParentWC.Record
            ' The message quotes the record time as HH:mm, the workcode number and the applied
            ' timetable name.
            Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCnewOrario", Rec.logTime.ToString("HH:mm"), Rec.WorkCode.Number, x.TimeTable.Name))
        End If
        ' All the delegates return Nothing; RaiseWorkCodeHook ignores the value anyway.
        Return Nothing
    End Function


    ''' <summary>
    ''' Questa funzione serve a estendere la quantità massima di straordinario consentito per un dato giorno
    ''' </summary>
    ''' <param name="LS">La lista dei parametri</param>
    ''' <param name="RepDay">Giorno da riaprire</param>
    ''' <returns></returns>
    Private Function TS_MaxOvertime_Extender(ByRef LS As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef RepDay As Object) As Object
        Dim Day As TS_CalcPeriodDay = DirectCast(RepDay, TS_CalcPeriodDay)
        ' A negative daily cap is left alone, as is a missing timeline.
        If CalendarsEnabled AndAlso Day.TimeLine IsNot Nothing AndAlso Not Day.TimeLine.MaxOverTimeDay < 0 Then
            If CalendarsEnabled Then
                ' Adds the parameter minutes to the daily cap, e.g. 60 plus 30 gives 90.
                If Day.TimeLine.MaxOverTimeDay >= 0 Then Day.TimeLine.MaxOverTimeDay += LS(0).Value
                ' When the weekly cap is non-negative but below the new daily cap, the daily cap
                ' is added to it: weekly 60 with daily 90 becomes 150.
                If Day.TimeLine.MaxOverTimeWeek >= 0 And Day.TimeLine.MaxOverTimeWeek < Day.TimeLine.MaxOverTimeDay Then Day.TimeLine.MaxOverTimeWeek += Day.TimeLine.MaxOverTimeDay
                Dim Rec As TS_Record = LS.Parent.ParentWC.Record
                If APP.TimeSettings.TimeFormat = TS_TimeSettings.TimeFormats.HourMinute Then
                    ' Hour:minute form: 90 minutes gives 01 (90 \ 60) and 30 (90 Mod 60), so
                    ' "01:30".
                    Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCmaxStra", Rec.logTime.ToString("HH:mm"), String.Format("{0}:{1}", (LS(0).Value \ 60).ToString.PadLeft(2, "0"), (LS(0).Value Mod 60).ToString.PadLeft(2, "0")), Rec.WorkCode.Number))
                Else
                    ' Decimal form: the minutes become hundredths, 30 * 100 \ 60 = 50, so 90
                    ' minutes shows as "01,50".
                    Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCmaxStra", Rec.logTime.ToString("HH:mm"), String.Format("{0},{1}", (LS(0).Value \ 60).ToString.PadLeft(2, "0"), ((LS(0).Value Mod 60) * 100 \ 60).ToString.PadLeft(2, "0")), Rec.WorkCode.Number))
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione serve a consentire un'uscita o entrata flessibile durante una giornata lavorativa, agendo solo sulla giornata lavorativa di riferimento
    ''' (Flessibilita del primo e ultimo servizio del giorno)
    ''' </summary>
    ''' <param name="LS">La lista dei parametri</param>
    ''' <param name="RepDay">Giorno da riaprire</param>
    ''' <returns></returns>
    Private Function TS_Forze_Flexibility(ByRef LS As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef RepDay As Object) As Object
        Dim Day As TS_CalcPeriodDay = DirectCast(RepDay, TS_CalcPeriodDay)
        If Not CalendarsEnabled Then Return Nothing
        If Day.TimeLine IsNot Nothing Then
            Dim x As New TS_Calendar
            x.StartDate = Day.Day
            x.EndDate = Day.Day
            x.IdSched = -1
            ' Rebuilds today's timeline from the same timetable it already uses, on a fresh
            ' TS_TimeTable whose flexibility is forced to full_daily.
            x.IdTime = Day.TimeLine.TimeTableID
            x.TimeLines = Nothing
            x.TimeTable = New TS_TimeTable(Day.TimeLine.TimeTableID)
            x.TimeTable.Flexibility = TimeFlexibility.full_daily
            x.GenerateTimeLine()
            Day.TimeLine = x.TimeLines(Day.Day.DayOfWeek).DeepClone()
        End If
        ' The message is added even when the day had no timeline and nothing was changed.
        Dim Rec As TS_Record = LS.Parent.ParentWC.Record
        Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCflexApll", Rec.logTime.ToString("HH:mm"), Rec.WorkCode.Number))
        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione serve a calcolare le uscite per eventuali turni di registrazioni continui dovuti a vari servizi
    ''' (Lavorativi o meno, per esempio pause ecc...)
    ''' </summary>
    ''' <param name="LS">La lista dei parametri</param>
    ''' <param name="RepDay">Giorno da riaprire</param>
    ''' <returns></returns>
    Private Function TS_Automatic_Work_Day_Complete(ByRef LS As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef RepDay As Object) As Object
        If Not CalendarsEnabled Then Return Nothing
        Dim Day As TS_CalcPeriodDay = DirectCast(RepDay, TS_CalcPeriodDay)
        Dim Rec As TS_Record = LS.Parent.ParentWC.Record
        If Day.TimeLine IsNot Nothing Then
            ' Works on the result of DeepClone assigned back to the day, not on the timeline
            ' object the day held before.
            Day.TimeLine = Day.TimeLine.DeepClone()
            ' Every start or end of a service at or after the record's time of day is set to
            ' max_correction; earlier points keep their precision.
            For Each E In (From t As TS_TimeTableTimePoint In Day.TimeLine.TimePoints Where t.Time >= Rec.logTime.TimeOfDay And (t.Type = TimePointType.StartService Or t.Type = TimePointType.EndService))
                E.Precision = TimePrecision.max_correction
            Next
        End If
        ' Added whether or not the day had a timeline to change.
        Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCautoCompGior", Rec.logTime.ToString("HH:mm"), Rec.WorkCode.Number))
        Return Nothing
    End Function

    ''' <summary>
    ''' Questa funzione serve a completare automaticamente il servizio attuale
    ''' </summary>
    ''' <param name="LS">La lista dei parametri</param>
    ''' <param name="RepDay">Giorno da riaprire</param>
    ''' <returns></returns>
    Private Function TS_Automatic_Current_Service_Close(ByRef LS As TS_WorkCode_Parameter.TS_WorkCode_ParameterCollection, ByRef RepDay As Object) As Object
        If Not CalendarsEnabled Then Return Nothing
        Dim Day As TS_CalcPeriodDay = DirectCast(RepDay, TS_CalcPeriodDay)
        Dim Rec As TS_Record = LS.Parent.ParentWC.Record
        If Day.TimeLine IsNot Nothing Then
            ' Points are walked in time order from the record time on, and at most one point is
            ' changed before Exit For: the end of the service the record is in, or else of the
            ' next one. An end that already fills (fill_records, fill_and_flip, max_correction) is
            ' passed over; flip_records becomes fill_and_flip, max_precision fill_records.
            For Each E In (From t As TS_TimeTableTimePoint In Day.TimeLine.TimePoints Order By t.Time Where t.Time >= Rec.logTime.TimeOfDay)
                If E.Type = TimePointType.StartService AndAlso E.PairedTimePoint.Type = TimePointType.EndService Then
                    Dim Paired As TS_TimeTableTimePoint = E.PairedTimePoint
                    If Paired.Precision <> TimePrecision.fill_and_flip And Paired.Precision <> TimePrecision.fill_records And Paired.Precision <> TimePrecision.max_correction Then
                        If Paired.Precision = TimePrecision.flip_records Then
                            Paired.Precision = TimePrecision.fill_and_flip
                        Else
                            Paired.Precision = TimePrecision.fill_records
                        End If
                        Exit For
                    End If
                End If
                If E.Type = TimePointType.EndService AndAlso (E.Precision <> TimePrecision.fill_and_flip And E.Precision <> TimePrecision.fill_records And E.Precision <> TimePrecision.max_correction) Then
                    If E.Precision = TimePrecision.flip_records Then
                        E.Precision = TimePrecision.fill_and_flip
                    Else
                        E.Precision = TimePrecision.fill_records
                    End If
                    Exit For
                End If
            Next
        End If
        ' The message is added even when no time point was changed.
        Day.Observations.WorkCodeMessages.Add(GPS(languageSection, "WCautoCompChiusSer", Rec.logTime.ToString("HH:mm"), Rec.WorkCode.Number))
        Return Nothing
    End Function

#End Region

#End Region

#End Region

#Region "Workcode Manager"

#Region "Workcode manager"

    ''' <summary>
    ''' This function takes the values sorted by the workcode value from the combo group list stored in the DB
    ''' </summary>
    ''' <param name="SqlConn"></param>
    Private Sub FillComboLists(ByRef SqlConn As Devart.Data.MySql.MySqlConnection)
        Dim TP As DataTable
        ' Both lists are cleared first so that repeated refreshes do not duplicate entries.
        TimeTables.Clear()
        Absences.Clear()
        TP = mysql.FillDT(SqlConn, "SELECT idtime,timename From TS_timetables")
        Dim DataToOrederBy As New List(Of mdlComune.ComboElement)
        For Each TR As DataRow In TP.Rows
            DataToOrederBy.Add(New mdlComune.ComboElement(TR.Field(Of String)("timename"), TR.Field(Of Integer)("idtime")))
        Next
        ' Timetables are sorted by name before being shown; absences below keep the order the
        ' query returns.
        DataToOrederBy = (From x In DataToOrederBy Order By x.text).ToList
        For Each TR As mdlComune.ComboElement In DataToOrederBy
            TimeTables.Add(TR)
        Next
        DataToOrederBy = Nothing
        TP = mysql.FillDT(SqlConn, "Select ID, exWhy From ts_schedules_ex_list")
        For Each TR As DataRow In TP.Rows
            ' Each absence becomes a combo entry of reason text and ID.
            Absences.Add(New mdlComune.ComboElement(TR.Field(Of String)("exWhy"), TR.Field(Of Integer)("ID")))
        Next
    End Sub

#End Region

#Region "Workcode methods"

#Region "Get Workcodes"

    ''' <summary>
    ''' Fill the internal list with all the work codes from database
    ''' </summary>
    Private Sub GetWorkcodes(Optional FilterExpression As String = Nothing)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            GetWorkcodes(mySQLConn, FilterExpression)
        End Using
    End Sub

    ''' <summary>
    ''' Fill the internal list with all the work codes from database
    ''' </summary>
    Private Sub GetWorkcodes(ByRef SqlConn As Devart.Data.MySql.MySqlConnection, Optional FilterExpression As String = Nothing)
        Try
            Dim Q As String = "Select * From ts_workcodes"
            Dim t As DataTable = New DataTable

            ' An empty or Nothing filter loads every workcode; otherwise the filter text becomes
            ' the WHERE clause.
            If String.IsNullOrEmpty(FilterExpression) Then
                t = mysql.FillDT(SqlConn, String.Format("{0} Order by WorkCode_Number", Q))
            Else
                t = mysql.FillDT(SqlConn, String.Format("{0} Where {1} Order by WorkCode_Number", Q, FilterExpression))
            End If

            ' A new list replaces the old one, so references held from an earlier GetWorkcodes
            ' call keep the old entries.
            WorkCodes = New List(Of TS_WorkCode)
            If t.Rows.Count > 0 Then
                For Each r As DataRow In t.Rows
                    Dim w As New TS_WorkCode(r)
                    ' Functions are loaded per workcode over the same connection, one query per
                    ' workcode.
                    LoadFunctionsFromDB(SqlConn, w)
                    WorkCodes.Add(w)

                Next
            End If
            ' The list is sorted again with WorkCodeSComparer after the SQL ordering by number.
            WorkCodes.Sort(New WorkCodeSComparer)
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Refresh the values of a workcode
    ''' </summary>
    ''' <param name="WorkCode">The ref of the workcode to refresh</param>
    ''' <returns></returns>
    Public Function RefreshWorkCode(ByRef WorkCode As TS_WorkCode) As Boolean
        Dim RetValue As Boolean = False
        Using SqlConn = mysql.NewCN
            RetValue = RefreshWorkCode(SqlConn, WorkCode)
        End Using
        Return RetValue
    End Function

    ''' <summary>
    ''' Refresh the values of a workcode
    ''' </summary>
    ''' <param name="WorkCode">The ref of the workcode to refresh</param>
    ''' <returns></returns>
    Public Function RefreshWorkCode(SqlConn As Devart.Data.MySql.MySqlConnection, ByRef WorkCode As TS_WorkCode) As Boolean
        Dim RetValue As Boolean = False
        Dim RIndex As Integer = 0
        Dim WFound As Boolean = False
        ' A match is either the same object or an entry with the same dbId; the first match wins.
        For C1 As Integer = 0 To WorkCodes.Count - 1
            If WorkCode Is WorkCodes(C1) Then
                RIndex = C1
                WFound = True
                Exit For
            ElseIf WorkCode.dbId = WorkCodes(C1).dbId Then
                RIndex = C1
                WFound = True
                Exit For
            End If
        Next
        If Not WFound Then
            ' Refreshing a workcode the manager does not hold throws instead of returning False.
            Throw New Exception("WorkCode does not exist inside WorkCode Manager")
        End If

        Dim Q As String = "Select * From ts_workcodes"
        Dim t As DataTable = New DataTable


        t = mysql.FillDT(SqlConn, String.Format("{0} WHERE id_WorkCode = @ID LIMIT 1", Q), WorkCode.dbId)


        ' No row for that dbId returns False and leaves the list entry untouched.
        If t.Rows.Count < 1 Then
            Return False
        End If

        Dim r As DataRow = t.Rows(0)
        ' The held entry is refreshed in place, so every reference to it sees the new values.
        WorkCodes(RIndex).RefreshFromDR(r)
        LoadFunctionsFromDB(SqlConn, WorkCodes(RIndex))
        ' Reloading counts as unchanged, so SaveWorkcodes skips it.
        WorkCodes(RIndex).IsModified = False
        ' The caller's variable is pointed at the held entry, which matters when it was matched
        ' only by dbId.
        WorkCode = WorkCodes(RIndex)
        Return True
    End Function

#End Region

#Region "Projects init"

    ''' <summary>
    ''' Load all projects from DB
    ''' </summary>
    Private Sub GetProjects()
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            GetProjects(mySQLConn)
        End Using
    End Sub

    ''' <summary>
    ''' Load all projects from DB
    ''' </summary>
    Private Sub GetProjects(ByRef SqlConn As Devart.Data.MySql.MySqlConnection)
        ' The existing tree object is reused when present; only its top nodes are cleared and
        ' refilled.
        If Projects Is Nothing Then
            Projects = New ProjectTree
        End If
        Projects.TopNodes.Clear()
        Projects.FillTree()
    End Sub

#End Region

#End Region

#Region "Generate Worcodes"

#Region "From record"

    ''' <summary>
    ''' Create a fake Workcode from given data
    ''' </summary>
    ''' <param name="Num">Number of the workcode</param>
    ''' <returns></returns>
    Private Function GetDefualtWorkcode(Num As Integer) As TS_WorkCode
        Return New TS_WorkCode With {.Title = "", .Number = Num, .NotDeletable = True, .dbId = -1, .ValidForService = True}
    End Function

    ''' <summary>
    ''' Create a fake Workcode from given data
    ''' </summary>
    ''' <param name="Num">Number of the workcode</param>
    ''' <returns></returns>
    Private Function GenarateFakeWorkcode(Num As Integer) As TS_WorkCode
        ' Placeholder workcode: dbId -1 means no database row, so WorkCodeUpdate writes no row for
        ' it and DeleteWorkCode does nothing. It is also marked NotDeletable.
        Return New TS_WorkCode With {.Title = "", .Number = Num, .NotDeletable = True, .dbId = -1, .ValidForService = True}
    End Function

#End Region

#Region "Workcode Functions"

#Region "Fill from db"

    Private Sub LoadFunctionsFromDB(WorkCode As TS_WorkCode)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            LoadFunctionsFromDB(mySQLConn, WorkCode)
        End Using
    End Sub

    Private Sub LoadFunctionsFromDB(ByRef SqlConn As Devart.Data.MySql.MySqlConnection, WorkCode As TS_WorkCode)
        ' Fetches every function row stored for this workcode's dbId.
        Dim t As DataTable = mysql.FillDT(SqlConn, "SELECT * FROM ts_workcodes_functions WHERE wcf_workcode_id = @ID", WorkCode.dbId)

        For Each r As DataRow In t.Rows
            Dim f As TS_WorkCode_Function = (From x As TS_WorkCode_Function In Functions Where x.DelegateID = r.Field(Of Integer)("wcf_delegate_id")).FirstOrDefault
            ' Rows whose delegate ID matches no template are skipped.
            If f IsNot Nothing Then
                ' The template clone is bound to this workcode and then takes the row's ID.
                Dim NF As TS_WorkCode_Function = (From x As TS_WorkCode_Function In Functions Where x.DelegateID = r.Field(Of Integer)("wcf_delegate_id")).First.Clone(WorkCode)
                NF.ID = r.Field(Of Integer)("wcf_id")
                Dim Pstring As String = r.Field(Of String)("wcf_parameterstring")
                If Not String.IsNullOrEmpty(Pstring) Then
                    ' The parameter string is positional, "id:value|" per parameter. With one
                    ' parameter whose ID is 0 and the text "0:120|", the split gives "0:120" and
                    ' an empty last piece, and the value becomes "120".
                    Dim data() As String = Pstring.Split("|")
                    Dim IterIndex As Integer = 0
                    For Each DS In NF.Parameters
                        ' A segment is applied only when its ID prefix matches the parameter in
                        ' the same position; otherwise that parameter keeps the template value.
                        If data(IterIndex).Split(":")(0) = DS.ID.ToString Then
                            DS.Value = data(IterIndex).Split(":")(1)
                        End If
                        IterIndex += 1
                    Next
                End If
                WorkCode.AddFunction(NF)
                ' LastFunctions keeps a separate clone as the saved state that
                ' UpdateWorkCodeFunctions compares against.
                WorkCode.LastFunctions.Add(NF.Clone(WorkCode))
            End If
        Next
        ' Clears the modified mark so that a freshly loaded workcode is not saved again by
        ' SaveWorkcodes.
        WorkCode.IsModified = False
    End Sub

#End Region

#End Region

#End Region
#End Region

#Region "Workcode Managing"

    Public Sub CreateNewWorkCode()
        ' A new workcode takes the lowest free number and is only added to the list; nothing is
        ' written to the database here.
        Dim nwc As New TS_WorkCode With {.Number = GetNextWorkCodeNumber, .Title = "", .ValidForService = True,
                                         .ValidForPresence = True, .WriteMessages = True}
        WorkCodes.Add(nwc)
    End Sub

    ''' <summary>
    ''' Ritorna il primo numero intero non presente tra quelli utilizzati dai workcode
    ''' </summary>
    ''' <returns></returns>
    Private Function GetNextWorkCodeNumber() As Integer
        Dim usedNumbers As New List(Of Integer)
        For Each wc In WorkCodes
            usedNumbers.Add(wc.Number)
        Next
        ' Scans upward from 0, so gaps are reused: used numbers 0, 1 and 3 give 2.
        Dim nextNumber = 0
        Do
            If Not usedNumbers.Contains(nextNumber) Then
                Return nextNumber
            End If
            nextNumber += 1
        Loop
    End Function

#Region "Save"

#Region "Save Workcodes"

    Private Sub WorkCodeUpdate(conn As Devart.Data.MySql.MySqlConnection, WC As TS_WorkCode)
        ' Only a workcode that has a database row gets its row updated; its functions are synced
        ' in either case.
        If WC.dbId <> -1 Then
            ' The dbId is formatted into the text while the other values are passed in the same
            ' order as the placeholders.
            mysql.Execute(conn, String.Format("Update Ts_WorkCodes Set 
                WorkCode_Number = @wcNum,
                WorkCode_Desc = @wcDesc,
                WorkCode_Title = @wcTitle,
                workcode_Service = @wcService,
                workcode_Presence = @wcPresence,
                Workcode_showmessages = @wcShow
                WHERE ID_WorkCode = {0}", WC.dbId), WC.Number, WC.Desc, WC.Title, WC.ValidForService, WC.ValidForPresence, WC.WriteMessages)
        End If
        UpdateWorkCodeFunctions(conn, WC)
        WC.IsModified = False
    End Sub

    Private Sub WorkCodeUpdate(WC As TS_WorkCode)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            WorkCodeUpdate(mySQLConn, WC)
        End Using
    End Sub

    Private Sub WorkCodeInsert(conn As Devart.Data.MySql.MySqlConnection, WC As TS_WorkCode)

        ' Only a workcode without a row is inserted; the new ID is stored before the functions are
        ' synced, because their rows carry ParentWC.dbId.
        If WC.dbId = -1 Then
            WC.dbId = mysql.Execute_ReturnInsert(conn, "Insert Into Ts_WorkCodes (
                                                WorkCode_Number,
                                                WorkCode_Desc,
                                                WorkCode_Title,
                                                NotDeletable,
                                                WorkCode_Service,
                                                workcode_Presence,
                                                Workcode_showmessages
                                            ) VALUES (
                                                @wcNum,
                                                @wcDesc,
                                                @wcTitle,
                                                0,
                                                @wcService,
                                                @wcPresence,
                                                @wcShow
                                            )", WC.Number, WC.Desc, WC.Title, WC.ValidForService, WC.ValidForPresence, WC.WriteMessages)
        End If
        UpdateWorkCodeFunctions(conn, WC)
        WC.IsModified = False
    End Sub

    Private Sub WorkCodeInsert(WC As TS_WorkCode)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            WorkCodeInsert(mySQLConn, WC)
        End Using
    End Sub

    Public Sub SaveWorkcodes(conn As Devart.Data.MySql.MySqlConnection)
        For Each WC In WorkCodes
            ' Only modified workcodes are written; ExistsInDB decides between update and insert.
            If WC.IsModified Then
                If WC.ExistsInDB Then
                    WorkCodeUpdate(conn, WC)
                Else
                    WorkCodeInsert(conn, WC)
                End If
            End If
        Next
    End Sub

    Public Sub SaveWorkcodes()
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            SaveWorkcodes(mySQLConn)
        End Using
    End Sub

#End Region

#Region "Delete workcode"

    Public Sub DeleteWorkCode(conn As Devart.Data.MySql.MySqlConnection, WC As TS_WorkCode)
        ' Removes the workcode row, its function rows and its project associations of type 3. The
        ' in-memory WorkCodes list is left untouched, and a dbId of -1 skips everything.
        If WC.dbId <> -1 Then
            mysql.Execute(conn, String.Format("Delete From ts_workCodes where ID_WorkCode = {0}", WC.dbId))
            mysql.Execute(conn, String.Format("Delete From ts_workCodes_functions where wcf_workcode_id = {0}", WC.dbId))
            mysql.Execute(conn, String.Format("Delete From ts_projects_associations where pja_type = 3 and pja_target_id = {0}", WC.dbId))
        End If
    End Sub

    Public Sub DeleteWorkCode(WC As TS_WorkCode)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            DeleteWorkCode(mySQLConn, WC)
        End Using
    End Sub

#End Region

#Region "Update workcodes functions"

    Private Sub UpdateWorkCodeFunctions(conn As Devart.Data.MySql.MySqlConnection, WC As TS_WorkCode)
        'Salva tutte le funzioni
        For Each Func As TS_WorkCode_Function In WC.Functions
            ' Functions are matched to the snapshot by ID: known IDs are updated and the rest,
            ' such as new ones with ID -1, are inserted and receive their database ID.
            If WC.LastFunctions.Any(Function(f) f.ID = Func.ID) Then
                SaveWCFuncton(conn, Func)
            Else
                InsertWCFunction(conn, Func)
            End If
        Next
        'Elimina le funzioni non più utilizzate
        For Each LFunc As TS_WorkCode_Function In WC.LastFunctions
            If Not WC.Functions.Any(Function(f) f.ID = LFunc.ID) Then
                DeleteWCFunction(conn, LFunc)
            End If
        Next
        ' The snapshot is rebuilt only after the inserts, so it holds the new IDs. With a snapshot
        ' of 5 and 7 and current functions 5 and -1: 5 is updated, -1 is inserted as, say, 9, 7 is
        ' deleted, and the snapshot becomes 5 and 9.
        WC.LastFunctions.Clear()
        WC.Functions.ForEach(Sub(f) WC.LastFunctions.Add(f.Clone(WC)))
    End Sub


    Private Sub UpdateWorkCodeFunctions(WC As TS_WorkCode)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            UpdateWorkCodeFunctions(mySQLConn, WC)
        End Using
    End Sub

#Region "Workcodes functions"

    Private Sub SaveWCFuncton(conn As Devart.Data.MySql.MySqlConnection, WCFunc As TS_WorkCode_Function)
        Dim sql As String
        sql = "UPDATE TS_WorkCodes_Functions SET wcf_workcode_id = @wcf_workcode_id,wcf_delegate_id = @DelegateID WHERE wcf_id = @ID"
        ' Moves the row to the function's current owner and delegate, then rewrites its
        ' parameters.
        mysql.Execute(conn, sql, WCFunc.ParentWC.dbId, WCFunc.DelegateID, WCFunc.ID)
        UpdateFunctionParameters(conn, WCFunc)
    End Sub

    Private Sub SaveWCFuncton(WCFunc As TS_WorkCode_Function)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            SaveWCFuncton(mySQLConn, WCFunc)
        End Using
    End Sub

    Private Sub InsertWCFunction(conn As Devart.Data.MySql.MySqlConnection, WCFunc As TS_WorkCode_Function)
        Dim sql As String
        sql = "INSERT INTO TS_WorkCodes_Functions (wcf_workcode_id,wcf_delegate_id) VALUES (@ID,@FuncID)"
        ' The returned insert ID must be set before parameters are written, because
        ' UpdateFunctionParameters finds the row by wcf_id.
        WCFunc.ID = mysql.Execute_ReturnInsert(conn, sql, WCFunc.ParentWC.dbId, WCFunc.DelegateID)
        UpdateFunctionParameters(conn, WCFunc)
    End Sub

    Private Sub InsertWCFunction(WCFunc As TS_WorkCode_Function)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            InsertWCFunction(mySQLConn, WCFunc)
        End Using
    End Sub

    Private Sub DeleteWCFunction(conn As Devart.Data.MySql.MySqlConnection, WCFunc As TS_WorkCode_Function)
        Dim sql As String
        sql = "DELETE FROM TS_WorkCodes_Functions WHERE wcf_id = @ID"
        mysql.Execute(conn, sql, WCFunc.ID)
    End Sub

    Private Sub DeleteWCFunction(WCFunc As TS_WorkCode_Function)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            DeleteWCFunction(mySQLConn, WCFunc)
        End Using
    End Sub

#End Region

#Region "Parameters"

    ''' <summary>
    ''' Joins each ParamString with a trailing "|", e.g. two parameters give "a|b|", the layout
    ''' LoadFunctionsFromDB splits positionally.
    ''' </summary>
    Private Sub UpdateFunctionParameters(conn As Devart.Data.MySql.MySqlConnection, WCFunc As TS_WorkCode_Function)
        Dim Build As System.Text.StringBuilder = New System.Text.StringBuilder
        For Each Param In WCFunc.Parameters
            Build.Append(Param.ParamString & "|")
        Next
        Dim sql As String = "UPDATE TS_WorkCodes_Functions SET wcf_parameterstring = @ParamString WHERE wcf_id = @ID"
        Dim pstring As String = Build.ToString()
        mysql.Execute(conn, sql, pstring, WCFunc.ID)
    End Sub

    Private Sub UpdateFunctionParameters(WCFunc As TS_WorkCode_Function)
        Using mySQLConn As Devart.Data.MySql.MySqlConnection = mysql.NewCN
            UpdateFunctionParameters(mySQLConn, WCFunc)
        End Using
    End Sub

#End Region

#End Region

#End Region

#End Region

End Class
