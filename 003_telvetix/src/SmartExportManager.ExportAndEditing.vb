' Builds an export file by walking a tree of export items (plain objects, loops and groups), and
' edits that tree. StartExport resets the counters and loads the user data once. It links every
' object to this manager and formats the top-level loops into an SE_DataCollection. It then walks
' ObjectExport_List and appends all text to one StringBuilder. REC_ExecuteObjects renders one item
' at a loop's current pointer and hands nested loops to RunExportLoop. The editing methods change
' ObjectExport_List or the SelectedLoop children, then refresh the loop selection and Object_List,
' in that order.
Imports System.ComponentModel
Imports CModule
Imports Devart.Data.MySql
Imports ToolKit

Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged

#Region "Variabili"

#Region "Thread Management"
    ' ThMain and ThInterrupt are declared in SmartExportManager.vb.
#End Region

#Region "Informazioni Export"
#End Region

#Region "Export Settings Objects"
    ' Object_List and Rule_List are declared in SmartExportManager.vb.
#End Region

#Region "Registri Temporanei e Variabili"
    ' LinkGetter is declared in SmartExportManager.vb.
#End Region

#Region "Properties"
#End Region

#End Region

#Region "Export Core Methods"
    ''' <summary>
    ''' Renders one item against the current iteration of SeLoop and appends its text to SbLocal.
    ''' The first steps store the current record and the other loops' pointers in the FormattedData
    ''' slot for SeLoop.LoopNumber. Lookups through Rec_MatchLoopType in this call and in nested
    ''' loops then see this iteration's data.
    ''' </summary>
    Public Sub REC_ExecuteObjects(ByRef OBJ As ISERepeatable, ByRef SeLoop As SE_Loop, ByRef SbLocal As Text.StringBuilder, ByRef FormattedData As SE_DataCollection, ByRef Users As List(Of SmartExportUser))
        ' An interrupt leaves before FormattedData is touched, so nothing is appended for this
        ' item.
        If ThInterrupt Or tsglobal.STOP_ALL Then Exit Sub
        ' Pointer must be a valid index into RecordLoop.
        FormattedData(SeLoop.LoopNumber).LoopData = SeLoop.RecordLoop.Item(SeLoop.Pointer)
        FormattedData(SeLoop.LoopNumber).OtherLoopData = SeLoop.GetOtherLoopPointers()
        If TypeOf OBJ Is SE_Object Then
            Dim SeObj As SE_Object = OBJ
            ' For a lone object, sums are set up before the condition is tested, so they update
            ' even when the object prints nothing. Inside a group, the order is reversed.
            SetupSums(SeObj, Users, FormattedData, SeLoop)
            If CheckConditional(SeObj, Users, FormattedData, SeLoop) Then
                ' If the object reads a different loop type than the loop being walked, its record
                ' comes from the FormattedData slot of the enclosing loop of that type. Custom
                ' objects run on themselves, AllLoops objects run on the loop, and Static objects
                ' go through HandleStaticObject.
                If SeObj.LoopType <> SeLoop.DataType Then
                    If SeObj.DataType = ExportDataTypes.Custom Then
                        SbLocal.Append(SeObj.CallExecute(SeObj, Nothing, False))
                    ElseIf SeObj.DataType = ExportDataTypes.AllLoops Then
                        SbLocal.Append(SeObj.CallExecute(SeLoop, Nothing, False))
                    ElseIf SeObj.DataType = ExportDataTypes.Static Then
                        SbLocal.Append(HandleStaticObject(SeObj, False))
                    Else
                        ' Rec_MatchLoopType gives -1 when no User loop is in the chain. UL then
                        ' stays Nothing, and the object runs with no user context.
                        Dim Ulx As Integer = Rec_MatchLoopType(LoopType.User, SeLoop)
                        Dim UL As SmartExportUser = Nothing
                        If Ulx <> -1 Then UL = CType(FormattedData(Ulx).LoopData, SmartExportUser)
                        ' The slot chosen for the object's own LoopType supplies the record. In a
                        ' Day loop nested in a User loop, a User-type object gets the user record
                        ' stored one level up.
                        SbLocal.Append(SeObj.CallExecute(FormattedData(Rec_MatchLoopType(SeObj.LoopType, SeLoop)).LoopData, UL, False))
                    End If
                Else
                    If SeObj.DataType = ExportDataTypes.Custom Then
                        SbLocal.Append(SeObj.CallExecute(SeObj, Nothing, False))
                    ElseIf SeObj.DataType = ExportDataTypes.Static Then
                        SbLocal.Append(HandleStaticObject(SeObj, False))
                    ElseIf SeObj.DataType = ExportDataTypes.AllLoops Then
                        SbLocal.Append(SeObj.CallExecute(SeLoop, Nothing, False))
                    Else
                        Dim Ulx As Integer = Rec_MatchLoopType(LoopType.User, SeLoop)
                        Dim UL As SmartExportUser = Nothing
                        If Ulx <> -1 Then UL = CType(FormattedData(Ulx).LoopData, SmartExportUser)
                        ' Same loop type, so the record at the current pointer is passed directly.
                        SbLocal.Append(SeObj.CallExecute(SeLoop.RecordLoop.Item(SeLoop.Pointer), UL, False))
                    End If
                End If
            Else
                'Non eseguire la procedura perchè non rispetta le condizioni
            End If
        ElseIf TypeOf OBJ Is SE_Loop Then
            ' A nested loop starts from the PointerData held in this loop's slot and writes into
            ' the same SbLocal.
            RunExportLoop(FormattedData, SbLocal, CType(OBJ, SE_Loop), Users, FormattedData(SeLoop.LoopNumber).PointerData)
        ElseIf TypeOf OBJ Is SE_Group Then
            ' Group output is gathered apart so that the group's rules work on the joined text of
            ' all members, not on each one.
            Dim GroupStringBuilder As New Text.StringBuilder
            Dim Grp As SE_Group = OBJ
            ' The group condition gates every member. Each member is then tested again on its own
            ' condition.
            If CheckConditional(Grp, Users, FormattedData, SeLoop) Then
                For Each SeObj As SE_Object In Grp.GroupedObjects
                    If CheckConditional(SeObj, Users, FormattedData, SeLoop) Then
                        SetupSums(SeObj, Users, FormattedData, SeLoop)
                        If SeObj.LoopType <> SeLoop.DataType Then
                            If SeObj.DataType = ExportDataTypes.Custom Then
                                GroupStringBuilder.Append(SeObj.CallExecute(SeObj, Nothing, False))
                            ElseIf SeObj.DataType = ExportDataTypes.Static Then
                                GroupStringBuilder.Append(HandleStaticObject(SeObj, False))
                            ElseIf SeObj.DataType = ExportDataTypes.AllLoops Then
                                GroupStringBuilder.Append(SeObj.CallExecute(SeLoop, Nothing, False))
                            Else
                                Dim Ulx As Integer = Rec_MatchLoopType(LoopType.User, SeLoop)
                                Dim UL As SmartExportUser = Nothing
                                If Ulx <> -1 Then UL = CType(FormattedData(Ulx).LoopData, SmartExportUser)
                                GroupStringBuilder.Append(SeObj.CallExecute(FormattedData(Rec_MatchLoopType(SeObj.LoopType, SeLoop)).LoopData, UL, False))
                            End If
                        Else
                            If SeObj.DataType = ExportDataTypes.Custom Then
                                GroupStringBuilder.Append(SeObj.CallExecute(SeObj, Nothing, False))
                            ElseIf SeObj.DataType = ExportDataTypes.Static Then
                                GroupStringBuilder.Append(HandleStaticObject(SeObj, False))
                            ElseIf SeObj.DataType = ExportDataTypes.AllLoops Then
                                GroupStringBuilder.Append(SeObj.CallExecute(SeLoop, Nothing, False))
                            Else
                                Dim Ulx As Integer = Rec_MatchLoopType(LoopType.User, SeLoop)
                                Dim UL As SmartExportUser = Nothing
                                If Ulx <> -1 Then UL = CType(FormattedData(Ulx).LoopData, SmartExportUser)
                                GroupStringBuilder.Append(SeObj.CallExecute(SeLoop.RecordLoop.Item(SeLoop.Pointer), UL, False))
                            End If
                        End If
                    Else
                        'Non eseguire la procedura perchè non rispetta le condizioni
                    End If
                Next
                Dim GS As String = GroupStringBuilder.ToString
                ' Rules run in list order, and each works on the output of the one before. Invalid
                ' rules are skipped, so with no valid rule the text passes unchanged.
                For Each Ru In Grp.Rules
                    If Ru.Valid = True Then
                        GS = Ru.ApplyRule(GS)
                    End If
                Next
                SbLocal.Append(GS)
            End If
        End If
        ' A second check lets the caller stop after a long nested loop.
        If ThInterrupt Or tsglobal.STOP_ALL Then Exit Sub
    End Sub
    ''' <summary>
    ''' Only SE_Object items receive SemParent. Loops and groups are walked for their children but
    ''' are not assigned themselves.
    ''' </summary>
    Private Sub LinkSEObjectsToSEM(ByRef Obj As ISERepeatable, ByRef SEM As SmartExportManager)
        If TypeOf Obj Is SE_Object Then
            CType(Obj, SE_Object).SemParent = SEM
        ElseIf TypeOf Obj Is SE_Loop Then
            ' Recursion follows the nesting, so objects at any depth inside loops are reached.
            For Each IR In CType(Obj, SE_Loop).SeoToLoop
                LinkSEObjectsToSEM(IR, SEM)
            Next
        ElseIf TypeOf Obj Is SE_Group Then
            For Each GR In CType(Obj, SE_Group).GroupedObjects
                LinkSEObjectsToSEM(GR, SEM)
            Next
        End If
    End Sub
    Public Sub StartOnThread()
        ' The export runs on a new thread held in ThMain, and this call returns at once. The
        ' outcome arrives only through RaiseExportFinished.
        ThMain = New Threading.Thread(Sub()
                                          StartExport()
                                      End Sub)
        ThMain.Start()
    End Sub
    Public Sub StartExport()
        Try
            ' FN is only the first choice of name. The folder redirect and the rename step below
            ' may replace it.
            Dim FN As String = ExportFileSettings.WriteFullName(Me)
            'Imposta i contatori slla loro condizione iniziale
            ExpCounter = 0
            StaticCounter = 0
            'Prepara la variabile che contieni i dati che formare il file
            MemoOne = 0
            MemoTwo = 0
            MemoThree = 0
            MemoFour = 0
            MemoFive = 0
            MemoSix = 0
            MemoSeven = 0
            MemoEight = 0
            MemoNine = 0
            Dim ExportSb As New Text.StringBuilder
            'Scarica i dati necessari dalla struttura
            Dim Users As List(Of SmartExportUser) = RetriveDataFromDB(Subject, DateStart, DateEnd)

            Dim FormattedData As SE_DataCollection = New SE_DataCollection
            Dim PreCompileOp = New Text.StringBuilder
            ' SemParent must be set on every object before formatting and execution begin.
            For Each eoe In ObjectExport_List
                LinkSEObjectsToSEM(eoe, Me)
            Next
            ' Only top-level loops are formatted. Rec_SELFormatter returns the collection, which
            ' is assigned back on each pass so that later loops build on earlier ones.
            For Each eoe In ObjectExport_List.Where(Function(Obj) TypeOf Obj Is SE_Loop)
                FormattedData = Rec_SELFormatter(FormattedData, eoe)
            Next

            For Each SeOe In ObjectExport_List
                If TypeOf SeOe Is SE_Loop Then
                    Dim CSeLoop As SE_Loop = SeOe
                    RunExportLoop(FormattedData, ExportSb, CSeLoop, Users, Nothing)
                ElseIf TypeOf SeOe Is SE_Object Then
                    Dim SeObj As SE_Object = SeOe
                    ' Top-level objects have no enclosing loop, so Nothing is passed for the data
                    ' collection and the loop. A Static object goes through HandleStaticObject,
                    ' and any other object runs on itself.
                    SetupSums(SeObj, Users, Nothing, Nothing)
                    If CheckConditional(SeObj, Users, Nothing, Nothing) Then
                        If SeObj.DataType = ExportDataTypes.Static Then
                            ExportSb.Append(HandleStaticObject(SeObj, False))
                        Else
                            ExportSb.Append(SeObj.CallExecute(SeObj, Nothing, False))
                        End If
                    End If
                ElseIf TypeOf SeOe Is SE_Group Then
                    Dim GroupText As String = ""
                    ' A top-level group joins the output of each member in list order, then
                    ' applies its valid rules to the whole text.
                    For Each SeOb As SE_Object In CType(SeOe, SE_Group).GroupedObjects
                        GroupText &= SeOb.CallExecute(SeOb, Nothing, False)
                    Next
                    For Each Ru In CType(SeOe, SE_Group).Rules
                        If Ru.Valid = True Then
                            GroupText = Ru.ApplyRule(GroupText)
                        End If
                    Next
                    ExportSb.Append(GroupText)
                End If
                ' Interruption is checked after each top-level item. Once it is set, the run
                ' reports interrupted below and writes no file.
                If ThInterrupt Or tsglobal.STOP_ALL Then
                    Exit For
                End If
            Next
            If ThInterrupt Or tsglobal.STOP_ALL Then
                RaiseExportFinished(New SEFinishedEventArgs(FinishState.interrupted, _ExportCounter))
                Exit Sub
            End If
            Dim Enc As System.Text.Encoding
            ' The names "Defualt" and "default" both map to Encoding.Default. Any other name goes
            ' to GetEncoding, for example "utf-8" gives UTF-8. An unknown name lands in the Catch
            ' and falls back to Default, so the export goes on.
            If ExportFileSettings.FileEncoding = "Defualt" Then
                Enc = System.Text.Encoding.Default
            Else
                Try
                    If ExportFileSettings.FileEncoding = "default" Then
                        Enc = System.Text.Encoding.Default
                    Else
                        Enc = System.Text.Encoding.GetEncoding(ExportFileSettings.FileEncoding)
                    End If
                Catch ex As Exception
                    Enc = System.Text.Encoding.Default
                End Try

            End If
            Try
                ' If the target folder is missing, the folder is compared with the parent of the
                ' profile folder. With profile C:\Users\a and target C:\Users\b\x, the target
                ' holds C:\Users but not C:\Users\a, so the file goes to the SmartExport folder
                ' under the user's documents. Any other missing folder is created in place.
                If System.IO.Directory.Exists(ExportFileSettings.FileFolder) = False Then
                    Dim Path1 As String = ExportFileSettings.FileFolder
                    Dim Path2 As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                    Dim DocPath As String = (New System.IO.DirectoryInfo(Path2)).Parent.FullName
                    If Not Path1.Contains(Path2) AndAlso Path1.Contains(DocPath) Then
                        'Trying to to save in C:\ServizioFTP\ABC\1.csv and the Profile doc file is in C:\Users\xxxx or C:\Documents and Settings on the older one
                        FN = tsglobal.Folder.UserDocs & "SmartExport\" & ExportFileSettings.FileName
                        If Not System.IO.Directory.Exists(tsglobal.Folder.UserDocs & "SmartExport\") Then
                            System.IO.Directory.CreateDirectory(tsglobal.Folder.UserDocs & "SmartExport\")
                        End If
                    Else
                        System.IO.Directory.CreateDirectory(ExportFileSettings.FileFolder)
                    End If
                End If
                ' Each pass rebuilds the name from the current FN, so suffixes stack. If out.csv
                ' and out(1).csv exist, the result is out(1)(2).csv, not out(2).csv. The loop runs
                ' on the UI thread through MainForm.Invoke; a run without a form (a schedule) runs
                ' it here.
                If ExportFileSettings.RenameFileAtWrite = True Then
                    'Nessuno deve toccare il file mentre lo rinomino
                    Dim Rename As Action = Sub()
                                               Dim Conta As Integer = 0
                                               Do While System.IO.File.Exists(FN)
                                                   Conta += 1
                                                   FN = IO.Path.Combine(IO.Path.GetDirectoryName(FN), IO.Path.GetFileNameWithoutExtension(FN) & "(" & Conta.ToString & ")" & System.IO.Path.GetExtension(FN))
                                               Loop
                                           End Sub
                    ' Invoke waits until Rename ends, so FN holds the final name before the write
                    ' below.
                    If MainForm IsNot Nothing AndAlso MainForm.IsHandleCreated Then
                        MainForm.Invoke(Rename)
                    Else
                        Rename()
                    End If
                End If
                ' For an existing file, Increment appends and Overwrite overwrites. Any other
                ' FileAction writes nothing. After a rename the name is always new, so the file is
                ' written fresh. The text is written in the chosen encoding.
                If System.IO.File.Exists(FN) Then
                    If ExportFileSettings.FileAction = FileActions.Increment Then
                        System.IO.File.AppendAllText(FN, ExportSb.ToString, Enc)
                    ElseIf ExportFileSettings.FileAction = FileActions.Overwrite Then
                        System.IO.File.WriteAllText(FN, ExportSb.ToString, Enc)
                    End If
                Else
                    System.IO.File.WriteAllText(FN, ExportSb.ToString, Enc)
                End If
            Catch ex As Exception
                RaiseExportFinished(New SEFinishedEventArgs(FinishState.Failed, _ExportCounter))
                MessageBox.Show(MainForm, $"La creazione del file non è andata a buon fine{NL}{NL}Verifica che il percorso selezionato esista e non sia protetto da scrittura.", "Scrittura fallita", MessageBoxButtons.OK, MessageBoxIcon.Error)
                WriteLog($"SmartExport - File Creation Failed:{ex.Message}", True)
                Exit Sub
            End Try

        Catch ex As Exception
            RaiseExportFinished(New SEFinishedEventArgs(FinishState.Failed, _ExportCounter))
            WriteLog($"SmartExport - Export Failed:{ex.Message}", True)
            Exit Sub
        End Try
        ' Reached only when no Catch returned and no interrupt was seen, so a single finished
        ' event is raised per run.
        RaiseExportFinished(New SEFinishedEventArgs(FinishState.success, _ExportCounter))
    End Sub
    ''' <summary>
    ''' The chosen template is cloned so the tree never shares an instance with it. A selected group
    ''' receives the clone. With no loop selected, it goes to the top level. Otherwise it goes into
    ''' the group holding the selected item, or else into SelectedLoop. The new TreeNodeView is
    ''' returned for the UI.
    ''' </summary>
    Public Function AddSelectedObject() As TreeNode
        Dim Obj As SE_Object = SelectedInternalExportObject.Clone
        If TypeOf SelectedExportObject Is SE_Group Then
            CType(SelectedExportObject, SE_Group).GroupedObjects.Add(Obj)
            Obj.Parent = SelectedExportObject
        ElseIf IsNothing(SelectedLoop) Then
            ObjectExport_List.Add(Obj)
        Else
            ' An AllLoops object gets the loop type's name appended, so one template can be told
            ' apart in each loop it is added to.
            If Obj.DataType = ExportDataTypes.AllLoops Then
                Obj.Name &= " " & LoopTypeToString(SelectedLoop.LoopType)
            End If
            If TypeOf SelectedExportObject.Parent Is SE_Group Then
                CType(SelectedExportObject.Parent, SE_Group).GroupedObjects.Add(Obj)
                Obj.Parent = SelectedExportObject.Parent
            Else
                SelectedLoop.AddNewItem(Obj)
                Obj.Parent = SelectedLoop
            End If
        End If
        Return Obj.TreeNodeView
    End Function
    Public Sub AddNewGroup(Name As String)
        ' With no selected loop, the group sits at the top level with LoopType Custom and a
        ' Nothing Parent. Otherwise it takes the loop's type and is added to that loop.
        Dim SEG As New SE_Group With {
            .Name = Name,
            .Parent = SelectedLoop,
            .LoopType = If(IsNothing(SelectedLoop), LoopType.Custom, SelectedLoop.LoopType)
        }
        Dim SeRu As New List(Of SE_Rule)
        ' Each group gets its own clones of the rules flagged LengthRules, so editing a group's
        ' rules leaves Rule_List unchanged.
        Rule_List.Where(Function(x) x.Filter.HasFlag(RuleFilterFlag.LengthRules)).ToList.ForEach(Sub(IR)
                                                                                                     SeRu.Add(IR.Clone)
                                                                                                 End Sub)

        SEG.Rules = SeRu
        If Not (IsNothing(SelectedLoop)) Then
            SelectedLoop.AddNewItem(SEG)
        Else
            ObjectExport_List.Add(SEG)
        End If
        ' The selection flags are rebuilt before Object_List, since GetLinkObjects works on the
        ' current selection.
        GetLoopSelection()
        Object_List = GetLinkObjects(SelectedLoop)
    End Sub
    ''' <summary>
    ''' Walks up the Parent chain and returns the first ancestor that is an SE_Loop. Ie itself is
    ''' never returned, and the result is Nothing at the top. For a group inside a loop, the result
    ''' is that loop.
    ''' </summary>
    Public Function FindLastLoop(Ie As ISERepeatableContainer) As SE_Loop
        If IsNothing(Ie) Then
            Return Nothing
        ElseIf IsNothing(Ie.Parent) Then
            Return Nothing
        ElseIf TypeOf Ie.Parent Is SE_Loop Then
            Return Ie.Parent
        Else
            Return FindLastLoop(Ie.Parent)
        End If
    End Function
    ''' <summary>
    ''' Parent is the selected container, and LoopParent the nearest loop enclosing the new one:
    ''' the selected container when it is a loop, otherwise the nearest loop above it.
    ''' </summary>
    Private Function createNewLoop(Type As LoopType) As SE_Loop
        Dim NewSeoLoop As New SE_Loop With {
            .LoopParent = If(TypeOf SelectedLoop Is SE_Loop, CType(SelectedLoop, SE_Loop), FindLastLoop(SelectedLoop)),
            .Parent = SelectedLoop,
            .DataType = Type,
            .SemParent = Me
        }
        ' The new loop takes its rules from Rule_List before it is placed in the tree.
        GetLoopRules(Rule_List, NewSeoLoop)
        Return NewSeoLoop
    End Function
    Public Sub AddNewLoop(Type As LoopType)
        Dim NewSeoLoop As SE_Loop = createNewLoop(Type)
        If IsNothing(SelectedLoop) Then
            ObjectExport_List.Add(NewSeoLoop)
        Else
            SelectedLoop.AddNewItem(NewSeoLoop)
        End If
        ' The new loop becomes the selection, so the next items added go inside it.
        SelectedLoop = NewSeoLoop
        GetLoopSelection()
        Object_List = GetLinkObjects(SelectedLoop)
    End Sub
    Public Sub CopySelectedObject(Obj As ISERepeatable)
        ' A copy is appended to the same container as the original, not placed beside it. Items
        ' without a Parent go to the top-level list.
        If TypeOf Obj Is SE_Object Then
            Dim SeObj As SE_Object = Obj
            Dim Oo As SE_Object = SeObj.Clone
            If TypeOf SeObj.Parent Is SE_Loop Then
                CType(SeObj.Parent, SE_Loop).AddNewItem(Oo)
            ElseIf TypeOf SeObj.Parent Is SE_Group Then
                CType(SeObj.Parent, SE_Group).GroupedObjects.Add(Oo)
            ElseIf IsNothing(SeObj.Parent) Then
                ObjectExport_List.Add(Oo)
            End If
        ElseIf TypeOf Obj Is SE_Loop Then
            Dim SeObj As SE_Loop = Obj
            Dim Oo = SeObj.Clone
            If Not (IsNothing(SeObj.Parent)) Then
                CType(SeObj.Parent, ISERepeatableContainer).AddNewItem(Oo)
            Else
                ObjectExport_List.Add(Oo)
            End If
        ElseIf TypeOf Obj Is SE_Group Then
            Dim SeGr As SE_Group = Obj
            If IsNothing(SeGr.Parent) Then
                ObjectExport_List.Add(SeGr.clone)
            Else
                ' A group with a parent is treated here as living inside an SE_Loop.
                CType(SeGr.Parent, SE_Loop).AddNewItem(SeGr.clone)
            End If
        End If
        GetLoopSelection()
        Object_List = GetLinkObjects(SelectedLoop)
    End Sub
    Public Sub DeleteSelectedObject(Obj As ISERepeatable)
        ' Each case removes the item from the container that holds it, chosen by the type of its
        ' Parent.
        If TypeOf Obj Is SE_Object Then
            Dim SeObj As SE_Object = Obj
            If TypeOf SeObj.Parent Is SE_Loop Then
                CType(SeObj.Parent, SE_Loop).RemoveItem(SeObj)
            ElseIf TypeOf SeObj.Parent Is SE_Group Then
                CType(SeObj.Parent, SE_Group).GroupedObjects.Remove(SeObj)
            ElseIf IsNothing(SeObj.Parent) Then
                ObjectExport_List.Remove(SeObj)
            End If
        ElseIf TypeOf Obj Is ISERepeatableContainer Then
            ' Deleting a container moves the selection up to its parent, or clears it at the top
            ' level, so the selection never points at a removed loop.
            Dim SeLo As ISERepeatableContainer = Obj
            If Not (IsNothing(SeLo.Parent)) Then
                Dim Ob As ISERepeatableContainer = CType(SeLo.Parent, ISERepeatableContainer)
                Ob.RemoveItem(SeLo)
                SelectedLoop = Ob
            Else
                ObjectExport_List.Remove(Obj)
                SelectedLoop = Nothing
            End If
        ElseIf TypeOf Obj Is SE_Group Then
            Dim SeGro As SE_Group = Obj
            If IsNothing(SeGro.Parent) Then
                ObjectExport_List.Remove(SeGro)
            Else
                CType(SeGro.Parent, SE_Loop).RemoveItem(SeGro)
            End If
        End If

        GetLoopSelection()
        Object_List = GetLinkObjects(SelectedLoop)
    End Sub
    ''' <summary>
    ''' Object_List is rebuilt here before the selection flags, the reverse of the order used by the
    ''' editing methods.
    ''' </summary>
    Public Sub SetCurrentLoop(SeLoop As ISERepeatableContainer)
        SelectedLoop = SeLoop
        Object_List = GetLinkObjects(SelectedLoop)
        GetLoopSelection()
    End Sub
    ''' <summary>
    ''' Builds the loop-type flags for the current selection and stores what LinkGetter returns for
    ''' them in _LoopSelection. With nothing selected, only Custom is used. Otherwise the selected
    ''' loop's type is used, widened when the chain from GenarateFilter matches a pattern.
    ''' </summary>
    Public Sub GetLoopSelection()
        Dim IR As LoopType, LT As List(Of LoopType)
        If IsNothing(SelectedLoop) Then
            IR = LoopType.Custom
            LT = New List(Of LoopType)({LoopType.Custom})
        Else
            IR = SelectedLoop.LoopType
            LT = GenarateFilter(SelectedLoop)
            If Not IsNothing(LT.Count > 1) Then
                ' The branches are tested in order, and the first match wins. A chain ending in
                ' Day then Record adds Day to the selected type. A chain starting Day, User,
                ' Record gives all three flags.
                If LT.Count > 1 AndAlso (LT(LT.Count - 1) = LoopType.Record And LT(LT.Count - 2) = LoopType.Day) Then
                    IR = IR Or LoopType.Day
                ElseIf LT.Count > 2 AndAlso (LT(0) = LoopType.Day And LT(1) = LoopType.User And LT(2) = LoopType.Record) Then
                    IR = LoopType.Day Or LoopType.Record Or LoopType.User
                ElseIf LT.Count > 1 AndAlso (LT(LT.Count - 1) = LoopType.User And LT(LT.Count - 2) = LoopType.Day Or LT(LT.Count - 1) = LoopType.Day And LT(LT.Count - 2) = LoopType.User) Then
                    IR = LoopType.Day Or LoopType.User
                End If
            End If
        End If
        _LoopSelection = LinkGetter(IR)
    End Sub
    ''' <summary>
    ''' Loads a user tree for Selection over the given period. It builds each SmartExportUser in
    ''' parallel, one Task per user, with all tasks sharing DTree, GU and CE.
    ''' </summary>
    Private Function RetriveDataFromDBTasked(Selection As IUserDept, StartDate As Date, EndDate As Date) As List(Of SmartExportUser)
        Dim Users As New List(Of SmartExportUser)
        Using MV_CN As MySqlConnection = mysql.NewCN(True)
            Dim DTree = New DepartmentTree(MV_CN)
            ' FillTree works on the DeepClone result, not on the caller's Selection. A department
            ' fills downwards with the departments below it, a single user upwards to its
            ' department.
            Selection = ToolKit.DeepClone(Selection)
            DTree.FillTree(Selection, If(Selection.type = UserDeptType.Department, FillDirection.Downwards, FillDirection.Upwards))
            DTree.FillRules()
            ' The same DateStart and DateEnd are used for the records, the calendars and the
            ' absences.
            Dim DateStart = TS_CalcPeriod.GetCalcDateStart(StartDate)
            Dim DateEnd = TS_CalcPeriod.GetCalcDateEnd(EndDate)
            Dim GU = DTree.GetRecordsDividedByUser(Selection, DateStart, DateEnd, RecordDirections.Both, RecordExtraInformation.All)
            Dim USL As List(Of TS_User) = DTree.GetUsers(False)
            DTree.FillCalendars(DateStart, DateEnd)
            DTree.FillAbsences(DateStart, DateEnd)
            Dim PM = TS_ProjectsManager.GetManager(True).Clone()
            Dim CE = APP.CreateCalculationEngine(True, PM, False)
#Disable Warning BC42016 ' Conversione implicita da "Object" a "Task(Of SmartExportUser)()".
            Dim TaskList = New List(Of Task(Of SmartExportUser))()
            For Each U As telvetix.TS_User In USL
                TaskList.Add(Task.Run(Function()
                                          ' A user with no records gets an empty list, so the
                                          ' builder never sees a missing key.
                                          Return SmartExportUser.BuildSmartObjectFromUser(U, DTree, If(GU.ContainsKey(U.idUser), GU(U.idUser), New List(Of TS_Record)), DateStart, DateEnd, CE)
                                      End Function))
            Next
            ' Every task has finished before the Using block ends, so the connection outlives all
            ' the work. An exception in any task is thrown from WaitAll.
            Task.WaitAll(TaskList.ToArray)
#Enable Warning BC42016 ' Conversione implicita da "Object" a "Task(Of SmartExportUser)()".
            ' Results are added in TaskList order, which follows USL, so the order of users is
            ' stable.
            For Each Tsk In TaskList
                Users.Add(Tsk.Result)
            Next
        End Using
        Return Users
    End Function

#End Region

End Class
