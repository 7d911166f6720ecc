' Validates users' clock punches and turns them into per-day and per-week time totals. Records are
' loaded per user through a DepartmentTree and prepared by TS_CalcPeriod.PreProccess.
' MainValidationLoop then pairs each entrata with a later uscita, using calendar alignment, flip
' detection and checks on virtual records, and stores each accepted pair as a TS_Presence on its
' day. Calc walks each day's sorted time points to split presence into ordinary, overtime, flex,
' break and absence minutes, rounds them, and LoopWeeks applies weekly flexibility and overtime
' caps. RepOpts is shared state: validation replaces it with the period's options, and every gap
' check and rounding step reads it, so Calc has to follow validation of the same period.
Imports CModule.tsglobal
Imports System.IO
Imports System.Windows.Forms
Imports Newtonsoft.Json
#Region "MainClass"

''' <summary>
''' Keeps its flags and RepOpts between calls, so one instance carries state from validation into
''' Calc. The private steps below read the flags directly instead of taking them as parameters.
''' </summary>
Public Class TS_CalculationEngine

    ''' <summary>
    ''' Work-code manager handed to TS_CalcPeriod.PreProccess. Test also uses it to attach work
    ''' codes to records that have none.
    ''' </summary>
    Private WorkCodeMan As TS_ProjectsManager
    ''' <summary>
    ''' Section key passed to mdlComune.GPS when the message text is built for virtual records that
    ''' end up in a valid pair.
    ''' </summary>
    Private languageSection As String = "CalculationEngine"
    ''' <summary>
    ''' Options read by the gap checks, RoundTotal, RoundRecordToTime and the night split.
    ''' MainValidationLoop replaces it with the period's CalcOptions, so Calc uses whatever period
    ''' was validated last.
    ''' </summary>
    Public Property RepOpts As TS_CalcOptions
    ''' <summary>
    ''' Gates every ApplyFlip call in MainValidationLoop. When False, records are paired by their
    ''' corrected actions as they stand.
    ''' </summary>
    Public Property CorrectionsEnabled As Boolean = False
    ''' <summary>
    ''' Copied into the shared TS_ProjectsManager.CalendarsEnabled before preprocessing. It decides
    ''' whether calendars and absences reach PreProccess, and it is one of the two conditions for
    ''' SequencialFlip.
    ''' </summary>
    Public Property CalendarsEnabled As Boolean = False
    ''' <summary>
    ''' Together with CalendarsEnabled, sends ApplyFlip to SequencialFlip on soft calendars or when
    ''' there is no timeline; otherwise CalendarFlip is used.
    ''' </summary>
    Public Property SequentialFlipEnabled As Boolean = False
    ''' <summary>
    ''' When True, partial flex is active from the first time point of the day and the timeline's
    ''' PartialFlexPoint entries are not added. When False, partial flex is switched off inside
    ''' calendar service windows and follows PartialFlexStart and PartialFlexStop points elsewhere.
    ''' </summary>
    Public Property PartialFlexibilityAllDay As Boolean = True
    Public Property CanUsePersonalRules As Boolean = False
    'FALSE Se in Presenza c'è anche del lavoro ordinario prendo tutta la presenza come lavoro ordinario
    'Solo se è in Lavoro ordinario o se nella presenza non c'è lavoro ordinario prendo i pezzi in presenza.
    'TRUE Prendo solo i pezzi in Presenza sommandoli anche a quelli di Lavoro ordinario
    Public Property BiasToSmallPresence As Boolean = True
    ''' <summary>
    ''' When False, AddPartialFlex books partial flex minutes as ordinary at once. When True, they
    ''' are held apart and CompensatePartialFlex settles them at the end of the day. Calc overrides
    ''' this value per day and restores it afterwards.
    ''' </summary>
    Public Property PartialFlexCorrectEOD As Boolean = False
    Public Property RemoveBreakFirst As Boolean = True
    ''' <summary>
    ''' Enables the first-record check that sets aside a leading uscita on a day before the period
    ''' start.
    ''' </summary>
    Public Property IncludeDayBeforeAndAfter = True
    ''' <summary>
    ''' When True, GetReportData writes the preprocessed period to a JSON file before validation.
    ''' </summary>
    Public Property SerializeResult As Boolean = False

    Public Event OnReportDayCalculation As WorkCodeFunctionEventHandler(Of TS_CalcPeriodDay, TS_WorkCode)

    ''' <summary>
    ''' Occurs when there is a presence start pairing identified.
    ''' </summary>
    Public Event OnPresenceStartPairing As WorkCodeFunctionEventHandler(Of TS_CalcPeriodDay, TS_Record)

    ''' <summary>
    ''' Works on a clone of the manager returned by GetManager(True), with default options until a
    ''' validation run replaces RepOpts.
    ''' </summary>
    Public Sub New()
        WorkCodeMan = TS_ProjectsManager.GetManager(True).Clone()
        RepOpts = New TS_CalcOptions
    End Sub

    Public Sub New(ByVal ProjMan As TS_ProjectsManager)
        WorkCodeMan = ProjMan
        RepOpts = New TS_CalcOptions
    End Sub

    ''' <summary>
    ''' Uses the given options as RepOpts, although MainValidationLoop still overwrites them with
    ''' each period's CalcOptions.
    ''' </summary>
    Public Sub New(ByVal _RepOpts As TS_CalcOptions, ByVal ProjMan As TS_ProjectsManager)
        RepOpts = _RepOpts
        WorkCodeMan = ProjMan
    End Sub

    Private Sub RaiseOnReportDayCalculation(ByVal RepDay As TS_CalcPeriodDay, ByVal WorkCode As TS_WorkCode)
        RaiseEvent OnReportDayCalculation(RepDay, WorkCode)
    End Sub

    Private Sub RaiseOnPresenceStartPairing(ByVal RepDay As TS_CalcPeriodDay, ByVal Record As TS_Record)
        RaiseEvent OnPresenceStartPairing(RepDay, Record)
    End Sub

    'DIVIDED means a dictionnary of records, divided by user.
    Public Function GetCorrectedRecordsDividedByUser(ByVal UserDeptSelection As DepartmentTree, ByVal ISel As IUserDept, ByVal DateStart As Date, ByVal DateEnd As Date, ByVal Directions As RecordDirections, ByVal ExtraInfo As RecordExtraInformation) As Dictionary(Of Integer, List(Of TS_Record))
        ' The private worker returns Object; with Divided True it returns the per-user dictionary,
        ' so this cast matches.
        Return CType(_GetCorrectedRecords(UserDeptSelection, ISel, DateStart, DateEnd, Directions, ExtraInfo, True), Dictionary(Of Integer, List(Of TS_Record)))
    End Function

    'NOT DIVIDED means a IEnumerable of records without reference to user
    Public Function GetCorrectedRecords(ByVal UserDeptSelection As DepartmentTree, ByVal ISel As IUserDept, ByVal DateStart As Date, ByVal DateEnd As Date, ByVal Directions As RecordDirections, ByVal ExtraInfo As RecordExtraInformation) As List(Of TS_Record)
        Return CType(_GetCorrectedRecords(UserDeptSelection, ISel, DateStart, DateEnd, Directions, ExtraInfo, False), List(Of TS_Record))
    End Function

    ''' <summary>
    ''' Validates one user's records in place. The same list passed in is corrected and returned,
    ''' and MainValidationLoop removes from it the virtual records that were not kept as pairs.
    ''' </summary>
    Public Function GetCorrectedRecords(ByVal User As telvetix.TS_User, ByVal Calendars As List(Of TS_Calendar), ByVal Absences As List(Of mdlData.UserSchedulesEx), ByRef Records As List(Of TS_Record), ByVal ReportOptions As telvetix.TS_CalcOptions) As List(Of TS_Record)
        ' The options given here go into the period, and MainValidationLoop then reads RepOpts
        ' from the period's CalcOptions.
        Dim CalcPeriod = New TS_CalcPeriod(User, Records, ReportOptions)
        ' Calendars and absences are passed only when calendars are enabled, so with the flag
        ' off, validation works without schedules. The work-code functions PreProccess runs read
        ' the same flag from the manager.
        TS_ProjectsManager.CalendarsEnabled = CalendarsEnabled
        CalcPeriod.PreProccess(Records, WorkCodeMan, If(CalendarsEnabled, Calendars, Nothing), If(CalendarsEnabled, Absences, Nothing))
        MainValidationLoop(CalcPeriod)
        Return Records
    End Function


    ''' <summary>
    ''' Re-runs validation on a period that already has records, without PreProccess. Records
    ''' lacking a work code first get a clone from WorkCodeMan.
    ''' </summary>
    Public Sub Test(ByRef CalcPeriod As TS_CalcPeriod)
        For Each Record In CalcPeriod.Records
            If Record.WorkCode Is Nothing Then Record.WorkCode = WorkCodeMan.GetWorkcode(Record.logCode).Clone(Record)
            ' Only service validity is tested, so a code valid just for presence is also marked
            ' InvalidWorkCode.
            If Record.WorkCode.ValidForService = False Then
                Record.ChangeRecordState(RecordStateUpdate.InvalidWorkCode)
            End If
        Next
        MainValidationLoop(CalcPeriod)
    End Sub

    ''' <summary>
    ''' Shared worker for both GetCorrectedRecords overloads. It loads records, calendars, absences
    ''' and rules for the whole selection once, then validates each user's list in place. It returns
    ''' the dictionary when Divided is set, otherwise one flat list in user order.
    ''' </summary>
    Private Function _GetCorrectedRecords(ByVal UserDeptSelection As DepartmentTree, ByVal ISel As IUserDept, ByVal DateStart As Date, ByVal DateEnd As Date, ByVal Directions As RecordDirections, ByVal ExtraInfo As RecordExtraInformation, Optional ByVal Divided As Boolean = True) As Object
        Dim Users As List(Of TS_User) = UserDeptSelection.GetUsers(ISel, False)
        ' Records are fetched over the range from GetCalcDateStart to GetCalcDateEnd, the same
        ' range later used for calendars and absences.
        Dim RecordsDivedByUser As Dictionary(Of Integer, List(Of TS_Record)) = UserDeptSelection.GetRecordsDividedByUser(ISel, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd), Directions, ExtraInfo)
        ' Calendars, absences and rules are filled for the whole selection before the per-user
        ' loop reads them with GetCalendars, GetAbsences and GetRules.
        UserDeptSelection.FillCalendars(ISel, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        UserDeptSelection.FillAbsences(ISel, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        UserDeptSelection.FillRules(ISel)
        Dim CorrectedRecords As New List(Of TS_Record)
        For Each U In Users
            Dim Calendars = UserDeptSelection.GetCalendars(U, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
            Dim Absences = UserDeptSelection.GetAbsences(U, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))

            ' Each user gets fresh options. They are loaded with that user's rules only when
            ' CanUsePersonalRules is set, otherwise with Nothing.
            Dim Opts As TS_CalcOptions = New TS_CalcOptions

            If CanUsePersonalRules Then
                Opts.LoadRule(UserDeptSelection.GetRules(U))
            Else
                Opts.LoadRule(Nothing)
            End If
            ' Users with no entry in the dictionary are skipped, so they are missing from the flat
            ' result and untouched in the dictionary.
            If RecordsDivedByUser.ContainsKey(U.idUser) Then
                Dim UserRecords As List(Of TS_Record) = RecordsDivedByUser(U.idUser)
                GetCorrectedRecords(U, Calendars, Absences, UserRecords, Opts)
                ' The per-user list was corrected in place, so the dictionary already holds the
                ' result; only the flat mode copies items out.
                If Divided = False Then
                    For Each Item In UserRecords
                        CorrectedRecords.Add(Item)
                    Next
                End If
            End If
        Next
        If Divided Then Return RecordsDivedByUser
        Return CorrectedRecords
    End Function

    ''' <summary>
    ''' Reads a period written by SerializeCalcPeriod. The settings must match the writer's so that
    ''' $id/$ref links and embedded type names resolve.
    ''' </summary>
    Public Shared Function DeSerializeCalcPeriod(ByVal path As String) As TS_CalcPeriod
        Dim Settings As New JsonSerializerSettings
        Settings.ReferenceLoopHandling = ReferenceLoopHandling.Serialize
        Settings.PreserveReferencesHandling = PreserveReferencesHandling.Objects
        ' With TypeNameHandling.All, Json.NET recreates the concrete types named in the file.
        Settings.TypeNameHandling = TypeNameHandling.All
        Return JsonConvert.DeserializeObject(Of TS_CalcPeriod)(File.ReadAllText(path), Settings)
    End Function

    ''' <summary>
    ''' Writes the period as JSON with object references preserved. Records shared between the
    ''' period and its days are stored once and linked by $ref.
    ''' </summary>
    Public Shared Sub SerializeCalcPeriod(ByVal _path As String, ByVal CalcPeriod As TS_CalcPeriod)
        Dim Settings As New JsonSerializerSettings
        Settings.ReferenceLoopHandling = ReferenceLoopHandling.Serialize
        Settings.PreserveReferencesHandling = PreserveReferencesHandling.Objects
        Settings.TypeNameHandling = TypeNameHandling.All
        Dim Json As String = JsonConvert.SerializeObject(CalcPeriod, Settings)
        Dim Folder As String = Path.GetDirectoryName(_path)
        ' File.WriteAllText does not create folders, so the target directory is created first.
        If Not Directory.Exists(Folder) Then
            Directory.CreateDirectory(Folder)
        End If
        File.WriteAllText(_path, Json)
    End Sub

    ''' <summary>
    ''' Builds and validates one user's period for the given dates. Only pairing happens here, so
    ''' Calc must be called on the result to produce totals.
    ''' </summary>
    Public Function GetReportData(ByVal User As TS_User, ByVal Calendars As List(Of TS_Calendar), ByVal Records As List(Of TS_Record), ByVal Absences As List(Of mdlData.UserSchedulesEx), ByVal DateStart As Date, ByVal DateEnd As Date, ByVal Opts As TS_CalcOptions) As TS_CalcPeriod
        Dim CalcPeriod As New TS_CalcPeriod(DateStart, DateEnd, User, Opts)
        CalcPeriod.Records = Records
        TS_ProjectsManager.CalendarsEnabled = CalendarsEnabled
        CalcPeriod.PreProccess(Records, WorkCodeMan, If(CalendarsEnabled, Calendars, Nothing), If(CalendarsEnabled, Absences, Nothing))
        ' The snapshot is taken after PreProccess and before validation, always to the same file
        ' name, so each call overwrites the previous one.
        If SerializeResult Then
            SerializeCalcPeriod(Path.Combine(CModule.tsglobal.Folder.App, "SerializedReports") & "\report_before.json", CalcPeriod)
        End If
        MainValidationLoop(CalcPeriod)
        Return CalcPeriod
    End Function

    ''' <summary>
    ''' Reads the user's calendars, absences and rules from a tree that has already been filled, as
    ''' the selection overload does before calling this.
    ''' </summary>
    Public Function GetReportData(ByRef DeptTree As DepartmentTree, ByVal Records As List(Of TS_Record), ByVal User As TS_User, ByVal DateStart As Date, ByVal DateEnd As Date) As TS_CalcPeriod
        Dim Calendars As List(Of TS_Calendar) = DeptTree.GetCalendars(User, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        Dim Absences As List(Of mdlData.UserSchedulesEx) = DeptTree.GetAbsences(User, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        Dim Opts As New TS_CalcOptions
        If CanUsePersonalRules Then
            Opts.LoadRule(DeptTree.GetRules(User))
        Else
            Opts.LoadRule(Nothing)
        End If
        Return GetReportData(User, Calendars, Records, Absences, DateStart, DateEnd, Opts)
    End Function

    ''' <summary>
    ''' Builds a period for every user in the selection. Users without records get an empty list and
    ''' so an empty period.
    ''' </summary>
    Public Function GetReportData(ByVal UserDeptSelection As DepartmentTree, ByVal ISel As IUserDept, ByVal DateStart As Date, ByVal DateEnd As Date) As Dictionary(Of TS_User, TS_CalcPeriod)
        Dim Result As New Dictionary(Of TS_User, TS_CalcPeriod)
        Dim Users As List(Of TS_User) = UserDeptSelection.GetUsers(False)
        ' Records here use DateStart and DateEnd as given, while calendars and absences use the
        ' range from GetCalcDateStart to GetCalcDateEnd.
        Dim RecordsDividedByUser As Dictionary(Of Integer, List(Of TS_Record)) = UserDeptSelection.GetRecordsDividedByUser(ISel, DateStart, DateEnd, RecordDirections.All, RecordExtraInformation.WorkCode)
        UserDeptSelection.FillCalendars(ISel, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        UserDeptSelection.FillAbsences(ISel, TS_CalcPeriod.GetCalcDateStart(DateStart), TS_CalcPeriod.GetCalcDateEnd(DateEnd))
        UserDeptSelection.FillRules(ISel)
        For Each U In Users
            Dim UserRecords As List(Of TS_Record) = If(RecordsDividedByUser.ContainsKey(U.idUser), RecordsDividedByUser(U.idUser), New List(Of TS_Record))
            ' Dictionary.Add throws if the same TS_User object appears twice in Users.
            Result.Add(U, GetReportData(UserDeptSelection, UserRecords, U, DateStart, DateEnd))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Replays a user's punches up to TimeToCheck to report whether the user is in service, only
    ''' present, or absent. ReturnEntrance receives the last entrata reached; when none is reached
    ''' it keeps the value the caller passed in.
    ''' </summary>
    Public Function IsUserInService(ByVal User As TS_User, ByVal TimeToCheck As DateTime, ByVal Records As List(Of TS_Record), ByVal Cals As List(Of TS_Calendar), ByVal Absences As List(Of mdlData.UserSchedulesEx), ByRef ReturnEntrance As TS_Record) As EUserCurrentState
        Dim ProjMan As TS_ProjectsManager = TS_ProjectsManager.GetManager(Nothing, False)
        Dim UserRecords As List(Of TS_Record) = Records.Where(Function(r)
                                                                  ' Side effect: every record in Records gets a fresh
                                                                  ' work code clone from the global manager, replacing
                                                                  ' any it had.
                                                                  r.WorkCode = ProjMan.GetWorkcode(r.logCode).Clone(r)
                                                                  ' Records whose work code fails CheckWorkCode for
                                                                  ' this user, or counts for neither service nor
                                                                  ' presence, are dropped.
                                                                  If Not ProjMan.CheckWorkCode(r.WorkCode, User) Then Return False
                                                                  Return r.WorkCode.ValidForService OrElse r.WorkCode.ValidForPresence
                                                              End Function).OrderBy(Function(r) r.Corrections.logTime).ToList
        Dim InPresence As Boolean = False
        Dim InService As Boolean = False
        For Index As Integer = 0 To UserRecords.Count - 1
            Dim Record As TS_Record = UserRecords(Index)
            ' Stops at the first record whose raw logTime is after TimeToCheck; actions are read
            ' from the corrected values.
            If Record.logTime > TimeToCheck Then Exit For
            ' An entrata switches on each flag its work code allows and an uscita switches it off,
            ' so service and presence are tracked separately. Example: a service entrata at 08:00,
            ' an uscita at 12:00 and a check at 10:00 give InService.
            Select Case Record.Corrections.logAction
                Case ts_directions.entrata
                    If Record.WorkCode.ValidForService Then InService = True
                    If Record.WorkCode.ValidForPresence Then InPresence = True
                    ' Keeps the latest entrata up to the cut-off, whether or not a later uscita
                    ' closed it.
                    ReturnEntrance = Record
                Case ts_directions.uscita
                    If Record.WorkCode.ValidForService Then InService = False
                    If Record.WorkCode.ValidForPresence Then InPresence = False
            End Select
        Next
        ' Service takes precedence, so a user with both flags set is reported InService.
        Select Case True
            Case InService
                Return EUserCurrentState.InService
            Case InPresence
                Return EUserCurrentState.InPresence
            Case Else
                Return EUserCurrentState.Absent
        End Select
    End Function

    ''' <summary>
    ''' Collects the run of records from Enumarator onward that fall on Day, or on the first
    ''' record's Day when Day is not given. Only virtual records and records valid for service are
    ''' kept. The run ends at the first record on another day, so only a contiguous block is found,
    ''' and Enumarator must be a valid index.
    ''' </summary>
    Private Function GetRecordsInDay(ByVal Enumarator As Integer, ByVal Records As IList(Of TS_Record), Optional ByVal Day As Date = Nothing) As List(Of TS_Record)
        Dim DayRecords As New List(Of TS_Record)
        Dim Record As TS_Record = Records(Enumarator)
        ' The optional Nothing default becomes Date.MinValue, which here means "use the first
        ' record's day".
        If Day = Date.MinValue Then Day = Record.Day
        While Record IsNot Nothing
            If Record.Day <> Day Then Exit While
            ' Records filtered out here do not end the run; only a change of Day does.
            If Record.RecordState = RecordSource.Virtual OrElse (Record.WorkCode IsNot Nothing AndAlso Record.WorkCode.ValidForService) Then
                DayRecords.Add(Record)
            End If
            Enumarator += 1
            ' Past the last index Record becomes Nothing, which ends the loop.
            Record = If(Enumarator > Records.Count - 1, Nothing, Records(Enumarator))
        End While
        Return DayRecords
    End Function

    ''' <summary>
    ''' Checks that the records' corrected actions start with the given sequence, comparing at most
    ''' sequence.Length records. Example: actions uscita then entrata, checked against (uscita,
    ''' entrata, uscita), return True when MustMatchAll is False and False when it is True. An empty
    ''' collection returns True unless MustMatchAll is set.
    ''' </summary>
    Private Function CheckSequence(ByVal Records As ICollection(Of TS_Record), ByVal MustMatchAll As Boolean, ByVal ParamArray sequence() As ts_directions) As Boolean
        Dim Position As Integer = 0
        Dim Length As Integer = sequence.Length
        For Each Record In Records
            If Record.Corrections.logAction <> sequence(Position) Then Return False
            Position += 1
            ' Records beyond the sequence length are never examined.
            If Position >= Length Then Exit For
        Next
        If MustMatchAll AndAlso Position < Length Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Pairs each not-yet-calculated entrata with a following uscita and stores each pair as a
    ''' TS_Presence on its day. Records are visited in list order; for each entrance candidate, an
    ''' inner scan walks later records until one closes the pair or the entrance is rejected. Every
    ''' decision goes through ChangeRecordState. Both loops skip records that are already
    ''' calculated, which keeps an uscita used by one pair from being reused. When Presence is
    ''' passed, it also receives every presence built.
    ''' </summary>
    Private Sub MainValidationLoop(ByVal CalcPeriod As TS_CalcPeriod, Optional ByRef Presence As List(Of TS_Presence) = Nothing)
        ' All gap checks and rounding below read RepOpts, so it must hold the period's options
        ' before any record is touched.
        RepOpts = CalcPeriod.CalcOptions
        Dim Records As List(Of TS_Record) = CalcPeriod.Records
        If Records.Count = 0 Then Exit Sub
        Dim RepDay As TS_CalcPeriodDay = Nothing
        Dim TimeLine As TS_TimeLine = Nothing
        Dim CollectPresence As Boolean = Presence IsNot Nothing
        Dim HasDay As Boolean = False
        Dim LastExitTime As Date? = Nothing
        For Index As Integer = 0 To Records.Count - 1
            ' A global stop flag aborts the run midway. Records already processed keep their new
            ' states, and the final clean-up of virtual records is skipped.
            If CModule.tsglobal.STOP_ALL Then Exit Sub
            Dim EntranceRecord As TS_Record = Records(Index)
            ' Before any pair is attempted, the first day is checked. If it lies before the period
            ' start and its records begin uscita, entrata, uscita, and the gap checks on the
            ' following records pass, the leading uscita is set to NoService.
            If Index = 0 And IncludeDayBeforeAndAfter Then
                Dim DayRecords As List(Of TS_Record) = GetRecordsInDay(Index, Records, Date.MinValue)
                If DayRecords.Count > 0 AndAlso DayRecords(0).Day < CalcPeriod.DateStart AndAlso CheckSequence(DayRecords, False, ts_directions.uscita, ts_directions.entrata, ts_directions.uscita) Then
                    Dim ValidSequence As Boolean = True
                    If DayRecords.Count > 1 Then
                        ValidSequence = IsValidMaximumTimeBetweenRecords(DayRecords(0), DayRecords(1)) And IsValidMinTimeBetweenRecords(DayRecords(0), DayRecords(1))
                    End If
                    If DayRecords.Count > 2 Then
                        ValidSequence = IsValidMaximumTimeBetweenRecords(DayRecords(1), DayRecords(2)) And IsValidMinTimeBetweenRecords(DayRecords(1), DayRecords(2))
                    End If
                    If ValidSequence Then
                        DayRecords(0).ChangeRecordState(RecordStateUpdate.NoService)
                    End If
                End If
            End If
            ' Records with action nessuna, or with a value outside ts_directions, take no part in
            ' pairing and keep their state.
            If EntranceRecord.logAction <> ts_directions.nessuna AndAlso [Enum].IsDefined(GetType(ts_directions), EntranceRecord.logAction) Then
                If CalcPeriod IsNot Nothing Then
                    ' TryGetValue sets RepDay to Nothing when the record's day is not in the
                    ' period, so HasDay guards every use of RepDay below.
                    CalcPeriod.Days.TryGetValue(EntranceRecord.Day, RepDay)
                    HasDay = RepDay IsNot Nothing
                End If
                ' Only records still NotCalculated can open a pair; exits already used by earlier
                ' pairs are skipped here.
                If EntranceRecord.Corrections.CalculationState = RecordCalculationState.NotCalculated Then
                    ' A virtual entrance at exactly the corrected time of the last accepted exit
                    ' is dropped, so a pair cannot restart at the instant the previous one ended.
                    If EntranceRecord.Corrections.logTime = LastExitTime AndAlso EntranceRecord.RecordState = RecordSource.Virtual Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                    Else
                        ' TimeLine is reassigned only when the record's day exists; otherwise it
                        ' keeps the value set for an earlier record.
                        If HasDay Then TimeLine = RepDay.TimeLine
                        If EntranceRecord.RecordState = RecordSource.Virtual Then
                            ' CheckVirtualRecordValid may mark the virtual entrance NoService.
                            ' When it returns Continue or exit, the entrance is skipped.
                            Dim EntranceFlow As ForFlow = CheckVirtualRecordValid(EntranceRecord, Nothing, Records, Index, TimeLine)
                            If EntranceFlow = ForFlow.Continue OrElse EntranceFlow = ForFlow.exit Then Continue For
                        End If
                        If EntranceRecord.Valid Then
                            ' A real record whose work code does not count as service cannot open
                            ' a pair.
                            If EntranceRecord.RecordState <> RecordSource.Virtual AndAlso Not EntranceRecord.WorkCode.ValidForService Then
                                EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                            Else
                                If CorrectionsEnabled Then
                                    ' ApplyFlip acts only when the entrance's corrected action is
                                    ' not entrata, and it may change the record's state before the
                                    ' action check below.
                                    ApplyFlip(EntranceRecord, Records, Nothing, TimeLine)
                                    ' If the flip left both this record and the next one Invalid,
                                    ' the next one is also listed on the day as invalid. The outer
                                    ' loop will skip it because it is no longer NotCalculated.
                                    If HasDay AndAlso EntranceRecord.Corrections.CalculationState = RecordCalculationState.Invalid AndAlso Index + 1 <= Records.Count - 1 AndAlso Records(Index + 1).Corrections.CalculationState = RecordCalculationState.Invalid Then
                                        RepDay.AddInvalidRecord(Records(Index + 1))
                                    End If
                                End If
                                ' After any flip, the record must carry the entrata corrected
                                ' action to open a pair; anything else is set to NoService and
                                ' listed as invalid.
                                If EntranceRecord.Corrections.logAction <> ts_directions.entrata Then
                                    EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                    If HasDay Then RepDay.AddInvalidRecord(EntranceRecord)
                                Else
                                    ' Only corrected records are rounded. RoundRecordToTime uses
                                    ' the in and out increments from RepOpts, anchored to the
                                    ' timeline.
                                    If EntranceRecord.RecordState = RecordSource.CorrectedRecord Then
                                        EntranceRecord.Corrections.logTime = RoundRecordToTime(EntranceRecord.Corrections.logTime, EntranceRecord.Corrections.logAction, TimeLine)
                                    End If
                                    ' Snaps the entrance to a nearby StartService point when it
                                    ' falls inside that point's alignment window.
                                    CalendarAlign(EntranceRecord, TimeLine)
                                    ' IndexOf is used instead of Index + 1 because the swap below
                                    ' can move records within the list.
                                    Dim StartIndex As Integer = Records.IndexOf(EntranceRecord) + 1
                                    For ExitIndex As Integer = StartIndex To Records.Count - 1
                                        If CModule.tsglobal.STOP_ALL Then Exit Sub
                                        Dim ExitRecord As TS_Record = Records(ExitIndex)
                                        ' Swap rule: when the candidate is an entrata and the next
                                        ' non-virtual record is an uscita with the same corrected
                                        ' time, the two trade places so the uscita is considered
                                        ' first. Example: an entrata at 12:00 listed before an
                                        ' uscita at 12:00; the uscita now closes the current
                                        ' entrance, and the 12:00 entrata opens the next pair.
                                        If ExitRecord.logAction = ts_directions.entrata AndAlso ExitIndex + 1 < Records.Count Then
                                            Dim Offset As Integer = 1
                                            ' Skips virtual records, but never moves past the last
                                            ' index.
                                            While ExitIndex + Offset < Records.Count - 1 AndAlso Records(ExitIndex + Offset).RecordState = RecordSource.Virtual
                                                Offset += 1
                                            End While
                                            If ExitRecord.Corrections.logTime = Records(ExitIndex + Offset).Corrections.logTime AndAlso Records(ExitIndex + Offset).logAction = ts_directions.uscita Then
                                                Dim Swap As TS_Record = Records(ExitIndex + Offset)
                                                Records(ExitIndex + Offset) = Records(ExitIndex)
                                                Records(ExitIndex) = Swap
                                                ExitRecord = Records(ExitIndex)
                                            End If
                                        End If
                                        ' A real candidate that does not count as service is set
                                        ' aside, and the scan goes on.
                                        If ExitRecord.RecordState <> RecordSource.Virtual AndAlso Not ExitRecord.WorkCode.ValidForService Then
                                            ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                        ElseIf ExitRecord.logAction <> ts_directions.nessuna AndAlso ExitRecord.Corrections.CalculationState = RecordCalculationState.NotCalculated AndAlso ExitRecord.Valid Then
                                            If ExitRecord.RecordState = RecordSource.Virtual Then
                                                ' A virtual exit needs a timeline. Without one, the
                                                ' entrance is listed as invalid and the scan stops.
                                                If TimeLine IsNot Nothing Then
                                                    ' Continue skips this candidate. Exit means the
                                                    ' entrance was rejected for exceeding the maximum
                                                    ' gap.
                                                    Dim ExitFlow As ForFlow = CheckVirtualRecordValid(EntranceRecord, ExitRecord, Records, ExitIndex, TimeLine)
                                                    If ExitFlow = ForFlow.Continue Then Continue For
                                                    If ExitFlow = ForFlow.exit Then
                                                        ' Virtual entrances are never listed on the day as
                                                        ' invalid, here or below.
                                                        If HasDay And EntranceRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(EntranceRecord)
                                                        Exit For
                                                    End If
                                                Else
                                                    If HasDay And EntranceRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(EntranceRecord)
                                                    Exit For
                                                End If
                                            End If
                                            ' For an exit candidate, ApplyFlip acts only when the
                                            ' candidate's corrected action is not uscita.
                                            If CorrectionsEnabled Then
                                                ApplyFlip(EntranceRecord, Records, ExitRecord, TimeLine)
                                            End If
                                            If ExitRecord.RecordState = RecordSource.CorrectedRecord Then
                                                ExitRecord.Corrections.logTime = RoundRecordToTime(ExitRecord.Corrections.logTime, ExitRecord.Corrections.logAction, TimeLine)
                                            End If
                                            ' A candidate too close to the entrance on the same
                                            ' day is dropped, and the scan looks further, so a
                                            ' double punch moments apart does not end the
                                            ' presence. Example: with a 2-minute minimum, an
                                            ' entrance at 08:00 and a candidate at 08:01 drop the
                                            ' candidate.
                                            If Not IsValidMinTimeBetweenRecords(ExitRecord, EntranceRecord) Then
                                                ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                If HasDay And ExitRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(ExitRecord)
                                            Else
                                                ' When the candidate is past the maximum gap, the
                                                ' entrance itself is rejected and the scan stops.
                                                If Not IsValidMaximumTimeBetweenRecords(ExitRecord, EntranceRecord) AndAlso EntranceRecord.Corrections.CalculationState = RecordCalculationState.NotCalculated Then
                                                    EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                    If HasDay And EntranceRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(EntranceRecord)
                                                    Exit For
                                                End If
                                                ' Aligns the exit to a nearby EndService point
                                                ' before its action is checked.
                                                CalendarAlign(EntranceRecord, TimeLine, ExitRecord)
                                                If ExitRecord.Corrections.logAction = ts_directions.uscita Then
                                                    ' Two virtual records pair only if they sit exactly
                                                    ' on timeline points allowed to create them; any
                                                    ' pair that includes a real record passes.
                                                    If ValidateVirutalPair(TimeLine, EntranceRecord, ExitRecord) Then
                                                        EntranceRecord.ChangeRecordState(RecordStateUpdate.ValidPair)
                                                        ExitRecord.ChangeRecordState(RecordStateUpdate.ValidPair)
                                                        ' Stored so that a virtual entrance at this exact
                                                        ' time is dropped later by the check at the top of
                                                        ' the loop.
                                                        LastExitTime = ExitRecord.Corrections.logTime
                                                        If EntranceRecord.RecordState = RecordSource.Virtual Then
                                                            ' Virtual records in a pair get a message built from
                                                            ' their corrected time and WriteAction.
                                                            EntranceRecord.Corrections.Message = mdlComune.GPS(languageSection, "RecordState", New Object() {EntranceRecord.Corrections.logTime.ToString("HH:mm"), EntranceRecord.WriteAction})
                                                        End If
                                                        If ExitRecord.RecordState = RecordSource.Virtual Then
                                                            ExitRecord.Corrections.Message = mdlComune.GPS(languageSection, "RecordState", New Object() {ExitRecord.Corrections.logTime.ToString("HH:mm"), ExitRecord.WriteAction})
                                                        End If
                                                        ' The same TS_Presence object goes into both the
                                                        ' optional collection and the day.
                                                        If HasDay Or CollectPresence Then
                                                            Dim NewPresence As New TS_Presence(EntranceRecord, ExitRecord)
                                                            If CollectPresence Then Presence.Add(NewPresence)
                                                            If HasDay Then RepDay.Presenses.Add(NewPresence)
                                                        End If
                                                        ' The scan ends at the first valid uscita, so each
                                                        ' entrance gets at most one pair.
                                                        Exit For
                                                    End If
                                                    ' A pair of virtual records not backed by the
                                                    ' timeline is discarded as a whole.
                                                    EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                    ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                    Exit For
                                                End If
                                                ' The candidate is a second entrata. If it falls on
                                                ' another day, the entrance is dropped rather than
                                                ' carried across days.
                                                If ExitRecord.Day <> EntranceRecord.Day Then
                                                    EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                    If HasDay And EntranceRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(EntranceRecord)
                                                    Exit For
                                                End If
                                                ' With BiasToSmallPresence, the earlier entrata is
                                                ' dropped, so the later one pairs with the following
                                                ' uscita and the presence is shorter.
                                                If BiasToSmallPresence Then
                                                    EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                    If HasDay And EntranceRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(EntranceRecord)
                                                    Exit For
                                                End If
                                                ' Without the bias, the second entrata is dropped
                                                ' and the scan keeps looking for an uscita for the
                                                ' first one, keeping the longer presence.
                                                ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                                If HasDay And ExitRecord.RecordState <> RecordSource.Virtual Then RepDay.AddInvalidRecord(ExitRecord)
                                            End If
                                        End If
                                    Next
                                    ' No exit was found for the entrance. A lone record in the
                                    ' whole list becomes SingleRecord; otherwise the entrance
                                    ' becomes NoService.
                                    If EntranceRecord.Corrections.CalculationState = RecordCalculationState.NotCalculated Then
                                        If Records.Count = 1 Then
                                            EntranceRecord.ChangeRecordState(RecordStateUpdate.SingleRecord)
                                        Else
                                            EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                                        End If
                                        ' Only corrected records are listed as invalid here, since
                                        ' virtual ones are removed below.
                                        If HasDay AndAlso EntranceRecord.RecordState = RecordSource.CorrectedRecord Then
                                            RepDay.AddInvalidRecord(EntranceRecord)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Virtual records that did not end up with the Pair calculation state are removed from the
        ' caller's list.
        Records.RemoveAll(Function(r) r.RecordState = RecordSource.Virtual And Not r.Corrections.CalculationState = RecordCalculationState.Pair)
    End Sub

    ''' <summary>
    ''' True when the two corrected times are at most MaxServiceFallOffMinutes apart, in either
    ''' order and across days. Example: with a maximum of 720, times of 08:00 and 21:00 are 780
    ''' minutes apart, so the result is False.
    ''' </summary>
    Private Function IsValidMaximumTimeBetweenRecords(ByVal Record_one As TS_Record, ByVal Record_two As TS_Record)
        Return Math.Abs((Record_one.Corrections.logTime - Record_two.Corrections.logTime).TotalMinutes) <= RepOpts.MaxServiceFallOffMinutes
    End Function
    ''' <summary>
    ''' Records on the same day must be at least MinTimeBetweenRecordsMinutes apart, in either
    ''' order; records on different days always pass. Example: with a minimum of 2, times of 08:00
    ''' and 08:01 on one day give False.
    ''' </summary>
    Private Function IsValidMinTimeBetweenRecords(ByVal Record_one As TS_Record, ByVal Record_two As TS_Record)
        Dim Minutes = (Record_one.Corrections.logTime - Record_two.Corrections.logTime).TotalMinutes
        If Record_one.Day = Record_two.Day Then
            Return Math.Abs(Minutes) >= RepOpts.MinTimeBetweenRecordsMinutes
        Else
            Return True
        End If
    End Function
#Region "Validators"

    ''' <summary>
    ''' For two virtual records, requires a StartService point at the entrance's exact time of day
    ''' and an EndService point at the exit's. Each point must have max_correction precision or no
    ''' punch required. A real record on either side makes the pair valid without these checks.
    ''' </summary>
    Private Function ValidateVirutalPair(ByVal CurrentValidTimeLine As TS_TimeLine, ByVal EntranceRecord As TS_Record, ByVal ExitRecord As TS_Record) As Boolean
        If EntranceRecord.RecordState = RecordSource.Virtual And ExitRecord.RecordState = RecordSource.Virtual Then
            Dim HasStart = False, HasEnd = False
            For Each TLPoint In CurrentValidTimeLine.TimePoints
                If HasStart = False Then
                    If TLPoint.Type = TimePointType.StartService Then
                        If TLPoint.Time = EntranceRecord.Corrections.logTime.TimeOfDay Then
                            If TLPoint.Precision = TimePrecision.max_correction Or TLPoint.PauseNoPunchReqiuerd = True Then
                                HasStart = True
                            End If
                        End If
                    End If
                End If
                If HasEnd = False Then
                    If TLPoint.Type = TimePointType.EndService Then
                        If TLPoint.Time = ExitRecord.Corrections.logTime.TimeOfDay Then
                            If TLPoint.Precision = TimePrecision.max_correction Or TLPoint.PauseNoPunchReqiuerd = True Then
                                HasEnd = True
                            End If
                        End If
                    End If
                End If
            Next
            Return (HasStart And HasEnd)
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Reads the day presences and RepOpts left by validation. All days are processed before any
    ''' week, because LoopWeeks works on each day's final totals.
    ''' </summary>
    Public Sub Calc(ByRef CalcPeriod As TS_CalcPeriod)
        If CalcPeriod IsNot Nothing Then
            Dim SaveCorrection = PartialFlexCorrectEOD
            For Each RepDay In CalcPeriod.Days.Values
                If RepDay.TimeLine IsNot Nothing Then
                    ' Days whose timeline has auto breaks hold partial flex apart until the end of
                    ' the day; days without a timeline use the configured value. The value is
                    ' restored once all weeks are done.
                    PartialFlexCorrectEOD = RepDay.Timeline.AutoBreakChunks.Count > 0
                Else
                    PartialFlexCorrectEOD = SaveCorrection
                End If
                CalculateTime(RepDay)
                RepDay.Observations.LoadMessagesFromRecords()
            Next
            LoopWeeks(CalcPeriod)
            PartialFlexCorrectEOD = SaveCorrection
        End If
    End Sub
#End Region

#Region "Report"


    ''' <summary>
    ''' Sets StartsDuringDay from the entrance time of day compared with the night window. Example:
    ''' a night from 22:00 to 06:00 crosses midnight, so 08:00 counts as day and 23:00 as night. A
    ''' night from 01:00 to 05:00 does not cross, so 08:00 is day because it is after 05:00. With
    ''' night hours off, the same window values are still compared using the non-crossing rule.
    ''' </summary>
    Private Sub SetPresenceStartDuringDay(ByRef Presence As TS_Presence)
        Dim StartTimeOfDay = Presence.EntranceRecord.Corrections.logTime.TimeOfDay
        With RepOpts
            Dim NightCrossesMidnight As Boolean = False
            If RepOpts.NightActive AndAlso .NightStart >= .NightEnd Then
                NightCrossesMidnight = True
            End If
            If NightCrossesMidnight Then
                Presence.StartsDuringDay = StartTimeOfDay < .NightStart AndAlso StartTimeOfDay > .NightEnd
            Else
                Presence.StartsDuringDay = StartTimeOfDay < .NightStart OrElse StartTimeOfDay > .NightEnd
            End If
        End With
    End Sub

    ''' <summary>
    ''' Applies weekly rules to each week in this order: books absences for weekly-flex days, moves
    ''' ordinary time above the weekly allowance to overtime, redistributes surplus ordinary time,
    ''' caps weekly overtime, and finally books still-missing day time as AbsenceNG until the weekly
    ''' total reaches WeekFlexibility.
    ''' </summary>
    Private Sub LoopWeeks(ByRef CalcPeriod As TS_CalcPeriod)
        Dim Straodinario = 0
        For Each Week In CalcPeriod.Weeks.Values
            Dim FlexOrdinayWeek As Integer = 0
            ' Both running totals restart at the start of each week.
            Straodinario = 0
            For Each Day In Week.Days
                ' CalculateAbsencesOnDay skips weekly-flex days, so their absences are booked
                ' here. Once one TuttoGiorno absence has been counted, further TuttoGiorno entries
                ' are skipped, but partial ones still add.
                If Day IsNot Nothing AndAlso Day.TimeLine IsNot Nothing AndAlso Day.TimeLine.Flexibility = TimeFlexibility.full_weekly Then
                    For Each Absence In Day.CalculatedAbsences
                        If Day.DayCompleteJustifed = False OrElse Absence.type <> mdlData.DayTypeExSched.TuttoGiorno Then
                            Day.AbsenceG += Absence.Amount
                            Day.DayCompleteJustifed = Day.DayCompleteJustifed OrElse Absence.type = mdlData.DayTypeExSched.TuttoGiorno
                        End If
                    Next
                    ' The week's running ordinary total starts from these absences, and
                    ' HandleFlexableWeek then adds ordinary time day by day.
                    FlexOrdinayWeek += Day.AbsenceG
                End If
            Next
            For Each Day In Week.Days
                If Day IsNot Nothing AndAlso Day.TimeLine IsNot Nothing Then
                    ' FlexOrdinayWeek is passed ByRef and keeps growing across days, so each day
                    ' is judged against the total of itself and the days before it.
                    HandleFlexableWeek(Day, FlexOrdinayWeek)
                End If
            Next
            RedistributeWeekFlexabilityOrdinaryTime(Week)
            For Each Day In Week.Days
                If Day IsNot Nothing AndAlso Day.TimeLine IsNot Nothing Then
                    ' Overtime is capped cumulatively in day order, so later days in the week lose
                    ' minutes first.
                    HandleOverTimeWeekOverFlow(Day, Straodinario)
                End If
            Next
            For Each Day In Week.Days
                If Day IsNot Nothing AndAlso Day.TimeLine IsNot Nothing Then
                    ' Residual is the distance between the weekly running total and the week
                    ' allowance, recomputed per day as missing minutes are booked. Example: an
                    ' allowance of 2400 and a running total of 2300 give a residual of 100. A day
                    ' expecting 480 with 420 of ordinary time plus absence gets 60 of AbsenceNG,
                    ' and the next day sees a residual of 40.
                    Dim residual = Math.Abs(FlexOrdinayWeek - Day.TimeLine.WeekFlexibility)
                    If Day.TimeLine.Flexibility = TimeFlexibility.full_weekly AndAlso residual > 0 Then
                        ' Missing is how far the day's ordinary time plus justified absence falls
                        ' short of its expected value; days at or above that value get nothing.
                        Dim missing = Day.DayAbsenceValue_ForWeeklyFlexibilityOnly - (Day.OrdinaryTotal + Day.AbsenceG)

                        If missing > 0 Then
                            If residual >= missing Then
                                Day.AbsenceNG += missing
                                FlexOrdinayWeek += missing
                            Else
                                Day.AbsenceNG += residual
                                FlexOrdinayWeek += residual
                            End If
                        End If
                    End If
                End If
            Next

        Next
    End Sub
    ''' <summary>
    ''' For weekly-flex days with redistribution on, moves ordinary time from days above their
    ''' expected value to days below it. The first lap strips each surplus into a day pool and a
    ''' night pool; the second lap fills short days from those pools, day pool first. The loop runs
    ''' at most two laps, and anything left in the pools is only logged.
    ''' </summary>
    Private Sub RedistributeWeekFlexabilityOrdinaryTime(ByVal Week As TS_CalcPeriodWeek)
        Dim Calculate As Boolean = False
        Dim OrdinaryOverTimeLeftDay As Integer = 0
        Dim OrdinaryOverTimeLeftNight As Integer = 0
        Dim firstLap As Boolean = True
        ' A second lap runs only if some day qualified and the first lap left minutes in the
        ' pools.
        While firstLap Or OrdinaryOverTimeLeftDay + OrdinaryOverTimeLeftNight > 0
            For Each Day In Week.Days
                If Day IsNot Nothing AndAlso Day.TimeLine IsNot Nothing AndAlso Day.TimeLine.Flexibility = TimeFlexibility.full_weekly AndAlso Day.TimeLine.WeekFlexibilityRedistributeOrdinaryTime Then
                    Calculate = True
                    ' Example: an expected value of 480 with 500 of ordinary time and no absence
                    ' gives a surplus of 20. It is taken from Ordinary_Day first when the day does
                    ' not start during the day, and from Ordinary_Night first when it does.
                    If Day.OrdinaryTotal + Day.AbsenceG > Day.DayAbsenceValue_ForWeeklyFlexibilityOnly Then
                        Dim ValueToDistribute = Day.OrdinaryTotal + Day.AbsenceG - Day.DayAbsenceValue_ForWeeklyFlexibilityOnly
                        If Day.StartsDuringDay Then
                            RemoveFromFirstValueThenSecond(Day.Ordinary_Night, Day.Ordinary_Day, ValueToDistribute, OrdinaryOverTimeLeftNight, OrdinaryOverTimeLeftDay)
                        Else
                            RemoveFromFirstValueThenSecond(Day.Ordinary_Day, Day.Ordinary_Night, ValueToDistribute, OrdinaryOverTimeLeftDay, OrdinaryOverTimeLeftNight)
                        End If
                    ElseIf firstLap = False AndAlso OrdinaryOverTimeLeftDay + OrdinaryOverTimeLeftNight > 0 Then
                        ' On the second lap, a short day takes from the day pool up to its
                        ' expected value minus its night ordinary time, then from the night pool
                        ' if it is still short. Example: expected 480, day ordinary 450, night 0
                        ' and a pool of 20 give Ordinary_Day 470, and the pool empties.
                        Dim Absence = Day.DayAbsenceValue_ForWeeklyFlexibilityOnly - (Day.OrdinaryTotal + Day.AbsenceG)
                        If Absence >= 1 Then
                            Dim TempBin = 0
                            AddUpTo(Day.Ordinary_Day, OrdinaryOverTimeLeftDay, Day.DayAbsenceValue_ForWeeklyFlexibilityOnly - Day.Ordinary_Night, TempBin)
                            Absence -= TempBin
                            If Absence >= 1 Then
                                AddUpTo(Day.Ordinary_Night, OrdinaryOverTimeLeftNight, Day.DayAbsenceValue_ForWeeklyFlexibilityOnly - Day.Ordinary_Day, TempBin)
                            End If
                        End If
                    End If
                End If
            Next
            ' Ends after the first lap when no day qualified, and always after the second.
            If Calculate = False OrElse firstLap = False Then Exit While
            firstLap = False
        End While
        ' Leftover pool minutes are reported through WriteLog and are not booked to any day.
        If OrdinaryOverTimeLeftDay > 0 OrElse OrdinaryOverTimeLeftNight > 0 Then
            Dim Obs = Week.Days.FirstOrDefault(Function(x) x IsNot Nothing)
            If Obs IsNot Nothing Then
                CModule.tsglobal.WriteLog(String.Format("[CALCULATION ERROR] userID: {0} week number: {1} (~{2}) redistribution left behind ordinary time", Obs.User.idUser, Obs.Week.WeekNumber, Obs.Day.ToString("yyy/MM/dd")), False)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Adds the day's ordinary time to the weekly running total, then moves to overtime only the
    ''' part that pushes the total past WeekFlexibility. Example: with an allowance of 2400 and 2300
    ''' before a day with 480 of ordinary time, the total reaches 2780, so 380 moves to overtime and
    ''' the total drops back to 2400.
    ''' </summary>
    Private Sub HandleFlexableWeek(ByRef RepDay As TS_CalcPeriodDay, ByRef FlexOrdinayWeek As Integer)
        If RepDay.TimeLine.Flexibility = TimeFlexibility.full_weekly Then
            FlexOrdinayWeek += RepDay.Ordinary_Day + RepDay.Ordinary_Night
            ' A day justified in full keeps no ordinary time: all of it moves to overtime and is
            ' taken back out of the weekly total.
            If RepDay.DayCompleteJustifed Then
                Dim ValueRemove = RepDay.Ordinary_Night + RepDay.Ordinary_Day
                RemoveFromFirstValueThenSecond(RepDay.Ordinary_Night, RepDay.Ordinary_Day, ValueRemove, RepDay.Overtime_Night, RepDay.OverTime_Day)
                FlexOrdinayWeek -= ValueRemove
            ElseIf FlexOrdinayWeek > RepDay.TimeLine.WeekFlexibility Then
                Dim ValueToRemove = (FlexOrdinayWeek - RepDay.TimeLine.WeekFlexibility)

                ' The removal order follows StartsDuringDay: a presence that starts during the day
                ' loses night ordinary time first, otherwise day ordinary time goes first. The
                ' caps below follow the same pattern.
                If RepDay.StartsDuringDay Then
                    RemoveFromFirstValueThenSecond(RepDay.Ordinary_Night, RepDay.Ordinary_Day, ValueToRemove, RepDay.Overtime_Night, RepDay.OverTime_Day)
                Else
                    RemoveFromFirstValueThenSecond(RepDay.Ordinary_Day, RepDay.Ordinary_Night, ValueToRemove, RepDay.OverTime_Day, RepDay.Overtime_Night)
                End If
                FlexOrdinayWeek -= ValueToRemove
            End If

        End If
    End Sub
    ''' <summary>
    ''' Adds the day's overtime to the weekly running total and moves whatever exceeds
    ''' MaxOverTimeWeek into the discarded buckets; a negative cap turns the check off. Example:
    ''' with a cap of 600, 550 from earlier days and 120 today, the total is 670, so 70 is discarded
    ''' and the total returns to 600.
    ''' </summary>
    Private Sub HandleOverTimeWeekOverFlow(ByRef RepDay As TS_CalcPeriodDay, ByRef WeekStraodinario As Integer)
        WeekStraodinario += RepDay.OverTime_Day + RepDay.Overtime_Night
        If RepDay.TimeLine.MaxOverTimeWeek >= 0 AndAlso WeekStraodinario > RepDay.TimeLine.MaxOverTimeWeek Then
            Dim ValueToRemove = (WeekStraodinario - RepDay.TimeLine.MaxOverTimeWeek)
            'lascio fuori lo straordinario notturno per poterlo maggiorare dopo
            If RepDay.StartsDuringDay Then
                RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.OverTime_Day, ValueToRemove, RepDay.DiscardedOverTimeNightTime, RepDay.DiscardedOverTimeDayTime)
            Else
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.Overtime_Night, ValueToRemove, RepDay.DiscardedOverTimeDayTime, RepDay.DiscardedOverTimeNightTime)
            End If
            ' The running total is reduced by the removed amount, so later days are measured
            ' against the capped value.
            WeekStraodinario -= ValueToRemove
        End If
    End Sub
    ''' <summary>
    ''' Daily cap on overtime; the excess moves to the discarded buckets. Example: a cap of 120 with
    ''' 100 day and 50 night overtime discards 30; for a presence starting during the day it comes
    ''' from night, leaving 20 night overtime.
    ''' </summary>
    Private Sub HandleOverTimeMaxOverFlow(ByRef RepDay As TS_CalcPeriodDay)
        If RepDay.TimeLine IsNot Nothing AndAlso RepDay.TimeLine.MaxOverTimeDay >= 0 AndAlso ((RepDay.OverTime_Day + RepDay.Overtime_Night) > RepDay.TimeLine.MaxOverTimeDay) Then
            Dim ValueToRemove = (RepDay.OverTime_Day + RepDay.Overtime_Night - RepDay.TimeLine.MaxOverTimeDay)

            'lascio fuori lo straordinario notturno per poterlo maggiorare dopo
            If RepDay.StartsDuringDay Then
                RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.OverTime_Day, ValueToRemove, RepDay.DiscardedOverTimeNightTime, RepDay.DiscardedOverTimeDayTime)
            Else
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.Overtime_Night, ValueToRemove, RepDay.DiscardedOverTimeDayTime, RepDay.DiscardedOverTimeNightTime)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Computes one day's totals. It builds time points from the night window, each presence and
    ''' the timeline, sorts them, and walks them once in GenerateTotals. It then applies auto
    ''' breaks, partial flex, absences, rounding and the daily overtime cap, in that order.
    ''' AbsenceNG is recomputed from calendar time near the end, so only calendar time, ordinary
    ''' time and AbsenceG decide its value for the day.
    ''' </summary>
    Private Sub CalculateTime(ByRef RepDay As TS_CalcPeriodDay)
        Dim TPList As New LinkedList(Of TS_TimePoint)
        Dim FirstNode As LinkedListNode(Of TS_TimePoint)
        Dim TimePoints As New List(Of telvetix.TS_TimePoint)

        ' Night switching points are added only when night hours are active; otherwise every chunk
        ' counts as day time.
        If RepOpts.NightActive Then
            Dim StartNight As TimeSpan = RepOpts.NightStart
            Dim EndNight As TimeSpan = RepOpts.NightEnd
            ' EndTime is a night boundary one day later, so presences ending after midnight (times
            ' over 24 hours) still get a day/night switch. Example: a night from 22:00 to 06:00
            ' gives points at 22:00 night, 06:00 day and 30:00 day, plus 00:00 night because start
            ' is after end. Sorted, 00:00 to 06:00 and 22:00 to 30:00 are night.
            Dim EndTime As TimeSpan = If(EndNight > StartNight, StartNight.Add(New TimeSpan(24, 0, 0)), EndNight.Add(New TimeSpan(24, 0, 0)))
            'Gestione inizio ciclo notte

            TimePoints.Add(New TS_TimePoint() With {.Time = StartNight, .Type = telvetix.TimePointType.StartNightHours})
            TimePoints.Add(New TS_TimePoint() With {.Time = EndNight, .Type = telvetix.TimePointType.StartDayHours})
            TimePoints.Add(New TS_TimePoint() With {.Time = EndTime, .Type = telvetix.TimePointType.StartDayHours})
            If StartNight > EndNight Then
                TimePoints.Add(New TS_TimePoint() With {.Time = New TimeSpan(0, 0, 0), .Type = telvetix.TimePointType.StartNightHours})
            End If


        End If


        ' Each presence adds two Record points that toggle service on and off in GenerateTotals.
        ' An exit on the next day is placed past 24 hours so it sorts after its entrance.
        ' StartsDuringDay is also set on each presence here.
        For Each Presence In RepDay.Presenses
            Dim StartTime = Presence.EntranceRecord.Corrections.logTime.TimeOfDay
            Dim StopTIme = If(Presence.ExitInNextDay, Presence.ExitRecord.Corrections.logTime.TimeOfDay + TimeSpan.FromDays(1), Presence.ExitRecord.Corrections.logTime.TimeOfDay)
            TimePoints.Add(New TS_TimePoint With {.Time = StartTime, .Type = TimePointType.Record})
            TimePoints.Add(New TS_TimePoint With {.Time = StopTIme, .Type = TimePointType.Record})
            SetPresenceStartDuringDay(Presence)
        Next

        If RepDay.TimeLine IsNot Nothing Then
            TimePoints.AddRange(RepDay.TimeLine.TimePoints)
            ' The timeline's partial-flex start and stop points are added only when partial flex
            ' is not active all day.
            If PartialFlexibilityAllDay = False Then
                For Each PItem As TS_TimeTableTimePoint In RepDay.Timeline.TimePoints
                    If PItem.PartialFlexPoint IsNot Nothing Then
                        TimePoints.Add(PItem.PartialFlexPoint)
                    End If
                Next
            End If
        End If
        ' Points are sorted by time and, at equal times, by the numeric order of TimePointType.
        ' That enum order decides, for instance, whether a Record point is handled before a
        ' StartService point at the same minute.
        TimePoints = TimePoints.OrderBy(Function(x) x.Time).ThenBy(Function(x) x.Type).ToList


        ' The linked list is walked once from its first node; with no points, FirstNode is Nothing
        ' and GenerateTotals charges no chunks.
        TimePoints.ForEach(Sub(t) TPList.AddLast(t))
        FirstNode = TPList.First

        ' Fills the service, ordinary, overtime, flex, calendar and absence counters in one pass.
        GenerateTotals(RepDay, FirstNode) 'PASS 1
        ' Without a timeline there is no calendar to split against, so only the service counters
        ' remain and ordinary and overtime are cleared.
        If RepDay.Timeline Is Nothing Then
            RepDay.OverTime_Day = 0
            RepDay.Overtime_Night = 0
            RepDay.Ordinary_Day = 0
            RepDay.Ordinary_Night = 0
        End If
        If RepDay.Timeline IsNot Nothing AndAlso RepDay.Timeline.AutoBreakChunks.Count > 0 Then
            'Not reqquired in Full flex, like daily shift flex. Everything is irrelivant, there are no breaks if you are flexibile
            HandleAutoBreaks(RepDay)
        End If

        ' Partial flex is settled after auto breaks, since SR breaks can draw on partial flex
        ' minutes.
        CompensatePartialFlex(RepDay)


        CalculateAbsencesOnDay(RepDay)
        GenarateFlexService(RepDay)
        ' Weekly-flex days are left to LoopWeeks, which handles ordinary time against the week
        ' rather than the day.
        If RepDay.TimeLine IsNot Nothing AndAlso RepDay.TimeLine.Flexibility <> TimeFlexibility.full_weekly Then
            CompensateAbsenceOverflow(RepDay)
        End If

        ' Rounding runs after breaks and absences, so it applies to the final day/night split.
        RoundDay(RepDay)
        ' Non-justified absence is the calendar time covered by neither ordinary time nor
        ' justified absence, never below zero. Example: calendar time 480, ordinary 400 and
        ' absence 60 give 20.
        RepDay.AbsenceNG = RepDay.CalandarTime - RepDay.OrdinaryTotal - RepDay.AbsenceG
        If RepDay.AbsenceNG < 0 Then RepDay.AbsenceNG = 0
        ' The daily overtime cap runs last, after rounding, so discarded minutes are counted on
        ' rounded values.
        HandleOverTimeMaxOverFlow(RepDay)
    End Sub
    ''' <summary>
    ''' Adds minutes as ordinary until OrdinaryTotal reaches MaxCalendar, and books the rest as
    ''' overtime inside service, in the night or day buckets. Example: with a cap of 420 and 400
    ''' ordinary, adding 60 puts 20 into ordinary and 40 into overtime.
    ''' </summary>
    Private Sub AddOrdinaryTimeWithConditions(ByRef RepDay As TS_CalcPeriodDay, ByVal MaxCalendar As Integer, ByVal ValueToAdd As Integer, ByVal IsNightActive As Boolean)
        If ValueToAdd = 0 Then Exit Sub
        Dim Overflow = RepDay.OrdinaryTotal + ValueToAdd - MaxCalendar
        Dim ValueGoneIn = If(Overflow < 0, ValueToAdd, ValueToAdd - Overflow)
        Overflow = If(Overflow < 0, 0, Overflow)

        If IsNightActive Then
            RepDay.Ordinary_Night += ValueGoneIn
            RepDay.OverTime_Night_InsideService += Overflow
            RepDay.Overtime_Night += Overflow
        Else
            RepDay.Ordinary_Day += ValueGoneIn
            RepDay.OverTime_Day_InsideService += Overflow
            RepDay.OverTime_Day += Overflow
        End If
    End Sub
    ''' <summary>
    ''' Walks the sorted points once. The minutes between two points are charged according to the
    ''' state left by the earlier point, and only then does the current point change the state.
    ''' Record points toggle IsWorkingService, while the timeline's StartService and EndService
    ''' points toggle IsWorkingPresence. The four combinations mean: present inside the calendar
    ''' (ordinary), present outside it (flex, partial flex, then overtime), calendar without
    ''' presence (absence), and neither (nothing).
    ''' </summary>
    Private Sub GenerateTotals(ByRef RepDay As TS_CalcPeriodDay, ByVal Node As LinkedListNode(Of TS_TimePoint))
        Dim IsWorkingService As Boolean = False
        Dim IsWorkingPresence As Boolean = False
        ' Partial flex starts switched on when it is allowed all day.
        Dim IsPartialFlexActive As Boolean = PartialFlexibilityAllDay
        Dim IsOvertimeNightActive As Boolean = False
        Dim IsFlexBreakRegistered As Boolean = False
        Dim PreviousTimePoint As TS_TimePoint = Nothing
        Dim ServiceBreakDayTime As Integer = 0
        Dim ServiceBreakNightTime As Integer = 0
        Dim PresenceBreakDayTime As Integer = 0
        Dim PresenceBreakNightTime As Integer = 0
        Dim FlexBreakRegistered As TS_FlexBreak = Nothing
        Dim NoBreakEnforced As Boolean = False
        Dim ServiceTimeInDay As Integer = 0
        ' Timeline totals are computed first because TotalService caps ordinary time for the whole
        ' day. Calendar time starts at FullFlexMax, except on weekly-flex days.
        If RepDay.TimeLine IsNot Nothing Then
            'generate service totals
            RepDay.TimeLine.CalculateTotals()
            ServiceTimeInDay = RepDay.TimeLine.TotalService
            RepDay.CalandarTime += If(RepDay.TimeLine.Flexibility = TimeFlexibility.full_weekly, 0, RepDay.FullFlexMax)
        End If
        While Node IsNot Nothing
            Dim TimePoint = Node.Value

            ' The first point has no predecessor, so nothing is charged before it.
            Dim Chunkength As Integer = 0
            If PreviousTimePoint IsNot Nothing Then
                Chunkength = Math.Abs((TimePoint.Time - PreviousTimePoint.Time).TotalMinutes)
            End If
            If IsWorkingService Then
                AddServiceTIme(RepDay, Chunkength, IsOvertimeNightActive)
                ' Present inside a calendar window: the minutes count as calendar time and
                ' normally as ordinary.
                If IsWorkingPresence Then
                    RepDay.CalandarTime += Chunkength
                    ' With a flex break in this window, service minutes are counted until they
                    ' exceed MinService. At that moment the break is settled once, and
                    ' NoBreakEnforced stops further deductions until EndService.
                    If IsFlexBreakRegistered And NoBreakEnforced = False Then

                        ServiceBreakDayTime += If(IsOvertimeNightActive, 0, Chunkength)
                        ServiceBreakNightTime += If(IsOvertimeNightActive = True, Chunkength, 0)
                        If NoBreakEnforced = False AndAlso ServiceBreakDayTime + ServiceBreakNightTime > FlexBreakRegistered.MinService.TotalMinutes Then
                            NoBreakEnforced = True
                            ' AutoBreak deducts the break without a punch. The break length, minus
                            ' time already spent away inside this window, is taken from this
                            ' chunk; if the chunk is too short, the rest comes from ordinary
                            ' minutes already booked in the window. Example: a 30-minute break
                            ' with MinService 360 and one 540-minute chunk from 08:00 to 17:00
                            ' puts 510 into ordinary.
                            If FlexBreakRegistered.AutoBreak Then
                                Dim Pause = FlexBreakRegistered.BreakDuration.TotalMinutes
                                Pause -= (PresenceBreakDayTime + PresenceBreakNightTime)
                                If Pause < 0 Then Pause = 0

                                If Chunkength >= Pause Then
                                    Chunkength = Math.Abs(Chunkength - Pause)
                                    AddOrdinaryTimeWithConditions(RepDay, ServiceTimeInDay, Chunkength, IsOvertimeNightActive)
                                Else
                                    ' The whole chunk is absorbed by the break, and the rest of
                                    ' the pause is taken from the window's earlier service
                                    ' minutes: day first when the day starts during the day,
                                    ' otherwise night first.
                                    Pause -= Chunkength
                                    Dim TakenDay, TakenNight As Integer
                                    If RepDay.StartsDuringDay Then
                                        RemoveFromFirstValueThenSecond(ServiceBreakDayTime, ServiceBreakNightTime, CInt(Pause), TakenDay, TakenNight)
                                    Else
                                        RemoveFromFirstValueThenSecond(ServiceBreakNightTime, ServiceBreakDayTime, CInt(Pause), TakenNight, TakenDay)
                                    End If
                                    RepDay.Ordinary_Day -= TakenDay
                                    RepDay.Ordinary_Night -= TakenNight
                                End If
                            Else
                                AddOrdinaryTimeWithConditions(RepDay, ServiceTimeInDay, Chunkength, IsOvertimeNightActive)
                            End If
                        Else
                            AddOrdinaryTimeWithConditions(RepDay, ServiceTimeInDay, Chunkength, IsOvertimeNightActive)
                        End If
                    Else
                        AddOrdinaryTimeWithConditions(RepDay, ServiceTimeInDay, Chunkength, IsOvertimeNightActive)
                    End If
                Else
                    ' Present outside the calendar: minutes first fill the unused full-flex
                    ' allowance, then partial flex if it is active, and only the remainder becomes
                    ' overtime.
                    Dim ToAdd = Chunkength
                    ' Full flex is used only while FlexServiceUsed is below FullFlexMax, and
                    ' CompensateFlexService returns the part that does not fit.
                    If RepDay.FullFlexMax > 0 AndAlso RepDay.FlexServiceUsed < RepDay.FullFlexMax AndAlso ToAdd > 0 Then
                        ToAdd = CompensateFlexService(RepDay, ToAdd, IsOvertimeNightActive)
                    End If
                    ' Partial flex then takes what is left, and its return value becomes the
                    ' overtime.
                    If IsPartialFlexActive And RepDay.IsPartialFlexMaxed = False Then
                        ToAdd = AddPartialFlex(RepDay, ToAdd, IsOvertimeNightActive, ServiceTimeInDay)
                    End If
                    If ToAdd > 0 Then
                        If IsOvertimeNightActive Then
                            RepDay.Overtime_Night += ToAdd
                        Else
                            RepDay.OverTime_Day += ToAdd
                        End If
                    End If

                End If

            Else
                ' Calendar window without presence: the minutes count as calendar time, and as
                ' absence, or as break time when a flex break is registered.
                If IsWorkingPresence And IsWorkingService = False Then
                    If IsFlexBreakRegistered Then
                        PresenceBreakDayTime += If(IsOvertimeNightActive, 0, Chunkength)
                        PresenceBreakNightTime += If(IsOvertimeNightActive = True, Chunkength, 0)
                    Else
                        RepDay.AbsenceNG += Chunkength
                    End If
                    RepDay.CalandarTime += Chunkength
                End If

            End If
            ' State changes happen only after the chunk before this point has been charged.
            Select Case TimePoint.Type
                Case TimePointType.StartService
                    IsWorkingPresence = True
                    If PartialFlexibilityAllDay = False Then
                        IsPartialFlexActive = False
                    End If
                    ' The cast relies on StartService points coming from the timeline as
                    ' TS_TimeTableTimePoint.
                    If CType(TimePoint, TS_TimeTableTimePoint).HasFlexBreak Then
                        IsFlexBreakRegistered = True
                        FlexBreakRegistered = CType(TimePoint, TS_TimeTableTimePoint).FlexBreak
                    End If

                Case TimePointType.EndService
                    IsWorkingPresence = False
                    If IsFlexBreakRegistered Then
                        ' At the end of a window with a flex break, the break length leaves
                        ' calendar time, and only time away beyond the break becomes AbsenceNG.
                        ' Example: a 30-minute break with 45 minutes away in the window gives 15
                        ' minutes of AbsenceNG.
                        RepDay.CalandarTime -= CInt(FlexBreakRegistered.BreakDuration.TotalMinutes)
                        Dim Offset = (PresenceBreakDayTime + PresenceBreakNightTime) - FlexBreakRegistered.BreakDuration.TotalMinutes
                        RepDay.AbsenceNG += CInt(If(Offset >= 0, Offset, 0))
                    End If
                    ' Break counters belong to one calendar window and are cleared at its end.
                    PresenceBreakDayTime = 0
                    PresenceBreakNightTime = 0
                    ServiceBreakDayTime = 0
                    ServiceBreakNightTime = 0
                    NoBreakEnforced = False
                    FlexBreakRegistered = Nothing
                    IsFlexBreakRegistered = False

                    ' Outside calendar windows, partial flex is active again only for partial
                    ' timelines with a positive MaxPartialFlexibility.
                    If PartialFlexibilityAllDay = False Then
                        IsPartialFlexActive = (RepDay.TimeLine.Flexibility = TimeFlexibility.partial And RepDay.TimeLine.MaxPartialFlexibility > 0)

                    End If
                Case TimePointType.PartialFlexStart
                    IsPartialFlexActive = True
                Case TimePointType.PartialFlexStop
                    IsPartialFlexActive = False

                Case TimePointType.Record
                    IsWorkingService = Not IsWorkingService

                Case TimePointType.StartNightHours
                    IsOvertimeNightActive = True
                Case TimePointType.StartDayHours
                    IsOvertimeNightActive = False

            End Select


            PreviousTimePoint = TimePoint
            Node = Node.Next
        End While

        ' Full-flex allowance not reached by time outside the calendar becomes non-justified
        ' absence, except on weekly-flex days.
        If RepDay.TimeLine IsNot Nothing Then
            Dim UnusedFullFlex = If(RepDay.FullFlexMax - RepDay.FlexServiceUsed > 0, RepDay.FullFlexMax - RepDay.FlexServiceUsed, 0)
            If RepDay.TimeLine.Flexibility <> TimeFlexibility.full_weekly Then
                If UnusedFullFlex > 0 Then
                    RepDay.AbsenceNG += UnusedFullFlex
                End If
            End If
        End If

    End Sub
    Private Sub GenarateFlexService(ByRef RepDay As TS_CalcPeriodDay)

    End Sub
    ''' <summary>
    ''' When ordinary time plus justified absence exceeds calendar time, the surplus ordinary time
    ''' moves to overtime; this runs only when both are positive. Example: calendar time 480,
    ''' ordinary 400 and absence 120 move 40 minutes to overtime.
    ''' </summary>
    Private Sub CompensateAbsenceOverflow(ByRef RepDay As TS_CalcPeriodDay)
        If RepDay.TimeLine IsNot Nothing Then
            Dim CalandarTime = RepDay.CalandarTime
            Dim OrdinaryTotal = RepDay.Ordinary_Day + RepDay.Ordinary_Night
            Dim Absence = RepDay.AbsenceG
            Dim Overflow = OrdinaryTotal + Absence - CalandarTime
            If Overflow > 0 And OrdinaryTotal > 0 And Absence > 0 Then
                If RepDay.StartsDuringDay Then
                    RemoveFromFirstValueThenSecond(RepDay.Ordinary_Night, RepDay.Ordinary_Day, Overflow, RepDay.Overtime_Night, RepDay.OverTime_Day)
                Else
                    RemoveFromFirstValueThenSecond(RepDay.Ordinary_Day, RepDay.Ordinary_Night, Overflow, RepDay.OverTime_Day, RepDay.Overtime_Night)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Books each absence as justified time (AbsenceG) and, while non-justified absence is nonzero,
    ''' reduces it by the same amount, never below zero. Only the first TuttoGiorno absence counts.
    ''' Weekly-flex days are handled in LoopWeeks instead.
    ''' </summary>
    Private Sub CalculateAbsencesOnDay(ByRef RepDay As TS_CalcPeriodDay)
        If RepDay.TimeLine Is Nothing OrElse RepDay.TimeLine.Flexibility <> TimeFlexibility.full_weekly Then
            Dim HasFullAbsence = False
            For Each Absence In RepDay.CalculatedAbsences
                If Absence.type = mdlData.DayTypeExSched.TuttoGiorno AndAlso HasFullAbsence Then
                    Continue For
                End If
                If Absence.type = mdlData.DayTypeExSched.TuttoGiorno Then
                    HasFullAbsence = True
                End If
                If RepDay.AbsenceNG <> 0 Then
                    RepDay.AbsenceNG -= Absence.Amount
                    RepDay.AbsenceNG = If(RepDay.AbsenceNG < 0, 0, RepDay.AbsenceNG)
                End If
                RepDay.AbsenceG += Absence.Amount
            Next
        End If

    End Sub
    Private Sub AddOverTime(ByRef RepDay As TS_CalcPeriodDay, ByVal ValueToAdd As Integer, ByVal IsNightActive As Boolean)
        If ValueToAdd = 0 Then Exit Sub
        If IsNightActive Then
            RepDay.Overtime_Night += ValueToAdd
        Else
            RepDay.OverTime_Day += ValueToAdd
        End If
    End Sub
    ''' <summary>
    ''' Zero-minute chunks are ignored, and the night flag picks the bucket.
    ''' </summary>
    Private Sub AddServiceTIme(ByRef RepDay As TS_CalcPeriodDay, ByVal ValueToAdd As Integer, ByVal IsNightActive As Boolean)
        If ValueToAdd = 0 Then Exit Sub
        If IsNightActive Then
            RepDay.ServiceTimeNight += ValueToAdd
        Else
            RepDay.ServiceTimeDay += ValueToAdd
        End If
    End Sub
    ''' <summary>
    ''' Rounds ordinary time and overtime on days with a timeline, and raw service time otherwise.
    ''' Minutes that rounding adds to ordinary time are taken off AbsenceNG, and minutes it removes
    ''' are added to it.
    ''' </summary>
    Private Sub RoundDay(ByRef RepDay As TS_CalcPeriodDay)
        If RepDay.TimeLine IsNot Nothing Then
            Dim OrdinaryTotal As Integer = RepDay.OrdinaryTotal
            ' Ordinary time and overtime use their own increments, chosen by the UseOverTime flag.
            RoundTotalDayNight(RepDay.OrdinaryTotal, RepDay.Ordinary_Day, RepDay.Ordinary_Night)
            RoundTotalDayNight(RepDay.OverTime_Total, RepDay.OverTime_Day, RepDay.Overtime_Night, True)
            RepDay.AbsenceNG += OrdinaryTotal - RepDay.OrdinaryTotal
        Else
            RoundTotalDayNight(RepDay.ServiceTotal, RepDay.ServiceTimeDay, RepDay.ServiceTimeNight)
        End If
    End Sub

    ''' <summary>
    ''' Deducts the timeline's automatic breaks. Each break is classed as ordinary or not, given a
    ''' target bucket (OT_day, OT_Night, SR_Day or SR_Night), and counted only if the day reaches
    ''' its MinimumTime in the measure its mode names. Ordinary buckets are then deducted from
    ''' overtime and ordinary time; SR buckets from overtime, then partial flex. Pause records every
    ''' deducted break, and AbsenceNG is recomputed at the end.
    ''' </summary>
    Public Sub HandleAutoBreaks(ByRef RepDay As TS_CalcPeriodDay)
        If RepDay.TimeLine Is Nothing Then Exit Sub

        Dim OrdinaryService = 0
        Dim breakamount As New Dictionary(Of Integer, Integer)

        ' Every bucket starts at zero, so the lookups below never miss.
        breakamount.Add(AutoBreakContainerType.OT_day, 0)
        breakamount.Add(AutoBreakContainerType.OT_Night, 0)
        breakamount.Add(AutoBreakContainerType.SR_Day, 0)
        breakamount.Add(AutoBreakContainerType.SR_Night, 0)
        For Each ABreak In RepDay.TimeLine.AutoBreakChunks
            Dim IsOrdinary = True
            ' Weekly-flex days treat every break as servizio mode, measured against total service.
            If RepDay.TimeLine.Flexibility = TimeFlexibility.full_weekly Then
                ABreak.Pause_MinServiceMode = PauseMinServiceMode.servizio
            ElseIf ABreak.Pause_MinServiceMode = PauseMinServiceMode.ordinario OrElse ABreak.Pause_MinServiceMode = 0 Then
                ' An ordinario break whose MinimumTime is below the day's service without breaks
                ' counts as ordinary, and its duration is later taken from calendar time.
                If ABreak.MinimumTime.TotalMinutes < RepDay.TimeLine.TotalServiceWithoutBreak Then
                    OrdinaryService += ABreak.Duration.TotalMinutes
                Else
                    IsOrdinary = False
                End If
            Else
                IsOrdinary = False
            End If
            Dim BreakRem As AutoBreakContainerType
            ' With Auto, ordinary breaks go to whichever of day or night service is larger, and
            ' other breaks to whichever overtime is larger; ties go to night.
            If ABreak.RemoveOptionPriority = AutoBreakRemoveFrom.Auto Then
                If IsOrdinary Then
                    BreakRem = If(RepDay.ServiceTimeDay > RepDay.ServiceTimeNight, AutoBreakContainerType.OT_day, AutoBreakContainerType.OT_Night)
                Else
                    BreakRem = If(RepDay.OverTime_Day > RepDay.Overtime_Night, AutoBreakContainerType.SR_Day, AutoBreakContainerType.SR_Night)
                End If
            ElseIf ABreak.RemoveOptionPriority = AutoBreakRemoveFrom.Day Then
                BreakRem = If(IsOrdinary, AutoBreakContainerType.OT_day, AutoBreakContainerType.SR_Day)
            ElseIf ABreak.RemoveOptionPriority = AutoBreakRemoveFrom.Night Then
                BreakRem = If(IsOrdinary, AutoBreakContainerType.OT_Night, AutoBreakContainerType.SR_Night)
            End If
            ' A break applies only once its mode's threshold is met. Example: an ordinario break
            ' with MinimumTime 360 on a day with 400 ordinary minutes adds its duration to its
            ' bucket; with 300 ordinary minutes it is ignored.
            Select Case ABreak.Pause_MinServiceMode
                Case PauseMinServiceMode.ordinario
                    'With Increments, check if this pause is valid, then add to lower chunk, if not move to another
                    If RepDay.OrdinaryTotal >= ABreak.MinimumTime.TotalMinutes Then
                        breakamount(BreakRem) += ABreak.Duration.TotalMinutes
                    End If
                Case PauseMinServiceMode.straordinario
                    If RepDay.OverTime_Total + RepDay.PartialFlexDay + RepDay.PartialFlexNight >= ABreak.MinimumTime.TotalMinutes Then
                        breakamount(BreakRem) += ABreak.Duration.TotalMinutes
                    End If
                Case PauseMinServiceMode.servizio
                    If RepDay.ServiceTotal >= ABreak.MinimumTime.TotalMinutes Then
                        breakamount(BreakRem) += ABreak.Duration.TotalMinutes

                    End If
                Case Else
                    ' Any mode other than the three named stops the calculation with an exception.
                    Throw New Exception("Something is horribly wrong")
            End Select
        Next

        'Retrive all the break AMOUNT' per type of hours
        If Not RepDay.TimeLine.Flexibility = TimeFlexibility.full_daily AndAlso Not RepDay.TimeLine.Flexibility = TimeFlexibility.full_weekly Then
            RepDay.CalandarTime -= OrdinaryService
        End If

        Dim DayB = 0


        If breakamount(AutoBreakContainerType.OT_day) > 0 Then
            If Not RepDay.TimeLine.Flexibility = TimeFlexibility.full_daily AndAlso Not RepDay.TimeLine.Flexibility = TimeFlexibility.full_weekly Then
                Dim Break = breakamount(AutoBreakContainerType.OT_day)
                RepDay.Pause += Break
                Dim TheDay = 0, TheNight = 0
                ' The break comes first from overtime earned inside calendar service, day bucket
                ' first, and the matching overtime is reduced; the rest comes from ordinary time
                ' and is added to AbsenceNG. Example: a 30-minute break with 10 of overtime inside
                ' service lowers day overtime by 10 and Ordinary_Day by 20.
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Day_InsideService, RepDay.OverTime_Night_InsideService, Break, TheDay, TheNight)

                If TheDay > 0 Then
                    RepDay.OverTime_Day -= TheDay
                    If RepDay.OverTime_Day < 0 Then RepDay.OverTime_Day = 0
                End If
                If TheNight > 0 Then
                    RepDay.Overtime_Night -= TheNight
                    If RepDay.Overtime_Night < 0 Then RepDay.Overtime_Night = 0
                End If
                Break -= TheDay + TheNight
                RemoveFromFirstValueThenSecond(RepDay.Ordinary_Day, RepDay.Ordinary_Night, Break, RepDay.AbsenceNG)


            Else
                ' On full-flex days the break comes from day overtime, then day ordinary, and any
                ' rest from night overtime, then night ordinary. Day ordinary time lost is then
                ' given back from night overtime where possible. Example: a 60-minute break with
                ' day overtime 20, day ordinary 300 and night overtime 50 leaves day overtime 0
                ' and day ordinary 260, then moves 40 from night overtime to night ordinary.
                Dim Break = breakamount(AutoBreakContainerType.OT_day)
                RepDay.Pause += Break
                Dim OrdinaryBefore = RepDay.Ordinary_Day
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.Ordinary_Day, Break, DayB)
                Dim atake = OrdinaryBefore - RepDay.Ordinary_Day
                Break -= DayB
                RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.Ordinary_Night, Break, RepDay.AbsenceNG)
                If atake > 0 And RepDay.Overtime_Night > 0 Then
                    Dim toreturn = If(atake >= RepDay.Overtime_Night, RepDay.Overtime_Night, atake)
                    RepDay.Overtime_Night -= toreturn
                    RepDay.Ordinary_Night += toreturn

                End If
            End If
        End If

        ' The night bucket mirrors the day bucket, with night values taken first.
        If breakamount(AutoBreakContainerType.OT_Night) > 0 Then
            If RepDay.TimeLine.Flexibility < TimeFlexibility.full_daily AndAlso RepDay.TimeLine.Flexibility < TimeFlexibility.full_weekly Then
                Dim Break = breakamount(AutoBreakContainerType.OT_Night)
                RepDay.Pause += Break
                Dim TheDay = 0, TheNight = 0
                ' Here TheDay receives the minutes taken from night overtime inside service and
                ' TheNight those taken from day, so each is subtracted from the matching overtime.
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Night_InsideService, RepDay.OverTime_Day_InsideService, Break, TheDay, TheNight)
                If TheDay > 0 Then
                    RepDay.Overtime_Night -= TheDay
                    If RepDay.Overtime_Night < 0 Then RepDay.Overtime_Night = 0
                End If
                If TheNight > 0 Then
                    RepDay.OverTime_Day -= TheNight
                    If RepDay.OverTime_Day < 0 Then RepDay.OverTime_Day = 0
                End If
                Break -= TheDay + TheNight


                ' Any rest comes from night ordinary, then day ordinary, and is added to
                ' AbsenceNG.
                RemoveFromFirstValueThenSecond(RepDay.Ordinary_Night, RepDay.Ordinary_Day, Break, RepDay.AbsenceNG)

            Else

                ' Full-flex night bucket: night overtime, then night ordinary; then day overtime,
                ' then day ordinary. Night ordinary time lost is then given back from day
                ' overtime.
                Dim Break = breakamount(AutoBreakContainerType.OT_Night)
                RepDay.Pause += Break

                Dim OrdinaryBefore = RepDay.Ordinary_Night
                RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.Ordinary_Night, Break, DayB)
                Dim atake = OrdinaryBefore - RepDay.Ordinary_Night


                Break -= DayB
                RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.Ordinary_Day, Break, RepDay.AbsenceNG)

                If atake > 0 And RepDay.OverTime_Day > 0 Then
                    Dim toreturn = If(atake >= RepDay.OverTime_Day, RepDay.OverTime_Day, atake)
                    RepDay.OverTime_Day -= toreturn
                    RepDay.Ordinary_Day += toreturn

                End If
            End If
        End If
        Dim Removed = 0
        ' Overtime-class breaks come from day overtime, then day partial flex, and any rest from
        ' night overtime, then night partial flex.
        If breakamount(AutoBreakContainerType.SR_Day) > 0 Then
            Dim Break = breakamount(AutoBreakContainerType.SR_Day)
            RepDay.Pause += Break
            RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.PartialFlexDay, Break, Removed)
            Break -= Removed
            RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.PartialFlexNight, Break)

        End If
        ' The SR_Night bucket is taken night first, then day.
        If breakamount(AutoBreakContainerType.SR_Night) > 0 Then
            Dim Break = breakamount(AutoBreakContainerType.SR_Night)
            RepDay.Pause += Break
            RemoveFromFirstValueThenSecond(RepDay.Overtime_Night, RepDay.PartialFlexNight, Break, Removed)
            Break -= Removed
            RemoveFromFirstValueThenSecond(RepDay.OverTime_Day, RepDay.PartialFlexDay, Break)

        End If

        ' Recomputed from calendar time so that it reflects the changes above.
        RepDay.AbsenceNG = RepDay.CalandarTime - RepDay.OrdinaryTotal - RepDay.AbsenceG
        If RepDay.AbsenceNG < 0 Then RepDay.AbsenceNG = 0
    End Sub

    ''' <summary>
    ''' Rounds a day/night pair. With KeepSeparate each part is rounded on its own. Otherwise the
    ''' total is rounded and split in the old proportions, and the remainders off the rounding grid
    ''' are shifted to one side so both parts land on it. Example: increment 15, round-up threshold
    ''' 8, day 100 and night 30: the total 130 rounds to 135, the shares are 103.85 and 31.15, and
    ''' the remainders are 13.85 and 1.15. Day has the larger remainder, so 1.15 moves to day,
    ''' giving 105 and 30.
    ''' </summary>
    Public Sub RoundTotalDayNight(ByVal totalAmount As Integer, ByRef DayMinutes As Integer, ByRef NightMinutes As Integer, Optional ByVal UseOverTime As Boolean = False)
        Dim RoundingIncrements = If(UseOverTime, RepOpts.RoundingOverTime, RepOpts.Rounding)
        ' No rounding happens when the increment or the total is zero; the total is also the
        ' divisor below.
        If RoundingIncrements = 0 Or totalAmount = 0 Then Exit Sub
        Dim RCompensation = RepOpts.RoundingCompensation
        If RCompensation = telvetix.TS_TimeSettings.RoundingRuleCompensation.KeepSeparate Then
            DayMinutes = RoundTotal(DayMinutes, UseOverTime)
            NightMinutes = RoundTotal(NightMinutes, UseOverTime)
            Exit Sub
        End If
        ' MinuteWorth and TotalWorth are one percent of the raw and rounded totals, so each share
        ' keeps its percentage of the total.
        Dim MinuteWorth As Double = totalAmount / 100
        Dim RoundedTotal As Double = RoundTotal(totalAmount, UseOverTime)
        Dim DayPercent As Double = If(DayMinutes > 0, DayMinutes / MinuteWorth, 0)
        Dim NightPercent As Double = If(NightMinutes > 0, NightMinutes / MinuteWorth, 0)
        Dim TotalWorth As Double = RoundedTotal / 100
        Dim DayAdvancedRounding = DayPercent * TotalWorth
        Dim NightAdvancedRounding = NightPercent * TotalWorth
        Dim ExedDayRounding As Double = DayAdvancedRounding Mod RoundingIncrements
        Dim ExedNightRounding As Double = NightAdvancedRounding Mod RoundingIncrements
        ' When the remainders differ, the side with the larger one absorbs the other's remainder,
        ' overriding the configured rule; equal remainders keep the configured rule.
        If ExedDayRounding <> ExedNightRounding Then
            RCompensation = If(ExedDayRounding > ExedNightRounding, TS_TimeSettings.RoundingRuleCompensation.CompensateParityDay, TS_TimeSettings.RoundingRuleCompensation.CompensateParityNight)
        End If
        ' The shift happens only when both shares are off the grid.
        If ExedDayRounding <> 0 And ExedNightRounding <> 0 Then
            If RCompensation = TS_TimeSettings.RoundingRuleCompensation.CompensateParityDay Then
                DayAdvancedRounding += ExedNightRounding
                NightAdvancedRounding -= ExedNightRounding
            Else
                DayAdvancedRounding -= ExedDayRounding
                NightAdvancedRounding += ExedDayRounding
            End If
        End If
        ' Math.Round rounds midpoints to the even value by default.
        DayMinutes = Math.Round(DayAdvancedRounding)
        NightMinutes = Math.Round(NightAdvancedRounding)
    End Sub
    ''' <summary>
    ''' Settles partial flex at the end of the day. When it was already booked as ordinary
    ''' (PartialFlexCorrectEOD False), it only reduces AbsenceNG and the counters are reset.
    ''' Otherwise it fills the gap between calendar time and ordinary time, day part first when the
    ''' day starts during the day, and whatever is left becomes overtime. Example: calendar time
    ''' 480, ordinary 450 and day partial flex 40 move 30 to Ordinary_Day, lower AbsenceNG by 30 and
    ''' turn 10 into day overtime.
    ''' </summary>
    Private Sub CompensatePartialFlex(ByRef RepDAy As TS_CalcPeriodDay)
        If PartialFlexCorrectEOD = False Then
            If RepDAy.PartialFlexDay > 0 Or RepDAy.PartialFlexNight > 0 Then

                'Full Flexable Day paired with partial flex day does not require overwriting.
                'Interact with absences to get proper usage, which in certain cases will overwrite the partial flex paired with this day.

                RepDAy.AbsenceNG -= (RepDAy.PartialFlexDay + RepDAy.PartialFlexNight)
                If RepDAy.AbsenceNG < 0 Then RepDAy.AbsenceNG = 0
                RepDAy.PartialFlexNight = 0
                RepDAy.PartialFlexDay = 0

            End If
        Else
            If RepDAy.PartialFlexDay > 0 Or RepDAy.PartialFlexNight > 0 Then
                Dim CalendarLeft = RepDAy.CalandarTime - RepDAy.OrdinaryTotal

                'Full Flexable Day paired with partial flex day does not require overwriting.
                'Interact with absences to get proper usage, which in certain cases will overwrite the partial flex paired with this day.
                If CalendarLeft > 0 Then
                    Dim redirected = 0

                    If RepDAy.StartsDuringDay Then
                        redirected = RepDAy.Ordinary_Day
                        ' The literal 0 is the second value, so the call moves the smaller of
                        ' CalendarLeft and PartialFlexDay into Ordinary_Day through the bin
                        ' argument. The redirected amount is measured from the change in
                        ' Ordinary_Day.
                        RemoveFromFirstValueThenSecond(RepDAy.PartialFlexDay, 0, CalendarLeft, RepDAy.Ordinary_Day)
                        redirected = Math.Abs(redirected - RepDAy.Ordinary_Day)
                        RepDAy.AbsenceNG -= redirected
                        CalendarLeft = RepDAy.CalandarTime - RepDAy.OrdinaryTotal
                        If CalendarLeft > 0 Then
                            redirected = RepDAy.Ordinary_Night
                            RemoveFromFirstValueThenSecond(RepDAy.PartialFlexNight, 0, CalendarLeft, RepDAy.Ordinary_Night)
                            redirected = Math.Abs(redirected - RepDAy.Ordinary_Night)
                            RepDAy.AbsenceNG -= redirected
                        End If


                    Else
                        redirected = RepDAy.Ordinary_Night
                        RemoveFromFirstValueThenSecond(RepDAy.PartialFlexNight, 0, CalendarLeft, RepDAy.Ordinary_Night)
                        redirected = Math.Abs(redirected - RepDAy.Ordinary_Night)
                        RepDAy.AbsenceNG -= redirected
                        CalendarLeft = RepDAy.CalandarTime - RepDAy.OrdinaryTotal
                        If CalendarLeft > 0 Then
                            redirected = RepDAy.Ordinary_Day
                            RemoveFromFirstValueThenSecond(RepDAy.PartialFlexDay, 0, CalendarLeft, RepDAy.Ordinary_Day)
                            redirected = Math.Abs(redirected - RepDAy.Ordinary_Day)
                            RepDAy.AbsenceNG -= redirected
                        End If

                    End If

                End If
                If RepDAy.AbsenceNG < 0 Then RepDAy.AbsenceNG = 0
                ' Partial flex not used to fill calendar time becomes overtime in the matching day
                ' or night bucket.
                RepDAy.OverTime_Day += RepDAy.PartialFlexDay
                RepDAy.Overtime_Night += RepDAy.PartialFlexNight
                RepDAy.PartialFlexNight = 0
                RepDAy.PartialFlexDay = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Books up to the remaining partial-flex allowance and returns the minutes that do not fit,
    ''' which the caller books as overtime. Without end-of-day correction, the booked minutes also
    ''' go into ordinary time, but only up to MaxCalendar. Example: with 20 already used, an
    ''' allowance of 40 and a chunk of 30, 20 fit and 10 are returned; if only 10 minutes of
    ''' calendar room remain, 10 are booked and 20 are returned.
    ''' </summary>
    Private Function AddPartialFlex(ByRef RepDay As TS_CalcPeriodDay, ByVal Amount As Integer, ByVal NightActive As Boolean, ByVal MaxCalendar As Integer) As Integer
        Dim Diff As Integer
        Diff = ((RepDay.PartialFlexNight + RepDay.PartialFlexDay + Amount) - RepDay.PartialFlexMax)
        Amount = If(Diff > 0, (Amount - Diff), Amount)
        Diff = If(Diff < 1, 0, Diff)
        Amount = If(Amount < 1, 0, Amount)
        If PartialFlexCorrectEOD = False Then
            ' Calendar room can only shrink the booked amount; what does not fit is added to the
            ' returned excess.
            Dim RoomLeftCalendar As Integer = MaxCalendar - RepDay.OrdinaryTotal
            If RoomLeftCalendar < Amount Then
                Diff += Amount - RoomLeftCalendar
                Amount = RoomLeftCalendar
            End If
            If NightActive Then
                RepDay.Ordinary_Night += Amount
                RepDay.PartialFlexNight += Amount

            Else
                RepDay.Ordinary_Day += Amount
                RepDay.PartialFlexDay += Amount

            End If
        Else
            ' With end-of-day correction only the partial-flex counters grow, and
            ' CompensatePartialFlex moves them later.
            If NightActive Then
                RepDay.PartialFlexNight += Amount
            Else
                RepDay.PartialFlexDay += Amount
            End If
        End If


        Return Diff
    End Function

#Region "Utility"
    ''' <summary>
    ''' Books a chunk as ordinary until FlexServiceUsed reaches FullFlexMax and returns the excess.
    ''' Example: with 100 used, a maximum of 120 and a chunk of 30, 20 become ordinary and 10 are
    ''' returned.
    ''' </summary>
    Private Function CompensateFlexService(ByRef RepDay As TS_CalcPeriodDay, ByVal Amount As Integer, ByVal NightActive As Boolean) As Integer
        Dim Diff As Integer
        Diff = ((RepDay.FlexServiceUsed + Amount) - RepDay.FullFlexMax)
        Amount = If(Diff > 0, (Amount - Diff), Amount)
        Diff = If(Diff < 1, 0, Diff)
        Amount = If(Amount < 1, 0, Amount)
        If NightActive Then
            RepDay.Ordinary_Night += Amount
            RepDay.FlexServiceUsed += Amount
        Else
            RepDay.Ordinary_Day += Amount
            RepDay.FlexServiceUsed += Amount
        End If
        Return Diff
    End Function
    ''' <summary>
    ''' Adds AmountToAdd to ValueToAddTo without passing MaxAmount, and leaves the part that did not
    ''' fit in AmountToAdd. Example: value 50, amount 30 and max 60 give value 60 and amount 20.
    ''' </summary>
    Public Shared Sub AddUpTo(ByRef ValueToAddTo As Integer, ByRef AmountToAdd As Integer, ByVal MaxAmount As Integer)
        If ValueToAddTo + AmountToAdd > MaxAmount Then
            Dim Exceded = ValueToAddTo + AmountToAdd - MaxAmount
            ValueToAddTo += AmountToAdd - Exceded
            AmountToAdd = Exceded
        Else
            ValueToAddTo += AmountToAdd
            AmountToAdd = 0
        End If
    End Sub
    ''' <summary>
    ''' Like the other overload, but does nothing when the value is already at or above MaxAmount,
    ''' and sets Bin (rather than adding to it) to the amount placed. When nothing is placed, Bin
    ''' keeps its earlier value.
    ''' </summary>
    Public Shared Sub AddUpTo(ByRef ValueToAddTo As Integer, ByRef AmountToAdd As Integer, ByVal MaxAmount As Integer, ByRef Bin As Integer)
        If ValueToAddTo < MaxAmount Then
            If ValueToAddTo + AmountToAdd > MaxAmount Then
                Dim Exceded = ValueToAddTo + AmountToAdd - MaxAmount
                ValueToAddTo += AmountToAdd - Exceded
                Bin = AmountToAdd - Exceded
                AmountToAdd = Exceded
            Else
                ValueToAddTo += AmountToAdd
                Bin = AmountToAdd
                AmountToAdd = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Subtracts from the first value and takes any shortfall from the second, never leaving either
    ''' below zero. Example: 10 and 20 minus 15 give 0 and 15; minus 40 they give 0 and 0.
    ''' </summary>
    Public Shared Sub RemoveFromFirstValueThenSecond(ByRef ValueOne As Integer, ByRef ValueTwo As Integer, ByVal MinutesToTakeAway As Integer)
        ValueOne -= MinutesToTakeAway
        If ValueOne < 0 Then
            ValueTwo += ValueOne
            ValueOne = 0
            If ValueTwo < 0 Then ValueTwo = 0
        End If
    End Sub


    ''' <summary>
    ''' Same removal as the plain overload, and also adds to Bin what was actually removed, capped
    ''' at the sum of both values. Example: 10 and 20 minus 40 add 30 to Bin. Calls with four
    ''' arguments pick this overload.
    ''' </summary>
    Public Shared Sub RemoveFromFirstValueThenSecond(ByRef ValueOne As Integer, ByRef ValueTwo As Integer, ByVal MinutesToTakeAway As Integer, Optional ByRef Bin As Integer = 0)
        Bin += If(ValueOne + ValueTwo - MinutesToTakeAway > 0, MinutesToTakeAway, ValueOne + ValueTwo)
        ValueOne -= MinutesToTakeAway
        If ValueOne < 0 Then
            ValueTwo += ValueOne
            If ValueTwo < 0 Then ValueTwo = 0
            ValueOne = 0
        End If
    End Sub
    ''' <summary>
    ''' Same removal, with the minutes removed from each value added to that value's own bin.
    ''' Example: 10 and 20 minus 15 add 10 to BinOne and 5 to BinTwo; minus 40 they add 10 and 20.
    ''' Calls with five arguments pick this overload.
    ''' </summary>
    Public Shared Sub RemoveFromFirstValueThenSecond(ByRef ValueOne As Integer, ByRef ValueTwo As Integer, ByVal MinutesToTakeAway As Integer, Optional ByRef BinOne As Integer = 0, Optional ByRef BinTwo As Integer = 0)
        ValueOne -= MinutesToTakeAway
        If ValueOne < 0 Then
            BinOne += MinutesToTakeAway + ValueOne
            ValueTwo += ValueOne
            If ValueTwo < 0 Then
                BinTwo += ValueTwo - ValueOne
                ValueTwo = 0
            Else
                BinTwo -= (ValueOne)
            End If
            ValueOne = 0
        Else
            BinOne += MinutesToTakeAway
        End If
    End Sub
    ''' <summary>
    ''' Rounds a minute count down to a multiple of the increment, or up to the next multiple when
    ''' the remainder reaches the over value; the division by one hundredth of the increment cancels
    ''' out. Example: with increment 15 and threshold 8, 127 gives 120 and 128 gives 135.
    ''' </summary>
    Public Function RoundTotal(ByVal Number As Integer, Optional UseOverTime As Boolean = False) As Integer
        Dim IncrementTotal As Integer = 0
        Dim RoundOver As Integer = 0
        If UseOverTime Then
            IncrementTotal = RepOpts.RoundingOverTime
            RoundOver = RepOpts.RoundingOverTimeOver
        Else
            IncrementTotal = RepOpts.Rounding
            RoundOver = RepOpts.RoundingOver
        End If
        ' A zero increment disables rounding.
        If IncrementTotal = 0 Then Return Number
        Dim Mod1 = Number Mod IncrementTotal
        If Mod1 = 0 Then Return Number

        Dim multiplier As Double = IncrementTotal / 100
        Dim roundTo As Double = RoundOver / multiplier

        If Mod1 / multiplier >= roundTo Then
            Return Number - Mod1 + IncrementTotal
        Else
            Return Number - Mod1
        End If
    End Function
#End Region


#End Region

#Region "Validator"

    'SubFunctions
    Private Sub ApplyFlip(ByRef EntranceRecord As TS_Record, ByVal CurrentRecords As List(Of TS_Record), Optional ByVal ExitRecord As TS_Record = Nothing, Optional ByVal TimeLine As TS_TimeLine = Nothing)
        ' Runs a flip check only when the reference record carries the unexpected corrected
        ' action: the entrance when no exit is given, otherwise the exit. A full-flex timeline, or
        ' a reference time inside a flex-break service window, counts as a soft calendar and uses
        ' SequencialFlip when both flags allow; otherwise CalendarFlip uses the timeline's
        ' windows. Without a timeline, only SequencialFlip can run.
        Dim IsSoftCalendar As Boolean = False
        Dim ReferenceRecord As TS_Record
        If ExitRecord Is Nothing Then
            If EntranceRecord.Corrections.logAction = ts_directions.entrata Then Exit Sub
            ReferenceRecord = EntranceRecord
        Else
            If ExitRecord.Corrections.logAction = ts_directions.uscita Then Exit Sub
            ReferenceRecord = ExitRecord
        End If

        If TimeLine IsNot Nothing Then
            If TimeLine.Flexibility = TimeFlexibility.full_daily Or TimeLine.Flexibility = TimeFlexibility.full_weekly Then
                IsSoftCalendar = True
            Else
                ' The flex-break span runs from the StartService point to its paired EndService
                ' point.
                For Each p In (From TP As TS_TimeTableTimePoint In TimeLine.TimePoints Where TP.Type = TimePointType.StartService)
                    If p.HasFlexBreak Then
                        If New TS_TimeChunk(p.Time, p.PairedTimePoint.Time).IsInside(ReferenceRecord.logTime.TimeOfDay) Then
                            IsSoftCalendar = True
                            Exit For
                        End If
                    End If
                Next

            End If
            If IsSoftCalendar And CalendarsEnabled And SequentialFlipEnabled Then
                SequencialFlip(EntranceRecord, CurrentRecords, ExitRecord)
            Else
                CalendarFlip(EntranceRecord, TimeLine, ExitRecord)
            End If
        Else
            If CalendarsEnabled And SequentialFlipEnabled Then
                SequencialFlip(EntranceRecord, CurrentRecords, ExitRecord)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decides whether a virtual record should stay; the reference is the entrance when no exit is
    ''' given, otherwise the exit. With an exit, a gap over the maximum rejects the entrance and
    ''' returns exit. Otherwise, following records within the maximum gap of the entrance are
    ''' scanned, and the virtual record is rejected when a real record already fills its role,
    ''' directly or through a calendar flip. Rejection sets NoService and returns Continue;
    ''' acceptance returns ForFlow.nothing.
    ''' </summary>
    Private Function CheckVirtualRecordValid(ByVal EntranceRecord As TS_Record, ByVal ExitRecord As TS_Record, ByVal Records As List(Of TS_Record), ByVal Enumerator As Integer, ByVal TimeLine As TS_TimeLine) As ForFlow
        Dim IsValidToScroll As Boolean = False
        Dim RecordType As ts_directions = If(ExitRecord Is Nothing, ts_directions.entrata, ts_directions.uscita)
        Dim OppositeType As telvetix.ts_directions = If(ExitRecord Is Nothing, ts_directions.uscita, ts_directions.entrata)
        Dim Reference As TS_Record = If(ExitRecord Is Nothing, EntranceRecord, ExitRecord)

        If ExitRecord IsNot Nothing Then
            If IsValidMaximumTimeBetweenRecords(ExitRecord, EntranceRecord) = False Then
                EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                Return ForFlow.exit
            Else
                If EntranceRecord.RecordState <> ExitRecord.RecordState Then
                    If EntranceRecord = ExitRecord Then
                        ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                        Return ForFlow.Continue
                    End If
                End If
            End If

        End If

        ' Only a reference carrying the expected action is scanned; any other reference is
        ' rejected at the end.
        If Reference.Corrections.logAction = RecordType Then
            'cerco il prossimo record
            Dim NextIndex As Integer = Enumerator + 1
            Dim NextRecord As TS_Record = If((Records.Count - 1 >= NextIndex), Records(NextIndex), Nothing)
            Dim SecoundUp As Boolean = False
            IsValidToScroll = True
            ' The scan stops at the end of the list or at the first record beyond the maximum gap
            ' from the entrance.
            While (NextRecord IsNot Nothing AndAlso IsValidMaximumTimeBetweenRecords(NextRecord, EntranceRecord))

                ' In the first phase, a real record of the same kind that would not flip already
                ' fills the role, so the virtual record goes.
                If SecoundUp = False AndAlso NextRecord.Corrections.logAction = RecordType Then
                    If CheckCalendarFlip(NextRecord, TimeLine, OppositeType) Then
                        Dim TripleUp As TS_Record = If(Records.Count - 1 > NextIndex + 1, Records(NextIndex + 1), Nothing)
                        If TripleUp IsNot Nothing Then
                            ' A virtual reference followed by a corrected record of its kind and
                            ' then another virtual record is rejected in favour of the corrected
                            ' record.
                            If Reference.RecordState = RecordSource.Virtual And NextRecord.RecordState = RecordSource.CorrectedRecord And TripleUp.RecordState = RecordSource.Virtual Then
                                If NextRecord.Corrections.logAction = RecordType And IsValidMaximumTimeBetweenRecords(EntranceRecord, NextRecord) Then
                                    IsValidToScroll = False
                                    Exit While
                                End If
                            End If
                            ' When the record after a flippable one is real and is, or would flip
                            ' to, the opposite kind, the chain is already complete without the
                            ' virtual record.
                            If Not ((TripleUp.Corrections.logAction <> OppositeType AndAlso Not CheckCalendarFlip(TripleUp, TimeLine, OppositeType)) OrElse TripleUp.RecordState = RecordSource.Virtual) Then
                                IsValidToScroll = False
                                Exit While
                            End If
                        ElseIf NextRecord.RecordState = RecordSource.CorrectedRecord Then
                            IsValidToScroll = False
                            Exit While
                        End If
                    ElseIf NextRecord.RecordState <> RecordSource.Virtual Then
                        IsValidToScroll = False
                        Exit While
                    End If
                Else
                    ' After the first opposite record, the scan ends at a same-kind record that
                    ' would not flip, or at a second opposite record.
                    If SecoundUp AndAlso NextRecord.Corrections.logAction = RecordType AndAlso CheckCalendarFlip(NextRecord, TimeLine, OppositeType) = False Then Exit While
                    If NextRecord.Corrections.logAction = OppositeType Then
                        ' An opposite record that would flip into the reference's kind ends the
                        ' scan. If that record is real and comes before any other opposite record,
                        ' it takes the virtual record's place.
                        If CheckCalendarFlip(NextRecord, TimeLine, RecordType) Then
                            If SecoundUp = False AndAlso NextRecord.RecordState <> RecordSource.Virtual Then
                                IsValidToScroll = False
                            End If
                            Exit While
                        End If
                        If SecoundUp Then Exit While
                        SecoundUp = True
                    End If
                End If

                NextIndex += 1
                NextRecord = If(Records.Count - 1 > NextIndex, Records(NextIndex), Nothing)


            End While
        End If
        If IsValidToScroll = False Then
            Reference.ChangeRecordState(RecordStateUpdate.NoService)
            Return ForFlow.Continue
        Else
            Return ForFlow.nothing
        End If
    End Function

#Region "PrivateStuff"

    ''' <summary>
    ''' Individua un rincollamento tra un record di entrata Virtuale/Corretto, e un successivo record di uscita.
    ''' </summary>
    ''' <param name="EntranceRecord"></param>
    ''' <param name="CurrentRecords"></param>
    Private Sub SequencialFlip(ByRef EntranceRecord As TS_Record, ByVal CurrentRecords As List(Of TS_Record), Optional ByRef ExitRecord As TS_Record = Nothing)
        ' Builds a chain of real records after the reference, each within the maximum and minimum
        ' gaps of the previous one, and decides from the chain's length and actions whether the
        ' entrance or the exit carries the wrong action. The chain starts with the entrance,
        ' followed by the exit when one is given.
        Dim IsCheckingEntrance As Boolean = EntranceRecord.Corrections.logAction = ts_directions.entrata
        Dim ReferenceRecord As TS_Record = If(ExitRecord Is Nothing, EntranceRecord, ExitRecord)

        Dim FirstEnterIndex = CurrentRecords.IndexOf(ReferenceRecord)
        Dim IsValidEntrance = True
        Dim EntranceList As New List(Of TS_Record)
        Dim LengthyShift As Boolean = False
        EntranceList.Add(EntranceRecord)
        If ExitRecord IsNot Nothing Then
            LengthyShift = Not EntranceRecord.Day = ExitRecord.Day

            ' An exit outside the gap limits ends the check with no change.
            If IsValidMaximumTimeBetweenRecords(ExitRecord, EntranceRecord) = False OrElse IsValidMinTimeBetweenRecords(ExitRecord, EntranceRecord) = False Then Exit Sub

            EntranceList.Add(ExitRecord)
        End If



        FirstEnterIndex += 1
        While IsValidEntrance
            Dim PreviousRecord As TS_Record = EntranceList(EntranceList.Count - 1)
            Dim NextRecord As TS_Record = Nothing

            If FirstEnterIndex <= CurrentRecords.Count - 1 Then NextRecord = CurrentRecords(FirstEnterIndex)

            If NextRecord Is Nothing Then
                IsValidEntrance = False
            Else
                ' Virtual records are passed over without joining the chain or ending it.
                If NextRecord.RecordState = RecordSource.Virtual Then

                ElseIf IsValidMaximumTimeBetweenRecords(NextRecord, PreviousRecord) = False OrElse IsValidMinTimeBetweenRecords(NextRecord, PreviousRecord) = False Then
                    IsValidEntrance = False
                    Continue While
                Else
                    ' Records on the entrance's day join the chain. The first record on another
                    ' day ends it, and joins only if it is an uscita closing an odd chain, or an
                    ' uscita after an uscita, entrata tail on an even chain.
                    If NextRecord.Day = EntranceRecord.Day Then 'o anche Day, dipende da che tipo di report
                        EntranceList.Add(NextRecord)
                    Else 'Change Days
                        If EntranceList.Count Mod 2 = 0 Then
                            If EntranceList(EntranceList.Count - 1).logAction = ts_directions.entrata AndAlso EntranceList(EntranceList.Count - 2).logAction = ts_directions.uscita AndAlso NextRecord.logAction = ts_directions.uscita Then

                                EntranceList.Add(NextRecord)
                            End If

                            IsValidEntrance = False
                        Else
                            If NextRecord.Corrections.logAction = ts_directions.uscita Then
                                LengthyShift = True
                                EntranceList.Add(NextRecord)
                            End If

                            IsValidEntrance = False
                            Continue While
                        End If
                    End If
                End If
                FirstEnterIndex += 1
            End If
        End While
        If IsCheckingEntrance = False Then
            If EntranceList.Count <> 1 Then
                ' For an entrance whose corrected action is not entrata: an even chain marks it
                ' UnvalidCorrection. In an odd chain, an uscita, entrata start makes both the
                ' entrance and the following uscita NoService, while an uscita in second place, or
                ' an odd tail on another day, marks the entrance UnvalidCorrection.
                If EntranceList.Count Mod 2 = 0 Then
                    EntranceRecord.ChangeRecordState(RecordStateUpdate.UnvalidCorrection)
                Else
                    If EntranceList.Count >= 3 AndAlso EntranceList(1).Corrections.logAction = ts_directions.uscita And EntranceList(2).Corrections.logAction = ts_directions.entrata Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                        EntranceList(1).ChangeRecordState(RecordStateUpdate.NoService)
                    ElseIf EntranceList(1).Corrections.logAction = ts_directions.uscita Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.UnvalidCorrection)
                    ElseIf EntranceList.Count >= 3 AndAlso EntranceList(1).Corrections.logAction = ts_directions.uscita And EntranceList(2).Corrections.logAction = ts_directions.uscita Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.UnvalidCorrection)
                    ElseIf (EntranceList.Count - 1) Mod 2 = 0 AndAlso EntranceList(EntranceList.Count - 1).Day <> EntranceRecord.Day Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.UnvalidCorrection)
                    End If
                End If
            End If
        Else
            ' When checking an entrata, only an exit whose corrected action is also entrata is
            ' judged.
            If ExitRecord IsNot Nothing AndAlso ExitRecord.Corrections.logAction = ts_directions.entrata Then
                ' For an even chain the exit normally becomes UnvalidPair. The exception is a
                ' chain of four ending entrata, uscita on a shift that crosses days, which drops
                ' the entrance instead.
                If EntranceList.Count Mod 2 = 0 Then
                    If EntranceList.Count > 2 And EntranceList.Count < 5 Then
                        If LengthyShift AndAlso EntranceList(EntranceList.Count - 2).logAction = ts_directions.entrata And EntranceList(EntranceList.Count - 1).logAction = ts_directions.uscita Then
                            EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                            Exit Sub
                        End If
                    End If
                    ExitRecord.ChangeRecordState(RecordStateUpdate.UnvalidPair)
                    Exit Sub
                Else
                    ' An odd chain ending on another day also makes the exit UnvalidPair.
                    If (EntranceList.Count - 1) Mod 2 = 0 AndAlso EntranceList(EntranceList.Count - 1).Day <> EntranceRecord.Day Then
                        ExitRecord.ChangeRecordState(RecordStateUpdate.UnvalidPair)
                        Exit Sub
                    End If
                End If
                ' An uscita in third place means two entrata records lead the chain, and
                ' BiasToSmallPresence decides which one is dropped.
                If EntranceList.Count > 2 AndAlso EntranceList(2).Corrections.logAction = ts_directions.uscita Then
                    If BiasToSmallPresence Then
                        EntranceRecord.ChangeRecordState(RecordStateUpdate.NoService)
                    Else
                        ExitRecord.ChangeRecordState(RecordStateUpdate.NoService)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tenta di allineare un record Virtuale di Entrata o Uscita, con l'ora di entrata inizio servizio, o fine servizio
    ''' Usa i vari gradi di precisione applicandoli correttamente, ce se una entrata non è precisa almeno un record gestito da quella entrata deirà per forza dover essere utilita
    ''' </summary>
    ''' <param name="EntranceRecord"></param>
    ''' <param name="TimeLine"></param>
    ''' <param name="ExitRecord">Rappresenta se stiamo verificando l'ingresso o l'uscita</param>
    Private Sub CalendarAlign(ByRef EntranceRecord As TS_Record, ByRef TimeLine As TS_TimeLine, Optional ByRef ExitRecord As TS_Record = Nothing)
        ' Snaps a real record's corrected time to a timeline point of the matching kind:
        ' StartService for an entrance, EndService when an exit is given. The record must lie
        ' inside the point's window, from Time minus AlignmentPre to Time plus AlignmentPost. A
        ' used point is marked RecordTimeAligned, so no second record can snap to it. Example: for
        ' a point at 08:00 with pre 10 and post 5, an entrata at 07:56 becomes 08:00 and one at
        ' 08:07 is left as is.
        If TimeLine IsNot Nothing Then
            Dim CalendarEvent As TimePointType
            Dim AlignRecord As TS_Record
            Dim validAction As telvetix.ts_directions
            If ExitRecord IsNot Nothing Then
                CalendarEvent = TimePointType.EndService
                AlignRecord = ExitRecord
                validAction = ts_directions.uscita
            Else
                CalendarEvent = TimePointType.StartService
                AlignRecord = EntranceRecord
                validAction = ts_directions.entrata
            End If

            If AlignRecord.RecordState <> RecordSource.Virtual Then
                ' Candidates are ordered by the signed minutes from the record to the point, so
                ' points earlier than the record come first.
                For Each TLpoint As TS_TimeTableTimePoint In (From T As TS_TimeTableTimePoint In TimeLine.TimePoints Where T.Type = CalendarEvent And T.RecordTimeAligned = False).OrderBy(Function(x) (x.Time - AlignRecord.logTime.TimeOfDay).TotalMinutes)
                    ' The first candidate with no alignment window ends the search, even if later
                    ' candidates have one.
                    If TLpoint.AlignmentPost = 0 And TLpoint.AlignmentPre = 0 Then Exit For

                    Dim StartSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, 0 - TLpoint.AlignmentPre, 0))
                    Dim EndInSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, TLpoint.AlignmentPost, 0))
                    ' Window bounds past 23.99 hours are moved back one day.
                    If StartSearchTime.TotalHours > 23.99 Then StartSearchTime = StartSearchTime.Add(TimeSpan.FromDays(-1))
                    If EndInSearchTime.TotalHours > 23.99 Then EndInSearchTime = EndInSearchTime.Add(TimeSpan.FromDays(-1))
                    Dim WorkTimeChunk As New TS_TimeChunk(StartSearchTime, EndInSearchTime)
                    ' Only a record whose corrected action matches the point's kind is moved.
                    If WorkTimeChunk.IsInside(AlignRecord.Corrections.logTime.TimeOfDay) AndAlso AlignRecord.Corrections.logAction = validAction Then

                        Dim DateChanged = AlignRecord.Corrections.logTime
                        ' Keeps the record's date and replaces only its time of day, seconds
                        ' included.
                        DateChanged = New DateTime(DateChanged.Year, DateChanged.Month, DateChanged.Day, TLpoint.Time.Hours, TLpoint.Time.Minutes, TLpoint.Time.Seconds)
                        AlignRecord.Corrections.logTime = DateChanged
                        If AlignRecord.RecordState = RecordSource.Virtual Then
                            Exit For
                        End If
                        TLpoint.RecordTimeAligned = True
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Individua un flip tra un record di Entrata ed uno di uscita utilizzandi gradi di precisione, si gestiranno i casi in cui la sequenza venga sfalsata di un record o più in una direzione o nell'altra.
    ''' </summary>
    ''' <param name="EntranceRecord">il primo record trovato Es: Entrata</param>
    ''' <param name="ExitRecord">il secondo record trovato Es: Uscita</param>
    ''' <param name="TimeLine">Timeline, se manca la tabella non sussiste la necessità di controllare un flip</param>
    Private Sub CalendarFlip(ByRef EntranceRecord As TS_Record, ByRef TimeLine As TS_TimeLine, Optional ByRef ExitRecord As TS_Record = Nothing)
        ' Acts only on a real reference whose raw action is the unexpected one. Each unclaimed
        ' point of the matching kind with at least flip_records precision whose window holds the
        ' record is claimed through RecordFlipAligned. When the record's corrected action still
        ' differs, the reference is marked UnvalidCorrection for an entrance or UnvalidPair for an
        ' exit, and the search ends.
        Dim FlipEvent As TimePointType
        Dim ReferenceRecord As TS_Record, ExpectedType As telvetix.ts_directions
        If ExitRecord IsNot Nothing Then
            'when exit is different from the one before then do not flip
            If ExitRecord.logAction = ts_directions.uscita Then Exit Sub
            FlipEvent = TimePointType.EndService
            ReferenceRecord = ExitRecord
            ExpectedType = ts_directions.uscita
        Else
            'when entrance is different from the one before then do not flip
            If EntranceRecord.logAction = ts_directions.entrata Then Exit Sub
            FlipEvent = TimePointType.StartService
            ReferenceRecord = EntranceRecord
            ExpectedType = ts_directions.entrata
        End If
        If ReferenceRecord.RecordState <> RecordSource.Virtual Then
            For Each TLpoint As TS_TimeTableTimePoint In (From T As TS_TimeTableTimePoint In TimeLine.TimePoints Where T.Type = FlipEvent And T.RecordFlipAligned = False).OrderBy(Function(x) (x.Time - ReferenceRecord.logTime.TimeOfDay).TotalMinutes)
                If TLpoint.Precision >= TimePrecision.flip_records Then
                    'Ok, it means that is a must, precision musth be at least flip range or higher, but never below.
                    'The search window for a flip, is the same as the clock correction windows at that point 
                    Dim PreWindow = If(TLpoint.AlignmentPre > TLpoint.FlipRange, TLpoint.AlignmentPre, TLpoint.FlipRange)
                    Dim PostWindow = If(TLpoint.AlignmentPost > TLpoint.FlipRange, TLpoint.AlignmentPost, TLpoint.FlipRange)
                    ' The window uses the larger of each alignment value and FlipRange, running
                    ' from Time minus the post window to Time plus the pre window. Example: a
                    ' point at 08:00 with AlignmentPre 10, AlignmentPost 5 and FlipRange 15 gives
                    ' a window from 07:45 to 08:15.
                    Dim StartSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, 0 - PostWindow, 0))
                    Dim EndInSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, PreWindow, 0))
                    Dim WorkTimeChunk As New TS_TimeChunk(StartSearchTime, EndInSearchTime)
                    If WorkTimeChunk.IsInside(ReferenceRecord.Corrections.logTime.TimeOfDay) Then
                        'If a punched in/out record is absent in a service or pause period, and no other allignment in time is going on in the same time...
                        If ReferenceRecord.RecordState <> RecordSource.Virtual Then
                            TLpoint.RecordFlipAligned = True
                        End If
                        If ReferenceRecord.Corrections.logAction <> ExpectedType Then
                            ReferenceRecord.ChangeRecordState(If(ExpectedType = ts_directions.entrata, RecordStateUpdate.UnvalidCorrection, RecordStateUpdate.UnvalidPair))
                            Exit Sub
                        End If
                    End If
                End If


            Next
        End If
    End Sub

    ''' <summary>
    ''' True when the record is the same object as the virtual record linked to a no-punch-required
    ''' timeline point; it compares references, not times.
    ''' </summary>
    Private Function CheckIfRecordPartOfNoPunchRequiered(ByVal RecordToCheck As TS_Record, ByRef TimeLine As TS_TimeLine) As Boolean
        For Each p In (From T As TS_TimeTableTimePoint In TimeLine.TimePoints Where T.PauseNoPunchReqiuerd)
            If RecordToCheck Is p.RefToVirtualRecord Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The same window test as CalendarFlip, without side effects. It returns True when a real
    ''' record whose raw action is not the expected one lies in the flip window of an unclaimed
    ''' point of the expected kind, so CheckVirtualRecordValid can ask whether a record would flip
    ''' without claiming any point.
    ''' </summary>
    Private Function CheckCalendarFlip(ByVal RecordToCheck As TS_Record, ByRef TimeLine As TS_TimeLine, ByVal ExpectedRecordType As telvetix.ts_directions) As Boolean

        Dim FlipEvent As TimePointType
        If RecordToCheck.RecordState = RecordSource.Virtual Then Return False
        If ExpectedRecordType = ts_directions.uscita Then
            If RecordToCheck.logAction = ExpectedRecordType Then Return False
            FlipEvent = TimePointType.EndService
        Else
            If RecordToCheck.logAction = ExpectedRecordType Then Return False
            FlipEvent = TimePointType.StartService
        End If
        For Each TLpoint As TS_TimeTableTimePoint In (From T As TS_TimeTableTimePoint In TimeLine.TimePoints Where T.Type = FlipEvent And T.RecordFlipAligned = False).OrderBy(Function(x) (x.Time - RecordToCheck.logTime.TimeOfDay).TotalMinutes)
            If TLpoint.Precision >= TimePrecision.flip_records Then
                'Ok, it means that is a must, precision musth be at least flip range or higher, but never below.
                'The search window for a flip, is the same as the clock correction windows at that point 
                Dim PreWindow = If(TLpoint.AlignmentPre > TLpoint.FlipRange, TLpoint.AlignmentPre, TLpoint.FlipRange)
                Dim PostWindow = If(TLpoint.AlignmentPost > TLpoint.FlipRange, TLpoint.AlignmentPost, TLpoint.FlipRange)
                Dim StartSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, 0 - PostWindow, 0))
                Dim EndInSearchTime As TimeSpan = TLpoint.Time.Add(New TimeSpan(0, PreWindow, 0))
                Dim WorkTimeChunk As New TS_TimeChunk(StartSearchTime, EndInSearchTime)
                If WorkTimeChunk.IsInside(RecordToCheck.Corrections.logTime.TimeOfDay) AndAlso RecordToCheck.Corrections.logAction <> ExpectedRecordType Then
                    'If a punched in/out record is absent in a service or pause period, and no other allignment in time is going on in the same time...
                    Return True
                End If
            End If


        Next
        Return False

    End Function
    ''' <summary>
    ''' Rounds a punch time to the in or out increment, on a grid offset by the minutes of an
    ''' opposite timeline point: EndService for an entrata, StartService otherwise. It rounds up
    ''' when the remainder reaches the configured over value and down otherwise. Example: with
    ''' increment 15, over value 8 and anchor minute 5, 08:07 has remainder 2 and becomes 08:05,
    ''' while 08:14 has remainder 9 and becomes 08:20. On any exception a message box is shown and
    ''' the time is returned as it stood.
    ''' </summary>
    Private Function RoundRecordToTime(ByVal Dtime As DateTime, ByVal LogAction As ts_directions, Optional ByVal CurrentTimeLine As TS_TimeLine = Nothing) As Date
        Try
            ' An entrata uses the in increment and over value; every other action uses the out
            ' values.
            Dim Increments = If(LogAction = ts_directions.entrata, RepOpts.RoundingIn, RepOpts.RoundingOut)
            Dim RoundingOver = If(LogAction = ts_directions.entrata, RepOpts.RoundingIn_Over, RepOpts.RoundingOut_Over)
            Dim RoundTo As Integer = 0

            If Increments = 0 Then Return Dtime
            Dim ExitPresence As TS_TimeTableTimePoint = Nothing
            Dim ExitCompare As TimePointType
            If CurrentTimeLine IsNot Nothing Then

                If LogAction = ts_directions.entrata Then
                    ExitCompare = TimePointType.EndService
                Else
                    ExitCompare = TimePointType.StartService
                End If
                Dim PreviousTime As TS_TimeTableTimePoint = Nothing
                For Each TimePoint In CurrentTimeLine.TimePoints

                    If TimePoint.Type = ExitCompare Then
                        ExitPresence = TimePoint
                    End If
                    ' The anchor is the opposite point found by the time the loop reaches a point
                    ' at or after the record time, or the last one found. Without an opposite
                    ' point, the grid starts at minute zero.
                    If ExitPresence IsNot Nothing AndAlso PreviousTime IsNot Nothing AndAlso Dtime.TimeOfDay <= TimePoint.Time Then Exit For
                    PreviousTime = TimePoint
                Next
            End If

            If ExitPresence IsNot Nothing Then RoundTo = ExitPresence.Time.Minutes

            ' Mod1 is the distance past the last grid line, measured from the anchor minute.
            Dim Mod1 As Integer = (Dtime.TimeOfDay.TotalMinutes - RoundTo) Mod Increments

            If Mod1 = 0 Then Return Dtime
            Dim multiplier As Double = Increments / 100
            Dim roundTo1 As Double
            If LogAction = ts_directions.entrata Then
                roundTo1 = RoundingOver / multiplier
            ElseIf LogAction = ts_directions.uscita Then
                roundTo1 = RoundingOver / multiplier
            Else
                roundTo1 = RoundingOver / multiplier
            End If
            If Mod1 / multiplier >= roundTo1 Then
                ' Rounding up adds the distance to the next grid line. The date is added back, so
                ' a time pushed past midnight moves to the next date.
                Dim TimeAdded = Dtime.TimeOfDay.Add(TimeSpan.FromMinutes(Math.Abs(Mod1 - Increments)))
                Dtime = Dtime.Date.Add(TimeAdded)
            Else
                Dim TimeRemoved = Dtime.TimeOfDay.Subtract(TimeSpan.FromMinutes(Mod1))
                Dtime = Dtime.Date.Add(TimeRemoved)
            End If
        Catch ex As Exception
            MessageBox.Show("Ex[RoundRecordToClock]:" & ex.Message.ToString)
        End Try


        Return Dtime

    End Function


#End Region

    ''' <summary>
    ''' Expands a timetable into seven timelines, one slot per STime.Day value from 0 to 6.
    ''' Full-flex segments add to the day's absence value and maximum flexibility instead of
    ''' creating points. Other segments create StartService and EndService points with their
    ''' alignment, precision and flip settings, split by a fixed pause or sharing a flex break.
    ''' Slots with no segment day stay Nothing, and any exception is logged and returns Nothing
    ''' instead of the array.
    ''' </summary>
    Public Shared Function GenerateTimeLinesFromTimeTable(ByVal TimeTable As TS_TimeTable, Optional ByVal RefrenceToSegment As Boolean = False) As TS_TimeLine()
        Dim TLines(6) As TS_TimeLine
        Dim StartService, EndService As TS_TimeTableTimePoint
        Dim StartPause, EndPause As TS_TimeTableTimePoint
        Dim WeekWork As Integer = 0
        Try
            ' An empty timetable returns the seven empty slots after logging.
            If TimeTable.Segments.Count = 0 Then
                CModule.tsglobal.WriteLog(String.Format("TS_Calculations>GenerateTimeLinesFromTimeTable: No timelines generated, TimeTable with no Segments Found, TimeTable:{0}[{1}]", TimeTable.Name, TimeTable.id), False)
                Return TLines
            End If

            For Each Segment In TimeTable.Segments
                ' WeekWork sums WeekMinutes of weekly-flex time segments, and every timeline later
                ' receives it as WeekFlexibility.
                WeekWork += If(Segment.WeekMinutes > 0 And Segment.Flexibility = TimeFlexibility.full_weekly AndAlso (Segment.Type = SegmentType.Time Or Segment.Type = SegmentType.TimeWithPause), Segment.WeekMinutes, 0)

                For Each STime In Segment.Days
                    If STime.Parent Is Nothing Then STime.Parent = Segment
                    ' A slot's timeline is created even when the segment day is not valid, so such
                    ' a day has a timeline with no points.
                    If TLines(STime.Day) Is Nothing Then TLines(STime.Day) = New TS_TimeLine(STime.Day, TimeTable.id)
                    If STime.Valid Then
                        Dim TL As TS_TimeLine = TLines(STime.Day)
                        If Segment.Flexibility = TimeFlexibility.full_daily Or Segment.Flexibility = TimeFlexibility.full_weekly Then
                            Select Case STime.Type
                                Case SegmentType.Time, SegmentType.TimeWithPause
                                    'unpack flexable chunk
                                    Dim LenghtChunk = 0
                                    Dim DayAbsenceValue = 0
                                    ' For daily flex, the absence value and the maximum both equal
                                    ' service plus break duration. For weekly flex, the absence
                                    ' value uses the durations and the maximum uses the
                                    ' MaxDuration values. Example: daily flex with 480 of service
                                    ' and a 30-minute break adds 510 to both.
                                    If Segment.Flexibility = TimeFlexibility.full_daily AndAlso (Segment.Type = SegmentType.Time OrElse Segment.Type = SegmentType.TimeWithPause) Then
                                        Dim chunkLenght = STime.ServiceChunk.Duration.TotalMinutes + If(STime.Type = SegmentType.TimeWithPause, STime.BreakChunk.Duration.TotalMinutes, 0)
                                        LenghtChunk += chunkLenght
                                        DayAbsenceValue += chunkLenght
                                        GoTo NextOperation
                                    End If
                                    If Segment.Flexibility = TimeFlexibility.full_weekly Then
                                        If (Segment.Type = SegmentType.Time OrElse Segment.Type = SegmentType.TimeWithPause) Then
                                            DayAbsenceValue += STime.ServiceChunk.Duration.TotalMinutes + If(STime.Type = SegmentType.TimeWithPause, STime.BreakChunk.Duration.TotalMinutes, 0)
                                            LenghtChunk += STime.ServiceChunk.MaxDuration.TotalMinutes + If(STime.Type = SegmentType.TimeWithPause, STime.BreakChunk.MaxDuration.TotalMinutes, 0)

                                        End If
                                    End If
NextOperation:
                                    ' Values add up over every segment on the same day.
                                    TL.DayFlexibilityProperties.AbsenceValue += DayAbsenceValue
                                    TL.DayFlexibilityProperties.MaxFlexibility += LenghtChunk
                                    If STime.Type = SegmentType.TimeWithPause Then
                                        If STime.BreakChunk.Duration.TotalMinutes > 0 Then
                                            ' Break chunks on full-flex days become auto breaks,
                                            ' which HandleAutoBreaks deducts later.
                                            TL.AutoBreakChunks.Add(New TS_AutoBreak(STime.BreakChunk.Duration, STime.BreakChunk.MinimumService, Segment.Pause_MinServiceMode, Segment.Pause_AutoBreakRemoveFrom, STime))
                                        End If
                                    End If
                                Case SegmentType.Pause
                                    If STime.BreakChunk.Duration.TotalMinutes > 0 Then
                                        TL.AutoBreakChunks.Add(New TS_AutoBreak(STime.BreakChunk.Duration, STime.BreakChunk.MinimumService, Segment.Pause_MinServiceMode, Segment.Pause_AutoBreakRemoveFrom, STime))
                                    End If
                            End Select

                        Else
                            If STime.Type = SegmentType.Time Or STime.Type = SegmentType.TimeWithPause Then
                                ' Service chunks shorter than one minute create no points.
                                If STime.ServiceChunk.Duration.TotalMinutes >= 1 Then
                                    StartService = New TS_TimeTableTimePoint(STime.ServiceChunk.StartTime, TimePointType.StartService)
                                    StartService.AlignmentPre = Segment.allineamento_in.pre
                                    StartService.AlignmentPost = Segment.allineamento_in.post
                                    StartService.Precision = Segment.Precision
                                    StartService.FlipRange = Segment.FlipRange
                                    If Segment.Flexibility = TimeFlexibility.partial AndAlso TimeTable.PartialFlexAmount > 0 Then
                                        StartService.PartialFlex = TimeTable.PartialFlexAmount
                                    End If
                                    If RefrenceToSegment Then StartService.ParentSegment = Segment
                                    ' EndService takes STime.EndTime rather than the service
                                    ' chunk's end, and uses the out alignment values.
                                    EndService = New TS_TimeTableTimePoint(STime.EndTime, TimePointType.EndService)
                                    EndService.AlignmentPre = Segment.allineamento_out.pre
                                    EndService.AlignmentPost = Segment.allineamento_out.post
                                    EndService.Precision = Segment.Precision
                                    EndService.FlipRange = Segment.FlipRange
                                    If Segment.Flexibility = TimeFlexibility.partial AndAlso TimeTable.PartialFlexAmount > 0 Then
                                        EndService.PartialFlex = TimeTable.PartialFlexAmount
                                    End If
                                    If RefrenceToSegment Then EndService.ParentSegment = Segment
                                    ' A fixed pause splits the span into two service windows: an
                                    ' EndService at the break start and a StartService at the
                                    ' break end, each paired with the outer point on its side.
                                    If STime.Type = SegmentType.TimeWithPause AndAlso STime.BreakChunk.Duration > TimeSpan.FromMinutes(0) Then
                                        'Devo creare questo cazzo di Break QUALLA PULCEMMERDA DI BREAK che ma fatto impazzire giorni e giorni con i Break. 
                                        If STime.Pause_Mode = telvetix.PauseMode.fixed Then
                                            StartPause = New TS_TimeTableTimePoint(STime.BreakChunk.StartTime, TimePointType.EndService)
                                            StartPause.AlignmentPre = Segment.allineamento_out.pre
                                            StartPause.AlignmentPost = Segment.allineamento_out.post
                                            StartPause.Precision = Segment.Precision
                                            StartPause.FlipRange = Segment.FlipRange
                                            StartPause.PauseNoPunchReqiuerd = Not Segment.Pause_PunchRequired
                                            If Segment.Flexibility = TimeFlexibility.partial AndAlso TimeTable.PartialFlexAmount > 0 Then
                                                StartPause.PartialFlex = TimeTable.PartialFlexAmount
                                            End If
                                            If RefrenceToSegment Then StartPause.ParentSegment = Segment
                                            StartService.PairedTimePoint = StartPause
                                            StartPause.PairedTimePoint = StartService

                                            EndPause = New TS_TimeTableTimePoint(STime.BreakChunk.EndTime, TimePointType.StartService)
                                            EndPause.AlignmentPre = Segment.allineamento_in.pre
                                            EndPause.AlignmentPost = Segment.allineamento_in.post
                                            EndPause.Precision = Segment.Precision
                                            EndPause.FlipRange = Segment.FlipRange
                                            EndPause.PauseNoPunchReqiuerd = Not Segment.Pause_PunchRequired
                                            If Segment.Flexibility = TimeFlexibility.partial AndAlso TimeTable.PartialFlexAmount > 0 Then
                                                EndPause.PartialFlex = TimeTable.PartialFlexAmount
                                            End If
                                            If RefrenceToSegment Then EndPause.ParentSegment = Segment

                                            EndPause.PairedTimePoint = EndService
                                            EndService.PairedTimePoint = EndPause
                                            TL.TimePoints.Add(StartPause)
                                            TL.TimePoints.Add(EndPause)

                                        ElseIf STime.Pause_Mode = telvetix.PauseMode.flexible Then
                                            ' A flexible pause keeps one window. The same
                                            ' TS_FlexBreak object is shared by both endpoints, and
                                            ' GenerateTotals reads it at StartService.
                                            Dim flexBreak = New TS_FlexBreak()
                                            flexBreak.AllowMultiple = True
                                            flexBreak.BreakDuration = STime.BreakChunk.Duration
                                            flexBreak.MinService = STime.BreakChunk.MinimumService
                                            flexBreak.ServiceTotal = STime.ServiceChunk.Duration
                                            flexBreak.AutoBreak = Not Segment.Pause_PunchRequired ' When no Punch Required, Auto break is true
                                            If RefrenceToSegment Then
                                                flexBreak.parentSegment = Segment
                                            End If
                                            StartService.FlexBreak = flexBreak
                                            EndService.FlexBreak = flexBreak
                                            StartService.PairedTimePoint = EndService
                                            EndService.PairedTimePoint = StartService

                                        End If
                                    Else
                                        ' Without a pause, the two endpoints are paired with each
                                        ' other.
                                        StartService.PairedTimePoint = EndService
                                        EndService.PairedTimePoint = StartService
                                    End If

                                    TL.TimePoints.Add(StartService)
                                    TL.TimePoints.Add(EndService)
                                End If
                            ElseIf STime.Type = SegmentType.Pause Then
                                'gestire questo cazzo di pausina piccola piccola

                                If STime.BreakChunk.Duration.TotalMinutes > 0 Then
                                    ' Pause-only segments become auto breaks.
                                    TL.AutoBreakChunks.Add(New TS_AutoBreak(STime.BreakChunk.Duration, STime.BreakChunk.MinimumService, Segment.Pause_MinServiceMode, Segment.Pause_AutoBreakRemoveFrom, STime))
                                End If

                            End If
                        End If
                    End If

                Next
            Next
            ' Orders points by time, treating Nothing entries as equal. List.Sort is not stable,
            ' so points at the same time can come out in any order.
            Dim timeSort As Comparison(Of TS_TimeTableTimePoint) = Function(a As TS_TimeTableTimePoint, b As TS_TimeTableTimePoint) If(a Is Nothing Or b Is Nothing, 0, If(a.Time > b.Time, 1, If(a.Time = b.Time, 0, -1)))
            For Each TL In TLines
                If TL IsNot Nothing Then
                    TL.TimePoints.Sort(timeSort)
                    ' Flexibility and limits come from the timetable rather than the segment, so
                    ' every day shares them.
                    TL.Flexibility = TimeTable.Flexibility
                    TL.MaxPartialFlexibility = TimeTable.PartialFlexAmount
                    TL.MaxOverTimeDay = TimeTable.MaxOvertime_day
                    TL.MaxOverTimeWeek = TimeTable.MaxOvertime_week
                    TL.WeekFlexibility = WeekWork
                    TL.WeekFlexibilityRedistributeOrdinaryTime = TimeTable.Weekly_RearrangeHours
                End If
            Next
        Catch ex As Exception
            ' On error the whole result is Nothing, so callers must handle both a Nothing array
            ' and Nothing slots.
            CModule.tsglobal.WriteLog(String.Format("Ex, GenerateTimeLineFromSegment: {0}", ex.Message.ToString), False)
            Return Nothing
        End Try
        Return TLines
    End Function

#End Region
End Class
#End Region
