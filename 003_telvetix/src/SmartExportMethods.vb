''' <summary>
''' Helpers of Smart Export shared by the manager, the schedules and the filters.
''' </summary>
Public Module SmartExportMethods

#Region "Template loading"
    ''' <summary>
    ''' Makes a template read from JSON runnable: rebuilds the catalogue tables, links each field's
    ''' Execute again by DelegateId and each rule's code by RuleID, and sets Parent, LoopParent and
    ''' SemParent through the whole tree, condition and sum operands included.
    ''' </summary>
    Public Sub RegenerateSmartExport(ByRef SE As SmartExportManager)
        SE.RebuildCatalogue()
        For Each Item In SE.ObjectExport_List
            RelinkItem(SE, Item, Nothing, Nothing)
        Next
    End Sub

    Private Sub RelinkItem(SE As SmartExportManager, Item As ISERepeatable, Parent As ISERepeatable, LoopParent As SE_Loop)
        If Item Is Nothing Then Exit Sub
        Item.Parent = Parent
        If TypeOf Item Is SE_Object Then
            RelinkObject(SE, CType(Item, SE_Object))
        ElseIf TypeOf Item Is SE_Loop Then
            Dim L As SE_Loop = CType(Item, SE_Loop)
            L.LoopParent = LoopParent
            L.SemParent = SE
            RelinkRules(SE, L.Rules)
            For Each Child In L.SeoToLoop
                RelinkItem(SE, Child, L, L)
            Next
        ElseIf TypeOf Item Is SE_Group Then
            Dim G As SE_Group = CType(Item, SE_Group)
            RelinkRules(SE, G.Rules)
            For Each Child In G.GroupedObjects
                RelinkItem(SE, Child, G, LoopParent)
            Next
        ElseIf TypeOf Item Is SE_Conditional_Flow Then
            Dim F As SE_Conditional_Flow = CType(Item, SE_Conditional_Flow)
            RelinkRules(SE, F.Rules)
            For Each Child In F.TrueNodes
                RelinkItem(SE, Child, F, LoopParent)
            Next
            For Each Child In F.FalseNodes
                RelinkItem(SE, Child, F, LoopParent)
            Next
        End If
        If Item.AttachConditonal IsNot Nothing Then
            Item.AttachConditonal.Parent = Item
            RelinkOperations(SE, Item.AttachConditonal.Operations, Parent, LoopParent)
        End If
        If Item.AttachSums IsNot Nothing Then
            Item.AttachSums.Parent = Item
            RelinkOperations(SE, Item.AttachSums.Operations, Parent, LoopParent)
        End If
    End Sub

    ''' <summary>
    ''' Operands are stored as copies of the fields and loops they name, so they are linked like
    ''' the tree items, in the context of the item the operations belong to.
    ''' </summary>
    Private Sub RelinkOperations(SE As SmartExportManager, Operations As List(Of Operation), Parent As ISERepeatable, LoopParent As SE_Loop)
        If Operations Is Nothing Then Exit Sub
        For Each Op In Operations
            For Each Operand In {Op.Obj_Original, Op.Obj2_Original, Op.Obj3_Original}
                If TypeOf Operand Is ISERepeatable Then
                    RelinkItem(SE, CType(Operand, ISERepeatable), Parent, LoopParent)
                End If
            Next
        Next
    End Sub

    Private Sub RelinkObject(SE As SmartExportManager, Obj As SE_Object)
        Obj.SemParent = SE
        Dim Def As SE_Object = SE.InternalObject_List.FirstOrDefault(Function(x) x.DelegateId = Obj.DelegateId)
        If Def IsNot Nothing Then Obj.Execute = Def.Execute
        RelinkRules(SE, Obj.Rules)
    End Sub

    Private Sub RelinkRules(SE As SmartExportManager, Rules As IEnumerable(Of SE_Rule))
        If Rules Is Nothing Then Exit Sub
        For Each R In Rules
            Dim Def As SE_Rule = SE.Rule_List.FirstOrDefault(Function(x) x.RuleID = R.RuleID)
            If Def IsNot Nothing Then
                R.RuleCode = Def.RuleCode
                R.Filter = Def.Filter
            End If
        Next
    End Sub
#End Region

#Region "Loops"
    ''' <summary>
    ''' Adds to the loop its own copies of the rules that fit its kind: the length rules and the
    ''' minimum/maximum number of rounds fit every loop, the record inclusion rules the calculated
    ''' loops, the out-of-period rule the absence period loops.
    ''' </summary>
    Public Sub GetLoopRules(Rules As List(Of SE_Rule), SeLoop As SE_Loop)
        Dim Fit As RuleFilterFlag = RuleFilterFlag.LengthRules Or RuleFilterFlag.LoopLength
        Select Case SeLoop.DataType
            Case LoopType.CalcCalendar, LoopType.CalcRecords
                Fit = Fit Or RuleFilterFlag.CalcLoopRules
            Case LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup
                Fit = Fit Or RuleFilterFlag.AbsenceLoopRules
        End Select
        For Each R In Rules.Where(Function(x) (x.Filter And Fit) <> 0)
            SeLoop.Rules.Add(R.Clone)
        Next
    End Sub

    ''' <summary>
    ''' Absences of the user that touch the export period, one item per absence record
    ''' (AbsencePeriod) or per run of consecutive records with the same code (AbsencePeriodGroup).
    ''' Each item is a List(Of Object) holding the user and the record or AbsenceGroup. With the
    ''' loop's out-of-period rule valid, records running over the period are cut to it (Split) or
    ''' left out (Ignora).
    ''' </summary>
    Public Function FilterAbsencePeriods(SeLoop As SE_Loop, Absences As List(Of mdlData.UserSchedulesEx), User As SmartExportUser) As List(Of Object)
        Dim Result As New List(Of Object)
        If Absences Is Nothing Then Return Result
        Dim PeriodStart As Date = SeLoop.SemParent.DateStart.Date
        Dim PeriodEnd As Date = SeLoop.SemParent.DateEnd.Date

        Dim Action As Integer = 0
        Dim OutRule As SE_Rule = SeLoop.Rules.FirstOrDefault(Function(r) r.RuleID = 10)
        If OutRule IsNot Nothing AndAlso OutRule.Valid AndAlso OutRule.ValueList IsNot Nothing AndAlso OutRule.ValueList.Count > 0 Then
            Action = ToolKit.extensions.ToInt(OutRule.ValueList(0).Value)
        End If

        Dim Records As New List(Of mdlData.UserSchedulesEx_Record)
        For Each Ex In Absences
            For Each Rec In Ex.Records
                If Rec.exLen_days < 1 OrElse Rec.dayStart.Date > PeriodEnd OrElse Rec.EndDay.Date < PeriodStart Then Continue For
                Dim Outside As Boolean = Rec.dayStart.Date < PeriodStart OrElse Rec.EndDay.Date > PeriodEnd
                If Outside AndAlso Action = 2 Then Continue For
                If Outside AndAlso Action = 1 Then
                    Dim First As Date = If(Rec.dayStart.Date < PeriodStart, PeriodStart, Rec.dayStart.Date)
                    Dim Last As Date = If(Rec.EndDay.Date > PeriodEnd, PeriodEnd, Rec.EndDay.Date)
                    Dim Cut As New mdlData.UserSchedulesEx_Record With {
                        .idEx = Rec.idEx,
                        .subject = Rec.subject,
                        .dayStart = First,
                        .exLen_days = CInt((Last - First).TotalDays) + 1,
                        .exLen_time = Rec.exLen_time,
                        .exWhy = Rec.exWhy,
                        .exCode = Rec.exCode,
                        .cloud_cod = Rec.cloud_cod
                    }
                    Records.Add(Cut)
                Else
                    Records.Add(Rec)
                End If
            Next
        Next
        Records = Records.OrderBy(Function(r) r.dayStart).ToList

        If SeLoop.DataType = LoopType.AbsencePeriodGroup Then
            Dim Group As AbsenceGroup = Nothing
            For Each Rec In Records
                Dim Joins As Boolean = Group IsNot Nothing AndAlso
                    Group.Absences.Last.exCode = Rec.exCode AndAlso
                    Rec.dayStart.Date <= Group.Absences.Last.EndDay.Date.AddDays(1)
                If Not Joins Then
                    Group = New AbsenceGroup
                    Result.Add(New List(Of Object) From {User, Group})
                End If
                Group.Absences.Add(Rec)
            Next
        Else
            For Each Rec In Records
                Result.Add(New List(Of Object) From {User, Rec})
            Next
        End If
        Return Result
    End Function
#End Region

#Region "Data read for the export"
    ''' <summary>
    ''' True when the record carries the result of a calculation (its corrections).
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function hasCorrections(Rec As TS_Record) As Boolean
        Return Rec.Corrections IsNot Nothing
    End Function

    ''' <summary>
    ''' True when the calculation took the record out (no service, or a work code the user may not
    ''' use), so it is left out of the export.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function hasRemove(Rec As TS_Record) As Boolean
        Return Rec.Corrections IsNot Nothing AndAlso Rec.Corrections.CalculationState = RecordCalculationState.CalculationLocked
    End Function

    ''' <summary>
    ''' Where the schedule was read from: every UserSchedulesEx is read from the schedule
    ''' exceptions table.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function file_type(Schedule As mdlData.UserSchedulesEx) As String
        Return Storage.Schedule_file_type
    End Function

    ''' <summary>
    ''' The kind of schedule: the rows of the schedule exceptions table are absences (a code and a
    ''' reason over whole days or a number of minutes a day).
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function schedule_type(Schedule As mdlData.UserSchedulesEx) As ScheduleType
        Return ScheduleType.absence
    End Function
#End Region

End Module

''' <summary>
''' Where schedules are stored.
''' </summary>
Public Module Storage
    ''' <summary>
    ''' The table of the schedule exceptions (absences of users and departments).
    ''' </summary>
    Public Const Schedule_file_type As String = "ts_schedules_ex"
End Module

''' <summary>
''' Kinds of schedule.
''' </summary>
Public Enum ScheduleType
    absence = 0
End Enum
