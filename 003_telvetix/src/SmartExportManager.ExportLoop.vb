' Turns a tree of loops and objects into export text. Rec_SELFormatter walks the tree first and
' gives each loop an SE_DataContainer in the shared SE_DataCollection; the loop's LoopNumber is
' that container's index. RunExportLoop then fills a loop's RecordLoop, clamps it to the minimum
' and maximum counts, and steps Pointer through the records. For each record it runs the children
' into a local builder, then passes the result through the after-rules and appends it to the
' caller's builder. CheckConditional and SetupSums resolve operation operands against the nearest
' enclosing loop of the needed type, which they find through Rec_MatchLoopType. LoopNumber indexes
' FormattedData, so the formatter must run before any loop is executed.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports CModule
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports ToolKit

Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Hands this whole manager to SaveTemplate and returns the Boolean it gives back.
    ''' </summary>
    Public Function Save() As Boolean
        Return SaveTemplate(Me)
    End Function

    ''' <summary>
    ''' Walks the tree depth-first and gives each loop its container before its children, so a
    ''' parent always gets a lower index than its descendants. For example, on an empty collection a
    ''' root loop A holding loop B and object o gives A index 0 and B index 1, and o.LoopNumber
    ''' becomes 0. A non-loop passed in directly leaves the collection unchanged.
    ''' </summary>
    Private Function Rec_SELFormatter(ByVal FormattedData As SE_DataCollection, ByVal Obj As ISERepeatable) As SE_DataCollection
        If TypeOf (Obj) Is SE_Loop Then
            ' ExpCounter is shared with ApplyFilter and Rec_MatchLoopType and goes up once on
            ' every entry into any of them.
            ExpCounter += 1
            Dim IndexOfNewLoop As Integer
            Dim ObjLoop As SE_Loop = Obj
            ' The value returned by Add is used as the new container's index. That index becomes
            ' the loop's LoopNumber, which the rest of this file uses to find the loop's
            ' container.
            IndexOfNewLoop = FormattedData.Add(New SE_DataContainer With {.DataType = ObjLoop.DataType})
            ObjLoop.LoopNumber = IndexOfNewLoop
            'MakeFilter
            FormattedData.Item(IndexOfNewLoop).DataFilter = GenarateFilter(ObjLoop)

            FormattedData.Item(IndexOfNewLoop).LinkLoop(ObjLoop)
            For Each SubObj As ISERepeatable In ObjLoop.SeoToLoop
                ' The recursive call may add containers for nested loops, so its result is
                ' assigned back to keep a single growing collection.
                FormattedData = Rec_SELFormatter(FormattedData, SubObj)
                ' Only direct SE_Object children take this loop's number. Objects inside a nested
                ' loop were already given that loop's number during the recursion.
                If TypeOf (SubObj) Is SE_Object Then
                    CType(SubObj, SE_Object).LoopNumber = ObjLoop.LoopNumber
                End If
            Next
        End If
        Return FormattedData
    End Function

    ''' <summary>
    ''' Returns the record list for a loop. The delegate is picked by the key built from FilterType,
    ''' and a loop with no registered chain falls back to FilterByLoopType.
    ''' </summary>
    Public Function ApplyFilter(ByVal FilterType As List(Of LoopType), ByVal Users As List(Of SmartExportUser), ByVal FilterBy As List(Of Object), ByVal SeLoop As SE_Loop) As List(Of Object)
        Dim Key As String = ""
        ExpCounter += 1
        Key = ""
        ' The key joins the loop type names in list order, as Init registers them, so User then
        ' Day gives "UserDay" and Day then User "DayUser". A chain with no entry in
        ' FilterDelegates takes the source of the loop's own kind.
        FilterType.ForEach(Sub(o) Key &= o.ToString)
        ' A loop with no SemParent is attached to this manager before any filter runs, so the
        ' chosen delegate receives a loop that has a parent.
        If SeLoop.SemParent Is Nothing Then SeLoop.SemParent = Me
        If FilterDelegates.ContainsKey(Key) Then Return FilterDelegates.Item(Key).Invoke(Users, FilterBy, SeLoop)
        Return FilterByLoopType(Users, FilterBy, SeLoop)
    End Function

    ''' <summary>
    ''' Climbs LoopParent to the nearest loop (itself included) whose DataType is Lt and returns its
    ''' container index, or -1 when the root is passed without a match or there is no loop (an
    ''' item outside every loop).
    ''' </summary>
    Public Function Rec_MatchLoopType(ByVal Lt As LoopType, ByVal SeLoop As SE_Loop) As Integer
        ExpCounter += 1
        If SeLoop Is Nothing Then Return -1
        If SeLoop.DataType <> Lt Then
            If IsNothing(SeLoop.LoopParent) Then Return -1
            Return Rec_MatchLoopType(Lt, SeLoop.LoopParent)
        Else
            Return SeLoop.LoopNumber
        End If
    End Function

    ''' <summary>
    ''' Returns True when Obj has no conditional attached. Otherwise it fills Obj1, Obj2 and Obj3 of
    ''' every operation from their matching *_Original values and evaluates the whole attachment
    ''' once, after all the operations are resolved. Each slot is resolved the same way. A loop
    ''' operand is filtered again, an SE_Object is executed against the right record or loop, an
    ''' SE_Group leaves the slot as it was, and any other value is copied as is.
    ''' </summary>
    Public Function CheckConditional(ByVal Obj As ISERepeatable, ByVal Users As List(Of SmartExportUser), ByVal FormattedData As SE_DataCollection, ByVal LastLoop As SE_Loop) As Boolean
        If Not IsNothing(Obj.AttachConditonal) Then
            Dim cndtch As SE_Conditional_Attach = Obj.AttachConditonal
            For Each oper As Operation In cndtch.Operations
                ' The user comes from the nearest enclosing User loop at or above LastLoop.
                ' Outside every User loop the index is -1, so User stays Nothing and the objects
                ' are executed with no user.
                Dim UserIndex As Integer = Rec_MatchLoopType(LoopType.User, LastLoop)
                Dim User As SmartExportUser = Nothing
                If UserIndex <> -1 Then
                    User = CType(FormattedData.Item(UserIndex).LoopData, SmartExportUser)
                End If
                If TypeOf (oper.Obj_Original) Is SE_Loop Then
                    Dim LoopOb As SE_Loop = CType(oper.Obj_Original, SE_Loop)
                    ' The loop operand takes Obj's parent when Obj has one, so it is filtered
                    ' within the same parent as the object being checked.
                    If Not IsNothing(Obj.Parent) Then
                        LoopOb.Parent = Obj.Parent
                    End If
                    ' An Obj1_ItemID of -2 skips the filtering step. The count below then reads
                    ' whatever RecordLoop the operand loop already holds.
                    If oper.Obj1_ItemID <> -2 Then
                        If IsNothing(LastLoop) Then
                            If Not IsNothing(FormattedData) Then
                                LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                            Else
                                LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, Nothing, LoopOb)
                            End If
                        Else
                            LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                        End If
                    End If

                    ' A loop in the first slot stands for its number of records, so the condition
                    ' compares a count and not the list itself.
                    oper.Obj1 = LoopOb.RecordLoop.Count
                ElseIf TypeOf (oper.Obj_Original) Is SE_Object Then
                    ' Static objects are checked first, so memo and counter objects are resolved
                    ' through HandleStaticObject and never use FormattedData.
                    If CType(oper.Obj_Original, SE_Object).DataType = ExportDataTypes.Static Then
                        oper.Obj1 = HandleStaticObject(CType(oper.Obj_Original, SE_Object))
                    ElseIf IsNothing(FormattedData) Or
                        CType(oper.Obj_Original, SE_Object).LoopType = LoopType.Custom Then
                        ' When there is no data collection, or the object's loop type is Custom,
                        ' the object is executed on itself with no user.
                        oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(oper.Obj_Original, Nothing)
                    Else
                        If CType(oper.Obj_Original, SE_Object).DataType = ExportDataTypes.AllLoops Then
                            ' AllLoops objects receive the current loop itself rather than one of
                            ' its records.
                            oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(LastLoop, Nothing)
                        ElseIf CType(oper.Obj_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            ' The object belongs to a different loop type than the current loop,
                            ' so it gets the LoopData of the nearest ancestor of that type. For
                            ' example, a Day object inside a User loop nested in a Day loop at
                            ' index 0 climbs to that Day loop and reads container 0.
                            oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj_Original, SE_Object).LoopType, LastLoop)).LoopData, User)
                        Else
                            ' The object has the current loop's own type, so it is given the
                            ' record at Pointer. An empty record list gives an empty string
                            ' instead.
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User)
                            Else
                                oper.Obj1 = ""
                            End If
                        End If
                    End If
                Else
                    ' A group operand leaves Obj1 holding its earlier value.
                    If Not TypeOf (oper.Obj_Original) Is SE_Group Then oper.Obj1 = oper.Obj_Original
                End If

                ' In the second and third slots a loop operand is filtered in the same way, but
                ' the slot receives the whole record list rather than a count.
                If TypeOf (oper.Obj2_Original) Is SE_Loop Then
                    Dim LoopOb As SE_Loop = CType(oper.Obj2_Original, SE_Loop)
                    LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                    oper.Obj2 = LoopOb.RecordLoop
                ElseIf TypeOf (oper.Obj2_Original) Is SE_Object Then
                    If CType(oper.Obj2_Original, SE_Object).DataType = ExportDataTypes.Static Then
                        oper.Obj2 = HandleStaticObject(CType(oper.Obj2_Original, SE_Object))
                    ElseIf IsNothing(FormattedData) Or
                        CType(oper.Obj2_Original, SE_Object).LoopType = LoopType.Custom Then
                        oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(oper.Obj2_Original, Nothing)
                    Else
                        If (CType(oper.Obj2_Original, SE_Object).DataType = ExportDataTypes.AllLoops) Then
                            oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(LastLoop, Nothing)
                        ElseIf CType(oper.Obj2_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj2_Original, SE_Object).LoopType, LastLoop)).LoopData, User)
                        Else
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User)
                            Else
                                oper.Obj2 = ""
                            End If
                        End If
                    End If
                Else
                    If Not TypeOf (oper.Obj2_Original) Is SE_Group Then oper.Obj2 = oper.Obj2_Original
                End If

                If TypeOf (oper.Obj3_Original) Is SE_Loop Then
                    Dim LoopOb As SE_Loop = CType(oper.Obj3_Original, SE_Loop)
                    LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                    oper.Obj3 = LoopOb.RecordLoop
                ElseIf TypeOf (oper.Obj3_Original) Is SE_Object Then
                    ' For Obj3 the test for no data or Custom type comes before the Static test. A
                    ' static object here is sent to HandleStaticObject only when FormattedData
                    ' exists and its loop type is not Custom.
                    If IsNothing(FormattedData) Or
                        CType(oper.Obj3_Original, SE_Object).LoopType = LoopType.Custom Then
                        oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(oper.Obj3_Original, Nothing)
                    Else
                        If (CType(oper.Obj3_Original, SE_Object).DataType = ExportDataTypes.AllLoops) Then
                            oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(LastLoop, Nothing)
                        ElseIf (CType(oper.Obj3_Original, SE_Object).DataType = ExportDataTypes.Static) Then
                            oper.Obj3 = HandleStaticObject(CType(oper.Obj3_Original, SE_Object))
                        ElseIf CType(oper.Obj3_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj3_Original, SE_Object).LoopType, LastLoop)).LoopData, User)
                        Else
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User)
                            Else
                                oper.Obj3 = ""
                            End If

                        End If
                    End If
                Else
                    If Not TypeOf (oper.Obj3_Original) Is SE_Group Then oper.Obj3 = oper.Obj3_Original
                End If

            Next
            ' The result of the conditional depends only on the operand values written above.
            Return cndtch.Evaluate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resolves the operands of Obj's sums attachment in the same way as CheckConditional, but
    ''' returns nothing; the operations keep the resolved values. Obj1 has no loop branch, so
    ''' anything that is not an SE_Object, loops and groups included, is copied straight into it.
    ''' Only the Obj1 calls and the static calls pass True as the third argument.
    ''' </summary>
    Public Sub SetupSums(ByVal Obj As ISERepeatable, ByVal Users As List(Of SmartExportUser), ByVal FormattedData As SE_DataCollection, ByVal LastLoop As SE_Loop)
        If Not IsNothing(Obj.AttachSums) Then
            Dim Sums As SE_Arithmatic_Attach = Obj.AttachSums
            For Each oper As Operation In Sums.Operations
                Dim UserIndex As Integer = Rec_MatchLoopType(LoopType.User, LastLoop)
                Dim User As SmartExportUser = Nothing
                If UserIndex <> -1 Then
                    User = CType(FormattedData.Item(UserIndex).LoopData, SmartExportUser)
                End If
                ' The user is looked up once per operation, the same way as in CheckConditional.
                If TypeOf (oper.Obj_Original) Is SE_Object Then
                    If CType(oper.Obj_Original, SE_Object).DataType = ExportDataTypes.Static Then
                        oper.Obj1 = HandleStaticObject(CType(oper.Obj_Original, SE_Object), True)
                    ElseIf IsNothing(FormattedData) Or
                        CType(oper.Obj_Original, SE_Object).LoopType = LoopType.Custom Then
                        oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(oper.Obj_Original, Nothing, True)
                    Else
                        If (CType(oper.Obj_Original, SE_Object).DataType = ExportDataTypes.AllLoops) Then
                            oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(LastLoop, Nothing, True)
                        ElseIf CType(oper.Obj_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj_Original, SE_Object).LoopType, LastLoop)).LoopData, User, True)
                        Else
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj1 = CType(oper.Obj_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User, True)
                            Else
                                oper.Obj1 = ""
                            End If

                        End If
                    End If
                Else
                    ' Unlike CheckConditional, a group in the first slot is copied into Obj1 too.
                    oper.Obj1 = oper.Obj_Original
                End If

                If TypeOf (oper.Obj2_Original) Is SE_Loop Then
                    Dim LoopOb As SE_Loop = CType(oper.Obj2_Original, SE_Loop)
                    ' A loop in the second or third slot is filtered against the current record's
                    ' PointerData and yields its full record list.
                    LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                    oper.Obj2 = LoopOb.RecordLoop
                ElseIf TypeOf (oper.Obj2_Original) Is SE_Object Then
                    If CType(oper.Obj2_Original, SE_Object).DataType = ExportDataTypes.Static Then
                        oper.Obj2 = HandleStaticObject(CType(oper.Obj2_Original, SE_Object), True)
                    ElseIf IsNothing(FormattedData) Or
                        CType(oper.Obj2_Original, SE_Object).LoopType = LoopType.Custom Then
                        oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(oper.Obj2_Original, Nothing)
                    Else
                        If (CType(oper.Obj2_Original, SE_Object).DataType = ExportDataTypes.AllLoops) Then
                            oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(LastLoop, Nothing)
                        ElseIf CType(oper.Obj2_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj2_Original, SE_Object).LoopType, LastLoop)).LoopData, User)
                        Else
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj2 = CType(oper.Obj2_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User)
                            Else
                                oper.Obj2 = ""
                            End If
                        End If
                    End If
                Else
                    If Not TypeOf (oper.Obj2_Original) Is SE_Group Then oper.Obj2 = oper.Obj2_Original
                End If

                If TypeOf (oper.Obj3_Original) Is SE_Loop Then
                    Dim LoopOb As SE_Loop = CType(oper.Obj3_Original, SE_Loop)
                    LoopOb.RecordLoop = ApplyFilter(GenarateFilter(LoopOb), Users, FormattedData.Item(LastLoop.LoopNumber).PointerData, LoopOb)
                    oper.Obj3 = LoopOb.RecordLoop
                ElseIf TypeOf (oper.Obj3_Original) Is SE_Object Then
                    If CType(oper.Obj3_Original, SE_Object).DataType = ExportDataTypes.Static Then
                        oper.Obj3 = HandleStaticObject(CType(oper.Obj3_Original, SE_Object), True)
                    ElseIf IsNothing(FormattedData) Or
                        CType(oper.Obj3_Original, SE_Object).LoopType = LoopType.Custom Then
                        oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(oper.Obj3_Original, Nothing)
                    Else
                        If (CType(oper.Obj3_Original, SE_Object).DataType = ExportDataTypes.AllLoops) Then
                            oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(LastLoop, Nothing)
                        ElseIf CType(oper.Obj3_Original, SE_Object).LoopType <> LastLoop.DataType Then
                            oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(FormattedData.Item(Rec_MatchLoopType(CType(oper.Obj3_Original, SE_Object).LoopType, LastLoop)).LoopData, User)
                        Else
                            If LastLoop.RecordLoop.Count > 0 Then
                                oper.Obj3 = CType(oper.Obj3_Original, SE_Object).CallExecute(LastLoop.RecordLoop.Item(LastLoop.Pointer), User)
                            Else
                                oper.Obj3 = ""
                            End If
                        End If
                    End If
                Else
                    If Not TypeOf (oper.Obj3_Original) Is SE_Group Then oper.Obj3 = oper.Obj3_Original
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sends a static object to the manager-held value that matches its DelegateId. Each memo id
    ''' has its own memo field, while all three counter ids share StaticCounter and differ only in
    ''' the object's own delegate id. Any other id returns an empty string. SkipSum is passed on to
    ''' CallExecute unchanged.
    ''' </summary>
    Public Function HandleStaticObject(ByVal Obj As SE_Object, Optional ByVal SkipSum As Boolean = False) As Object

        If Obj.DelegateId = SEObjectDelegate.common_memo_one Then
            Return Obj.CallExecute(MemoOne, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_two Then
            Return Obj.CallExecute(MemoTwo, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_three Then
            Return Obj.CallExecute(MemoThree, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_four Then
            Return Obj.CallExecute(MemoFour, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_five Then
            Return Obj.CallExecute(MemoFive, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_six Then
            Return Obj.CallExecute(MemoSix, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_seven Then
            Return Obj.CallExecute(MemoSeven, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_eight Then
            Return Obj.CallExecute(MemoEight, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_memo_nine Then
            Return Obj.CallExecute(MemoNine, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_counter_static_increment Then
            Return Obj.CallExecute(StaticCounter, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_counter_static_reset Then
            Return Obj.CallExecute(StaticCounter, Nothing, SkipSum)
        ElseIf Obj.DelegateId = SEObjectDelegate.common_counter_static_write Then
            Return Obj.CallExecute(StaticCounter, Nothing, SkipSum)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Runs one loop in full, in this order: the before-rules, loading the records, clamping the
    ''' count, running the children once per accepted record, the after-rules, appending to Sb, then
    ''' releasing the loop's data. When ThInterrupt or the global stop flag is set on entry, nothing
    ''' is produced.
    ''' </summary>
    Public Sub RunExportLoop(ByRef FormattedData As SE_DataCollection, ByRef Sb As Text.StringBuilder, ByRef SeLoop As SE_Loop, ByRef Users As List(Of SmartExportUser), ByRef FilterBy As List(Of Object))
        If Not (ThInterrupt Or CModule.tsglobal.STOP_ALL) Then
            ' Pointer and the minimum are reset on every run, so a minimum rule that does not
            ' apply this time leaves no floor behind.
            SeLoop.Pointer = 0
            Dim ParentSb As New Text.StringBuilder
            Dim LoopRuleParameters As Integer = 0
            SeLoop.MinimumNumberOfLoops = 0
            ' Before-rules are evaluated with empty input. An output that parses as Boolean fills
            ' the next positional LoopParameter, and the list only grows when it is too short, so
            ' later runs reuse the same slots. For example, two Boolean rules fill slots 0 and 1.
            For Each Rule As SE_Rule In SeLoop.Rules
                If Rule.RuleExecutionBefore Then
                    Dim OutPutOk As Boolean = False
                    Dim L As Integer
                    If Boolean.TryParse(Rule.ApplyRule(""), OutPutOk) Then
                        LoopRuleParameters += 1
                        If SeLoop.LoopParameters.Count < LoopRuleParameters Then
                            SeLoop.LoopParameters.Add(New SE_LoopRuleBeforeParameter With {.ExpectedType = GetType(Boolean), .RetrivedValue = False})
                        End If
                        SeLoop.LoopParameters(LoopRuleParameters - 1).RetrivedValue = OutPutOk
                    ElseIf Rule.RuleID = 9 OrElse Rule.Name.ToUpper = "IMPOSTA GIRI MASSIMI".ToUpper OrElse Rule.Name.ToUpper = GLS(languageSection, "ImpGirMax").ToUpper Then
                        If Integer.TryParse(Rule.ApplyRule(""), L) AndAlso Rule.Valid Then
                            SeLoop.MaxNumberOfLoops = ToolKit.extensions.ToInt(Rule.ApplyRule("").ToString)
                        End If
                    ElseIf Rule.RuleID = 8 OrElse Rule.Name.ToUpper = "IMPOSTA GIRI MINIMI".ToUpper OrElse Rule.Name.ToUpper = GLS(languageSection, "ImpGirMin").ToUpper Then
                        If Integer.TryParse(Rule.ApplyRule(""), L) AndAlso Rule.Valid Then
                            SeLoop.MinimumNumberOfLoops = ToolKit.extensions.ToInt(Rule.ApplyRule("").ToString)
                        End If
                    ElseIf Rule.Name = "Shit" AndAlso Rule.Valid Then
                        SeLoop.LoopParameters.Add(New SE_LoopRuleBeforeParameter With {.ExpectedType = GetType(Integer), .RetrivedValue = ToolKit.extensions.ToInt(Rule.ApplyRule("").ToString)})
                    End If
                End If
            Next

            ' Day loops ignore the filters and list one date per day from DateStart.Date onward,
            ' inclusive of ResultSpan.Days. A start at 10:00 and an end at 09:00 two days later
            ' give a span of 1 day 23 hours, so Days is 1 and the list has two dates. A negative
            ' span gives an empty list.
            If SeLoop.DataType = LoopType.Day Then
                Dim DayList = New List(Of Object)
                Dim ResultSpan As TimeSpan = DateEnd - DateStart
                For I As Integer = 0 To ResultSpan.Days
                    DayList.Add(DateStart.Date.AddDays(I))
                Next
                SeLoop.RecordLoop = DayList
            Else
                ' An AllFiltered marker anywhere in FilterBy replaces filtering with a single
                ' placeholder record, so the children run exactly once.
                Dim TotallyFiltered As Boolean = False
                If Not FilterBy Is Nothing Then
                    FilterBy.ForEach(Sub(o)
                                         If TypeOf o Is LoopType Then
                                             If CType(o, LoopType) = LoopType.AllFiltered Then
                                                 TotallyFiltered = True
                                             End If
                                         End If
                                     End Sub)
                End If
                If TotallyFiltered Then
                    SeLoop.RecordLoop = New List(Of Object) From {New Object}
                Else
                    ' Otherwise the records come from the filter that Rec_SELFormatter stored on
                    ' this loop's container.
                    SeLoop.RecordLoop = ApplyFilter(FormattedData.Item(SeLoop.LoopNumber).DataFilter, Users, FilterBy, SeLoop)
                End If
            End If
            ' Placeholder objects are added until the minimum is met. A minimum of 3 with one
            ' record adds two placeholders.
            If SeLoop.RecordLoop.Count < SeLoop.MinimumNumberOfLoops Then
                While SeLoop.RecordLoop.Count < SeLoop.MinimumNumberOfLoops
                    SeLoop.RecordLoop.Add(New Object)
                End While
            End If
            ' A maximum of -1 means no limit. Otherwise the tail is cut off, so five records with
            ' a maximum of 2 become RemoveRange(2, 3), keeping the first two.
            If SeLoop.MaxNumberOfLoops > -1 AndAlso SeLoop.RecordLoop.Count > SeLoop.MaxNumberOfLoops Then
                If SeLoop.MaxNumberOfLoops = 0 Then
                    SeLoop.RecordLoop.Clear()
                Else
                    SeLoop.RecordLoop.RemoveRange(SeLoop.MaxNumberOfLoops, SeLoop.RecordLoop.Count - SeLoop.MaxNumberOfLoops)
                End If
            End If
            Dim ToSbS As String = ""
            ' Pointer itself is the loop variable, so CheckConditional and the child objects read
            ' the current record through it.
            For SeLoop.Pointer = 0 To SeLoop.RecordLoop.Count - 1
                ' The loop acts as both the checked object and the last loop, so its own
                ' conditional can reject single records. A rejected record produces no output.
                If CheckConditional(SeLoop, Users, FormattedData, SeLoop) Then
                    ' Leaving here on a stop request skips both the append to Sb and the clearing
                    ' of the container data below.
                    If ThInterrupt Or CModule.tsglobal.STOP_ALL Then Exit Sub
                    For Each SubObj As ISERepeatable In SeLoop.SeoToLoop
                        ' Children write into ParentSb rather than Sb, so the after-rules can work
                        ' on the loop's whole output.
                        REC_ExecuteObjects(SubObj, SeLoop, ParentSb, FormattedData, Users)
                    Next
                    If ThInterrupt Or CModule.tsglobal.STOP_ALL Then Exit Sub
                End If
            Next
            ToSbS = ParentSb.ToString
            ' After-rules are applied in order, each taking the previous one's output. Rules that
            ' are not Valid are skipped.
            For Each SeRule In SeLoop.Rules
                If SeRule.Valid And Not SeRule.RuleExecutionBefore Then
                    ToSbS = SeRule.ApplyRule(ToSbS)
                End If
            Next
            Sb.Append(ToSbS)
            ' After the output is appended, the container's data and the record list are dropped.
            ' A later run of this loop builds them again.
            FormattedData.Item(SeLoop.LoopNumber).LoopData = Nothing
            FormattedData.Item(SeLoop.LoopNumber).OtherLoopData = Nothing
            SeLoop.RecordLoop = Nothing
        End If
    End Sub

End Class
