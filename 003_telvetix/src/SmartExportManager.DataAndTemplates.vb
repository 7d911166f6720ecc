' Loads per-user data for a Smart Export run, turns template objects into text values, and saves,
' loads and imports export templates as JSON in ts_export_templates. RetriveDataFromDB builds one
' SmartExportUser per user with records, calendars, absences and calculated days. The Export*
' functions then read one field from such a user or a TS_Record and pass it through ApplyRules,
' adding to ExpCounter as they go. GetLinkObjects, FitsLevel and GenarateFilter choose which
' template objects apply to a container from its chain of loop types. On load, old type names are
' rewritten, then every $type is checked before the object is built.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports CModule
Imports Devart.Data.MySql
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports tsbasic = CModule.basicExpression
Imports mdlData = CModule.UserSchedules
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports tsoutlook
Imports System.Web
Imports ToolKit


Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Returns one SmartExportUser per user in the selection. It returns Nothing if STOP_ALL is set
    ''' before a user is started. It returns the users gathered so far if ThInterrupt or STOP_ALL is
    ''' set after a user is added. Callers must handle both results.
    ''' </summary>
    Private Function RetriveDataFromDB(Selection As IUserDept, StartDate As DateTime, EndDate As DateTime) As List(Of SmartExportUser)

        Dim ListDataPerUser As New List(Of SmartExportUser)


        Using cn = ToolKit.mysql.NewCN(True)

            Dim TreeDept = New DepartmentTree(cn)
            ' The tree is filled from a deep copy, so the caller's selection object stays as
            ' passed.
            Selection = ToolKit.DeepClone(Selection)
            ' A DeptAll selection is expanded down through sub-departments; any other selection
            ' type is filled upwards.
            TreeDept.FillTree(Selection, If(Selection.type = UserDeptType.DeptAll, FillDirection.Downwards, FillDirection.Upwards))
            ' Rules must be loaded into the tree here, before GetRules is called for each user
            ' below.
            TreeDept.FillRules()

            ' The calculation period may reach beyond the requested dates. Records are fetched for
            ' that wider range, while calendars and absences use StartDate..EndDate. Records come
            ' with their notes, which the Note fields write.
            Dim ReportDateStart As Date = TS_CalcPeriod.GetCalcDateStart(StartDate)
            Dim ReportDateEnd As Date = TS_CalcPeriod.GetCalcDateEnd(EndDate)

            Dim RecordsByUser As Dictionary(Of Integer, List(Of TS_Record)) = TreeDept.GetRecordsDividedByUser(Selection,
                                                                                                               ReportDateStart,
                                                                                                               ReportDateEnd,
                                                                                                               RecordDirections.Both,
                                                                                                               RecordExtraInformation.GetExtra)
            Dim User_list As List(Of TS_User) = TreeDept.GetUsers(False)

            TreeDept.FillCalendars(StartDate, EndDate)
            TreeDept.FillAbsences(StartDate, EndDate)

            ' One cloned project manager is shared by the workcode filter and the calculation
            ' engine, so both see the same workcodes.
            Dim wcManager As TS_ProjectsManager = TS_ProjectsManager.GetManager(True).Clone

            Dim ce As TS_CalculationEngine = APP.CreateCalculationEngine(True, wcManager, False)

            For Each user As TS_User In User_list
                ' This exit returns Nothing rather than the partial list returned after a user is
                ' added.
                If STOP_ALL Then Return Nothing

                Dim UD As New SmartExportUser
                UD.User = user
                UD.Calanders = TreeDept.GetCalendars(user, StartDate, EndDate)
                UD.Absences = TreeDept.GetAbsences(user, StartDate, EndDate)

                Dim rawRecords As List(Of TS_Record) = New List(Of TS_Record)
                Dim Records As List(Of TS_Record) = New List(Of TS_Record)

                ' A user with no fetched records keeps an empty list and is still calculated and
                ' added.
                If RecordsByUser.ContainsKey(user.idUser) Then
                    rawRecords.AddRange(RecordsByUser(user.idUser))
                End If

                ' Records are ordered by time, then by action for equal times, before workcode and
                ' setup records are filtered out.
                rawRecords = rawRecords.OrderBy(Function(x) x.logTime).ThenBy(Function(x) x.logAction).ToList
                TS_CalcPeriod.FilterWorkcodesAndSetupRecords(rawRecords, wcManager, False)


                If rawRecords.Count > 0 Then
                    ' The deep copy keeps rawRecords untouched. The calculation gets only work
                    ' start and end records, with WorkCode cleared. Workcode exports on these
                    ' records therefore yield only the rules applied to empty text.
                    Records = rawRecords.DeepClone.FindAll(Function(rec) rec.logAction = ts_directions.work_start OrElse rec.logAction = ts_directions.work_end)

                    For Each rec As TS_Record In Records
                        rec.WorkCode = Nothing
                    Next
                End If

                TreeDept.GetRules(user)
                Dim calcOpt As New TS_CalcOptions
                ' Personal rules reach the calculation only when the engine allows them; otherwise
                ' the options load with no rule.
                If ce.CanUsePersonalRules Then
                    calcOpt.LoadRule(TreeDept.GetRules(user))
                Else
                    calcOpt.LoadRule(Nothing)
                End If


                Dim CalcResult As TS_CalcPeriod = ce.GetReportData(user, UD.Calanders, Records, UD.Absences, StartDate, EndDate, calcOpt)
                ' Records are sorted again by time and action after GetReportData, so UD.Records
                ' keeps that order.
                Records = Records.OrderBy(Function(x) x.logTime).ThenBy(Function(x) x.logAction).ToList
                ce.Calc(CalcResult)

                UD.Records = Records
                UD.RawRecords = rawRecords


                ' Only records that carry corrections and are not marked removed are kept, for
                ' both the calculated and the raw list.
                UD.Records = UD.Records.Where(Function(x) x.hasCorrections AndAlso Not x.hasRemove).ToList
                UD.RawRecords = UD.RawRecords.Where(Function(x) x.hasCorrections AndAlso Not x.hasRemove).ToList
                ' Absences are narrowed to schedule-file entries whose schedule type is absence.
                UD.Absences = UD.Absences.Where(Function(c) (c.file_type = Storage.Schedule_file_type AndAlso c.schedule_type = ScheduleType.absence)).ToList

                ' CalculatedDays holds every day of the calculation period, which may extend past
                ' the requested range. CalculatedDaysInPeriod keeps only days from StartDate to
                ' EndDate, both ends included.
                UD.CalculatedDays = CalcResult.Days.Values.ToList
                UD.CalculatedDaysInPeriod = New List(Of TS_CalcPeriodDay)
                For Each day As TS_CalcPeriodDay In UD.CalculatedDays
                    If day.Day >= StartDate AndAlso day.Day <= EndDate Then
                        UD.CalculatedDaysInPeriod.Add(day)
                    End If
                Next


                ListDataPerUser.Add(UD)
                ' The current user is already in the list, so an interrupted run still returns
                ' every user finished so far.
                If ThInterrupt Or STOP_ALL Then
                    Return ListDataPerUser
                End If

            Next

        End Using
        Return ListDataPerUser


    End Function

    Private Function WriteWhereUsers(Users As List(Of TS_User)) As String
        Dim WhereClose As New StringBuilder()

        Dim first As Boolean = True
        Dim index As Integer = 0
        For Each u As TS_User In Users
            If first Then
                WhereClose.Append($" AND (idUser = {u.idUser}")
                first = False
                index += 1
            Else
                ' index is already 1 after the first user, so Users.Count - 1 marks the last
                ' element. With two users, the second closes the bracket.
                If index = Users.Count - 1 Then
                    WhereClose.Append($" OR idUser = {u.idUser})")
                Else
                    WhereClose.Append($" OR idUser = {u.idUser}")
                End If
                index += 1
            End If
        Next
        If Users.Count = 1 Then WhereClose.Append(")")
        Return WhereClose.ToString

    End Function


    ''' <summary>
    ''' Applies each valid rule in list order, feeding each rule the previous rule's output. With
    ''' SkipForSum set, the value's plain text is returned without any rule.
    ''' </summary>
    Public Shared Function ApplyRules(Dato As Object, Rules As IList(Of SE_Rule), Optional SkipForSum As Boolean = False) As String
        If Not SkipForSum Then

            Dim o As String = Dato.ToString
            For Each r As SE_Rule In Rules.Where(Function(x) x.Valid)
                o = r.ApplyRule(o)
            Next
            Return o
        Else
            Return Dato.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns the objects that can be linked inside Sel: Custom objects plus those fitting any
    ''' loop level from the root container down to Sel. With no container, only Custom objects are
    ''' returned. It also rebuilds _ObjectTabItems with one tab per level.
    ''' </summary>
    Private Function GetLinkObjects(Sel As ISERepeatableContainer) As List(Of SE_Object)
        Dim LinkObjects As New List(Of SE_Object)
        Dim LinkLevel As List(Of LoopType)
        If IsNothing(Sel) Then
            LinkLevel = New List(Of LoopType) From {LoopType.Custom}
            LinkObjects.AddRange(InternalObject_List.Where(Function(x) x.LoopType = LoopType.Custom))
        Else
            LinkLevel = New List(Of LoopType) From {LoopType.Custom}
            LinkLevel.AddRange(GenarateFilter(Sel))

            For Each lt In LinkLevel
                ' An object fits a level when its loop kinds include it (the loop counter fits
                ' every loop); Custom objects fit only the Custom level.
                LinkObjects.AddRange(InternalObject_List.Where(Function(x) FitsLevel(x, lt) AndAlso Not LinkObjects.Contains(x)))
            Next

        End If

        Dim ReturnControl As New TabControlDataContainer()


        For Each lt In LinkLevel
            Dim CurrentTab As New TabControlDataItem With {.TabName = mdlComune.LoopTypeToString(lt)}

            ' Tabs list every object fitting the level, not the de-duplicated LinkObjects, so one
            ' object can appear on several tabs.
            Dim AllObjectPerLevel = InternalObject_List.Where(Function(x) FitsLevel(x, lt))

            ' Custom objects keep their list order; the other levels are sorted by name.
            If lt <> LoopType.Custom Then
                AllObjectPerLevel = AllObjectPerLevel.OrderBy(Function(x) x.Name)
            End If


            For Each obj In AllObjectPerLevel
                ' Disabled objects are left out of the tabs but stay in the returned list.
                If obj.Enabled Then
                    Dim NewTab As New TabItem With {.Value = obj, .Name = obj.Name, .Type = TabItemType.SEObject}
                    CurrentTab.Itemlist.Add(NewTab)
                End If
            Next

            ReturnControl.TabControlDataList.Add(CurrentTab)
        Next

        _ObjectTabItems = ReturnControl

        Return LinkObjects

    End Function

    ''' <summary>
    ''' Non-Custom levels are matched as bit flags. An object whose LoopType combines several flags
    ''' fits each level that shares a bit with it.
    ''' </summary>
    Private Shared Function FitsLevel(Obj As SE_Object, Level As LoopType) As Boolean
        If Level = LoopType.Custom Then Return Obj.LoopType = LoopType.Custom
        Return (Obj.LoopType And Level) <> 0
    End Function

    ''' <summary>
    ''' Walks up through Parent recursively, so the result lists loop types from the root to Sel. A
    ''' container with a parent gives the parent's type first and then its own.
    ''' </summary>
    Public Shared Function GenarateFilter(Sel As ISERepeatableContainer) As List(Of LoopType)
        Dim LinkLevel As New List(Of LoopType)

        If Not IsNothing(Sel.Parent) Then
            LinkLevel = GenarateFilter(Sel.Parent)
        End If

        LinkLevel.Add(Sel.LoopType)
        Return LinkLevel
    End Function
#Region "Save / Load"

    ''' <summary>
    ''' An id_db of -1 marks a template not yet in the database. A row is inserted with the name
    ''' first, then the serialized template and name are written by id. Any exception is shown to
    ''' the user and logged, and False is returned.
    ''' </summary>
    Public Shared Function SaveTemplate(ByRef SEM As SmartExportManager) As Boolean
        Try
            If SEM.id_db = -1 Then
                Dim NewId As Integer = ToolKit.mysql.Execute_ReturnInsert("INSERT INTO ts_export_templates (tp_name) VALUES (@tp_name)", SEM.SchemaName)
                If CStr(NewId).IsNumeric Then
                    ' The new id is stored on SEM at once, so a later save updates this row
                    ' instead of inserting another.
                    SEM.id_db = NewId
                Else
                    Return False
                End If
            End If

            Dim jcode As String = SerializeTemplate(SEM)
            Return ToolKit.mysql.Execute("UPDATE ts_export_templates SET tp_object = @tp_object, tp_name = @tp_name WHERE tp_id = @tp_id", jcode, SEM.SchemaName, SEM.id_db)
        Catch ex As Exception
            MessageBox.Show(SEM.MainForm, $"[{ex.InnerException}]  {ex.Message}", "Oops!")
            WriteLog($"{ex.Message} In SmartExport.Save()", False)
            Return False
        End Try


    End Function

    Public Shared Function CopyTemplate(ByRef SEM As SmartExportManager) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Deletes the template row and its schedules on one connection, then sets id_db to 0.
    ''' </summary>
    Public Shared Sub DeleteTemplate(ByRef SEM As SmartExportManager)


        Try
            Using cn = ToolKit.mysql.NewCN(False)
                ToolKit.mysql.Execute("Delete FROM ts_export_templates WHERE tp_id = @tp_id", cn, SEM.id_db)
                ToolKit.mysql.Execute("DELETE FROM ts_export_schedules WHERE exs_templatE_id = @id", cn, SEM.id_db)
                SEM.id_db = 0
            End Using
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' TypeNameHandling.Auto writes a $type entry wherever the runtime type differs from the
    ''' declared type. DeSerializeTemplate needs these entries to rebuild derived objects, and
    ''' CheckTemplateTypes checks them. Reference loops are skipped and null members are omitted.
    ''' </summary>
    Public Shared Function SerializeTemplate(ByRef SEM As SmartExportManager) As String

        Dim jcode As String = ""
        Dim serialsetting As New JsonSerializerSettings With {
                                                            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
                                                            .TypeNameHandling = TypeNameHandling.Auto,
                                                            .NullValueHandling = NullValueHandling.Ignore,
                                                            .TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple
                                                                                                }
        Try
            jcode = JsonConvert.SerializeObject(SEM, Formatting.None, serialsetting)
        Catch ex As Exception
            Throw ex
        End Try
        Return jcode


    End Function

    Public Shared Function DeSerializeTemplate(ByRef JsonString As String) As SmartExportManager
        ' MissingMemberHandling.Ignore lets JSON members with no matching property load without
        ' error. The type name settings match those used by SerializeTemplate.
        Dim serialsetting As New JsonSerializerSettings With {
                                                            .TypeNameHandling = TypeNameHandling.Auto,
                                                            .NullValueHandling = NullValueHandling.Ignore,
                                                            .MissingMemberHandling = MissingMemberHandling.Ignore,
                                                            .ObjectCreationHandling = ObjectCreationHandling.Auto,
                                                            .TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Simple
                                                                                                }




        ' Templates naming the lanneVex_TimeStudio namespace have their type names, assembly name
        ' (to this library's, where the template types live) and the DelagateInteger property
        ' rewritten. This must run before CheckTemplateTypes, because the old names don't resolve
        ' and would be rejected.
        If JsonString.IndexOf("lanneVex_TimeStudio.") > -1 Then
            ' JsonString is ByRef, so the caller's string also receives these rewrites.
            JsonString = JsonString.Replace("""lanneVex_TimeStudio.", """telvetix.")
            JsonString = JsonString.Replace(", TimeStudio""", ", " & GetType(SmartExportManager).Assembly.GetName().Name & """")
            JsonString = JsonString.Replace(",""DelagateInteger""", ",""DelegateId""")
        End If

        ' Every $type is checked before Json.NET builds the object, because TypeNameHandling.Auto
        ' would otherwise create whatever type the JSON names.
        CheckTemplateTypes(JsonString)

        Return ToolKit.common.FromJson(Of telvetix.SmartExportManager)(JsonString, serialsetting)

    End Function

    ''' <summary>
    ''' Finds every $type property at any depth and throws JsonSerializationException on the first
    ''' that fails IsTemplateType. Assembly names are matched only against assemblies already loaded
    ''' in the AppDomain. A type that cannot be resolved becomes Nothing and is rejected.
    ''' JObject.Parse requires the JSON root to be an object.
    ''' </summary>
    Private Shared Sub CheckTemplateTypes(JsonString As String)
        For Each tp In JObject.Parse(JsonString).Descendants().OfType(Of JProperty)().Where(Function(p) p.Name = "$type").ToList()
            Dim typeName As String = tp.Value.ToString()
            Dim t As Type = Type.GetType(typeName,
                                         Function(an) AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(asm) asm.GetName().Name = an.Name),
                                         Function(asm, n, ic) If(asm Is Nothing, Type.GetType(n, False, ic), asm.GetType(n, False, ic)),
                                         False)
            If Not IsTemplateType(t) Then Throw New JsonSerializationException($"Type '{typeName}' is not allowed in an export template.")
        Next
    End Sub

    ''' <summary>
    ''' Allowed are primitives, enums, String, Decimal, DateTime and TimeSpan; arrays of allowed
    ''' types; and types declared in this assembly. Generics are allowed if their definition lives
    ''' in the core library or this assembly and every argument is allowed. List(Of String) passes,
    ''' since List is defined with Object and String is allowed.
    ''' </summary>
    Private Shared Function IsTemplateType(t As Type) As Boolean
        If t Is Nothing Then Return False
        If t.IsArray Then Return IsTemplateType(t.GetElementType())
        If t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime) OrElse t Is GetType(TimeSpan) Then Return True
        If t.IsGenericType Then
            Dim defAsm = t.GetGenericTypeDefinition().Assembly
            Return (defAsm Is GetType(Object).Assembly OrElse defAsm Is GetType(SmartExportManager).Assembly) AndAlso
                   t.GetGenericArguments().All(Function(a) IsTemplateType(a))
        End If
        Return t.Assembly Is GetType(SmartExportManager).Assembly
    End Function

    ''' <summary>
    ''' The imported template gets id_db -1 so saving inserts a new row. Its name is first made
    ''' unique against existing templates.
    ''' </summary>
    Public Shared Sub ImportFromFile(ByRef FileTemplate As String)
        Try
            Dim jcode As String = File.ReadAllText(FileTemplate)
            Dim imported As SmartExportManager = DeSerializeTemplate(jcode)
            imported.id_db = -1
            Rec_IncrementcopiedTemplateName(imported)
            imported.Save()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as ImportFromFile, but reads the template from JSON text.
    ''' </summary>
    Public Shared Sub ImportFromString(ByRef Schema As String)
        Try
            Dim imported As SmartExportManager = DeSerializeTemplate(Schema)
            imported.id_db = -1
            Rec_IncrementcopiedTemplateName(imported)
            imported.Save()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Adds a suffix until the name is unused, keeping the base name from the first call. If
    ''' "Payroll" and "Payroll (2)" exist, the first call tries "Payroll (2)", the recursion tries
    ''' "Payroll (3)", finds no row and stops. Suffixes start at (2) because Increment begins at 1.
    ''' </summary>
    Public Shared Sub Rec_IncrementcopiedTemplateName(ByRef ImportedSchema As SmartExportManager, Optional ByRef SchemaName As String = "", Optional ByRef Increment As Integer = 1)
        If SchemaName = "" Then SchemaName = ImportedSchema.SchemaName

        If ToolKit.mysql.Scalar(Of Integer)("Select Count(*) FROM ts_export_templates WHERE tp_name = @TemplateName", ImportedSchema.SchemaName) > 0 Then
            Increment += 1
            ImportedSchema.SchemaName = SchemaName & $" ({Increment})"
            Rec_IncrementcopiedTemplateName(ImportedSchema, SchemaName, Increment)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Each Export* function adds one unit plus one per rule to ExpCounter. A plain Object, whose
    ''' ToString equals New Object().ToString, stands for an empty slot. For it, the rules run on
    ''' empty text. Otherwise o is cast to the expected type and the field is read.
    ''' </summary>
    Private Function ExportUserId(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.idUser, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's Card value through the object's rules.
    ''' </summary>
    Private Function ExportUserCard(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.Card, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's Nome value through the object's rules.
    ''' </summary>
    Private Function ExportUserName(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.Nome, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's Cognome value through the object's rules.
    ''' </summary>
    Private Function ExportUserSurname(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.Cognome, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's CF value through the object's rules.
    ''' </summary>
    Private Function ExportUserFiscalCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.CF, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's specialty through the object's rules.
    ''' </summary>
    Private Function ExportUserSpecialty(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.specialty, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's code through the object's rules.
    ''' </summary>
    Private Function ExportUserCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.code, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's company_code through the object's rules.
    ''' </summary>
    Private Function ExportUserCompanyCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.company_code, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Exports the user's tax_code through the object's rules.
    ''' </summary>
    Private Function ExportUserTaxCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(o, SmartExportUser).User.tax_code, v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportUserDepartment(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The department name is looked up on the SmartExportUser from the user's idDept.
            Return ApplyRules(CType(o, SmartExportUser).GetDepartmentName(CType(o, SmartExportUser).User.idDept), v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportRecordDevice(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' Unlike the user fields above, o must be a TS_Record here and in the functions below.
            Return ApplyRules(CType(o, TS_Record).deviceNum, v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportCorrectionAction(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The correction's action is exported as its integer value, not its name.
            Return ApplyRules(ToolKit.extensions.ToInt(CType(o, TS_Record).Corrections.logAction), v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportCorrectionTime(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The correction time is written with the default DateTime.ToString format of the
            ' current culture.
            Return ApplyRules(CType(o, TS_Record).Corrections.logTime.ToString(), v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportWorkCodeDesc(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' A record without a workcode exports as empty text. Records placed in UD.Records have
            ' their WorkCode cleared during loading.
            Dim workCode As IWorkCode = CType(o, TS_Record).WorkCode
            Return ApplyRules(If(workCode Is Nothing, "", workCode.Desc), v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportWorkCodeNumber(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' As with the description, a missing workcode gives empty text before the rules run.
            Dim workCode As IWorkCode = CType(o, TS_Record).WorkCode
            Return ApplyRules(If(workCode Is Nothing, "", workCode.Number), v.Rules, SkipSum)
        End If
    End Function

    Private Function ExportRecordNote(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' ExtraInfo comes from the extra information requested when records are fetched; a
            ' record without it exports an empty note.
            Dim extraInfo As TS_Record_extra = CType(o, TS_Record).ExtraInfo
            Return ApplyRules(If(extraInfo Is Nothing, "", extraInfo.LogNote), v.Rules, SkipSum)
        End If
    End Function

End Class
