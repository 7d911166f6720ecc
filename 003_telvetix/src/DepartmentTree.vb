' Builds an in-memory tree of TS_Department nodes from the Ts_Depts table (IdDept, DeptName,
' IdUpDept), then loads department and user data onto those nodes. The FillTree overloads read the
' whole table in one query and link nodes upward to department 1, downward through children, or
' both, put the result in TopNodes, and recompute visibility from HighestVisibileDepartment. The
' Fill methods for absences, calendars and rules query through the shared SqlConn and store
' results on the nodes. The matching Get methods only read what was stored, climbing Parent links
' to merge inherited department data, so a fill must come before the get on the same tree. Records
' are instead read directly from the database for a selection that is first checked against the
' tree.
Imports Devart.Data.MySql
Imports CModule
Imports CModule.CloudStructure
Imports Newtonsoft.Json
Imports ToolKit

Public Class DepartmentTree
    'Di default prende tutte le proprietà e anche i subNode
    Inherits DataTree(Of TS_Department)
    Dim instance_name As String
    ''' <summary>
    ''' The one connection handed to every query, user loader and TS_Rule built here. A tree made
    ''' with SkipConnection True has no connection, and this public field is the only way to give it
    ''' one before any fill.
    ''' </summary>
    Public SqlConn As MySqlConnection
    ''' <summary>
    ''' The same task field is passed to each AsyncFunc call that wraps a database read.
    ''' </summary>
    Dim SqlTask As Tasks.Task
    ''' <summary>
    ''' Dictionary of Departments
    ''' </summary>
    ''' <remarks>Use functions to read departments to avoid concurrency</remarks>
    Dim DepartmentDictionary As Dictionary(Of Integer, [TS_Department])
    ''' <summary>
    ''' The default of 1 makes SetDeptVisbile flag every node visible; any other value limits
    ''' visibility to that department's subtree.
    ''' </summary>
    Dim _HighestVisibileDepartment As Integer = 1

    ''' <summary>
    ''' Rappresenta l'ultimo dipartimento che verrà visualizzato durante l'utilizzo del softaware
    ''' </summary>
    Public Property HighestVisibileDepartment As Integer
        Get
            Return _HighestVisibileDepartment
        End Get
        Set(ByVal value As Integer)
            _HighestVisibileDepartment = value
            ' Flags on an already filled tree follow the new value at once; FillTree also
            ' recomputes them after each fill.
            SetDeptVisbile()
        End Set
    End Property

    Private UsingExternalConnection As Boolean = False
    ''' <summary>
    ''' Create instance using external sql_connection
    ''' </summary>
    ''' <param name="SqlConn_"></param>
    Public Sub New(ByRef SqlConn_ As MySqlConnection)
        instance_name = RandomString(8, False)
        UsingExternalConnection = True
        SqlConn = SqlConn_
        ' A caller's connection that is not Open is opened here and stays open for this tree's
        ' queries.
        If SqlConn.State <> ConnectionState.Open Then
            SqlConn.Open()
        End If
    End Sub

    Public Sub New(Optional ByVal SkipConnection As Boolean = False)
        instance_name = RandomString(8, False)
        ' With SkipConnection True no connection is created and SqlConn stays Nothing.
        If Not SkipConnection Then
            SqlConn = mysql.NewCN(False)
            SqlConn.Open()
        Else
            SqlConn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Turns one origin node into a top node. Upwards adds the chain of ancestors ending at the
    ''' origin. Downwards makes the origin itself the top node, with its whole subtree. Both adds
    ''' the ancestor chain with the subtree hanging below the origin. No user loading happens for
    ''' Upwards, so the origin keeps only the users it already carries. A Direction outside these
    ''' three adds nothing.
    ''' </summary>
    Private Sub FillTreeDepartments(DbDepartments As DataTable, OriginDepartment As TS_Department, Direction As FillDirection, UserOptions As DTreeUserOptions)
        If Direction = FillDirection.Upwards Then
            Dim n As TS_Department = FillDepartmentsUp(OriginDepartment, DbDepartments)
            TopNodes.Add(n)
        ElseIf Direction = FillDirection.Downwards Then
            FillDepartmentsDown(OriginDepartment, DbDepartments, UserOptions)
            ' Users are loaded on the origin after the descent, because FillDepartmentsDown loads
            ' users only for the children it creates.
            If UserOptions.FillUsers Then OriginDepartment.GetUsers(SqlConn, UserOptions)
            TopNodes.Add(OriginDepartment)

        ElseIf Direction = FillDirection.Both Then
            Dim n As TS_Department = FillDepartmentsUp(OriginDepartment, DbDepartments)
            ' In Both mode the origin and its descendants can receive users, but the ancestors
            ' built by FillDepartmentsUp never do.
            If UserOptions.FillUsers Then OriginDepartment.GetUsers(SqlConn, UserOptions)
            FillDepartmentsDown(OriginDepartment, DbDepartments, UserOptions)
            TopNodes.Add(n)
        End If
    End Sub
    ''' <summary>
    ''' Climbs from MasterNode to department 1, which is treated as the root, and returns the
    ''' topmost node. Each ancestor is a new node holding only the child on the path, so siblings
    ''' are absent. Example: origin 7 with parent 4, whose parent is 1. Node 4 is created around 7,
    ''' the loop then creates node 1 around 4 and stops, and node 1 is returned. If 7's parent were
    ''' 1, the loop would not run at all.
    ''' </summary>
    Private Function FillDepartmentsUp(ByVal MasterNode As TS_Department, DbDepartments As DataTable)
        If MasterNode.IdDept = 1 Then Return MasterNode
        ' Single throws unless exactly one row has the parent's id, so a missing or duplicated
        ' parent row aborts the fill.
        Dim MasterRow As DataRow = DbDepartments.Select("idDept = " & MasterNode.parent_id.ToString).Single
        Dim Parent As New TS_Department(MasterRow("idDept").ToString, MasterRow("DeptName").ToString, MasterRow("idUpDept").ToString)
        Parent.SubNodes.Add(MasterNode)
        MasterNode.Parent = Parent
        Dim LastDepartment As TS_Department = Parent

        ' Parent and LastDepartment are the same node once the loop has started. The loop stops
        ' when the newest ancestor has an id of 1 or less.
        While Parent.IdDept > 1
            Dim LoopRow As DataRow = DbDepartments.Select("idDept = " & LastDepartment.parent_id.ToString).Single
            Parent = New TS_Department(LoopRow("idDept").ToString, LoopRow("DeptName").ToString, LoopRow("idUpDept").ToString)
            Parent.SubNodes.Add(LastDepartment)
            LastDepartment.Parent = Parent
            LastDepartment = Parent
        End While
        Return LastDepartment


    End Function
    ''' <summary>
    ''' Depth-first build. Every row whose idUpDept equals the origin's id becomes a child that is
    ''' linked to its Parent, optionally loaded with users, and given its own subtree before it is
    ''' appended. SubNodes therefore follow the order in which Select returns the rows.
    ''' </summary>
    Private Sub FillDepartmentsDown(ByVal OriginDepartment As TS_Department, DbDepts As DataTable, ByVal UserOptions As DTreeUserOptions)
        For Each Row As DataRow In DbDepts.Select("idUpDept = " & OriginDepartment.IdDept.ToString)
            Dim NewDepartment As New TS_Department(Row("idDept").ToString, Row("DeptName").ToString, Row("idUpDept").ToString)
            NewDepartment.Parent = OriginDepartment
            If UserOptions.FillUsers Then
                NewDepartment.GetUsers(SqlConn, UserOptions)
            End If
            ' The recursion ends at a department that no row names as its parent.
            FillDepartmentsDown(NewDepartment, DbDepts, UserOptions)
            OriginDepartment.SubNodes.Add(NewDepartment)
        Next
    End Sub


    Public Overloads Sub FillTree(ByVal ISel As IUserDept, ByVal Direction As FillDirection)
        FillTree(ISel, Direction, New DTreeUserOptions(True))
    End Sub

    Public Overloads Sub FillTree(ByVal ISel As IUserDept, ByVal Direction As FillDirection, UserOptions As DTreeUserOptions)
        ' Each call through this overload replaces the previous tree instead of adding to it.
        TopNodes.Clear()

        ' A minimal selection carries only an id and a type, so the tree is rebuilt from the
        ' database by id. GoTo skips the typed branches and goes straight to the visibility
        ' recompute.
        If ISel.IsMinimal Then
            Helper_FillTree(ISel.id, ISel.type, Direction, UserOptions)
            GoTo SetVisible
        End If

        ' A full user object is always filled upward from its own department, so Direction and
        ' UserOptions are ignored in this case.
        If TypeOf (ISel) Is TS_User Then
            Helper_FillTree(ISel)
        ElseIf TypeOf (ISel) Is TS_Department Then
            ' The caller's own department object becomes the origin and is changed in place. It is
            ' linked to new parents and children, and any SubNodes it already had are kept and
            ' added to.
            Helper_FillTree(ISel, Direction, UserOptions)
        Else
            'treat as minimal
            Helper_FillTree(ISel.id, ISel.type, Direction, UserOptions)
        End If

SetVisible:
        SetDeptVisbile()
    End Sub

    ''' <summary>
    ''' Unlike the IUserDept overload, this one neither clears TopNodes nor recomputes visibility.
    ''' Repeated calls therefore add top nodes, and only the flag set on a user's department is
    ''' updated.
    ''' </summary>
    Public Overloads Sub FillTree(id As Integer, type As UserDeptType, Direction As FillDirection, UserOptions As DTreeUserOptions)
        Helper_FillTree(id, type, Direction, UserOptions)
    End Sub

    Public Overloads Sub FillTree(ByVal FillUsers As Boolean)
        FillTree(New DTreeUserOptions(FillUsers))
    End Sub

    Public Overrides Sub FillTree()
        FillTree(New DTreeUserOptions(True))
    End Sub

    ''' <summary>
    ''' Fills from department 1 downwards, in place of the previous top nodes.
    ''' </summary>
    Public Overrides Sub FillTree(UserOptions As DTreeUserOptions)
        'Default behaviour
        'Fills Tree DOWNARDS from first top departmento
        TopNodes.Clear()

        ' Department 1 is the origin, so a downward fill from it covers every department below the
        ' root.
        Helper_FillTree(1, UserDeptType.Department, FillDirection.Downwards, UserOptions)
        'Controllo
        SetDeptVisbile()
    End Sub

    Private Sub Helper_FillTree(ByVal idDeptUser As Integer, ByVal idType As UserDeptType, ByVal Direction As FillDirection, UserOptions As DTreeUserOptions)

        ' The full department table is read on every fill, and all parent and child lookups then
        ' run against this DataTable rather than the database.
        Dim DepartmentTable As DataTable = AsyncFunc(SqlTask, Function() As DataTable
                                                                  Return mysql.FillDT(SqlConn, "Select IdDept,DeptName,IdUpDept From Ts_Depts")
                                                              End Function)

        If idType = UserDeptType.Department Then
            'Department Ok
            Dim DeptDr As DataRow = DepartmentTable.Select("IdDept = " & idDeptUser).First
            If Not IsNothing(DeptDr) Then
                ' A new node is built from the row, so nodes from earlier fills are never reused.
                Dim Dept As New TS_Department(DeptDr("idDept").ToString, DeptDr("DeptName").ToString, DeptDr("idUpDept").ToString)
                FillTreeDepartments(DepartmentTable, Dept, Direction, UserOptions)
            End If
        ElseIf idType = UserDeptType.UserAccount Then
            'User Ok
            If Direction = FillDirection.Downwards Then Throw New Exception("Users cant be filled ""down"" use up")
            ' A user can be filled Upwards or Both but not Downwards. The user is loaded by id
            ' through the tree's connection and placed in the department named by its idDept.
            Dim Utente As New TS_User(idDeptUser, True, SqlConn)
            Dim UtenteDeptDr As DataRow = DepartmentTable.Select("IdDept = " & Utente.idDept).First
            If Not IsNothing(UtenteDeptDr) Then
                Dim Dept As New TS_Department(UtenteDeptDr("idDept").ToString, UtenteDeptDr("DeptName").ToString, UtenteDeptDr("idUpDept").ToString)
                ' This flag is true only when this department is exactly
                ' HighestVisibileDepartment. The FillTree(ISel) path later overwrites it through
                ' SetDeptVisbile.
                Dept.IsVisibile = (HighestVisibileDepartment = Dept.IdDept)
                Dept.Users.Add(Utente)
                ' FillUsers is forced off, so the department holds only this user. In Both mode
                ' its descendants get no users.
                FillTreeDepartments(DepartmentTable, Dept, Direction, New DTreeUserOptions(False))
            End If

        Else
            Throw New Exception("No type UserDeptType set, please pass ID of user or deparment and the TYPE")
        End If
    End Sub
    ''' <summary>
    ''' Attaches the caller's own TS_User instance to a fresh node for its idDept and fills upward
    ''' only, without loading other users.
    ''' </summary>
    Private Sub Helper_FillTree(ByVal SingleUser As TS_User)

        Dim DepartmentTable As DataTable = AsyncFunc(SqlTask, Function() As DataTable
                                                                  Return mysql.FillDT(SqlConn, "Select IdDept,DeptName,IdUpDept From Ts_Depts")
                                                              End Function)

        'User Ok
        'Cerco il suo dipartimento
        Dim UtenteDeptDr As DataRow = DepartmentTable.Select("IdDept = " & SingleUser.idDept).FirstOrDefault
        Dim UtenteDept As New TS_Department(UtenteDeptDr("IdDept").ToString, UtenteDeptDr("DeptName").ToString, UtenteDeptDr("IdUpDept").ToString)
        UtenteDept.Users.Add(SingleUser)
        FillTreeDepartments(DepartmentTable, UtenteDept, FillDirection.Upwards, New DTreeUserOptions(False))
    End Sub
    ''' <summary>
    ''' Keeps the caller's department object as the origin, so that object ends up inside the tree.
    ''' </summary>
    Private Sub Helper_FillTree(ByVal OriginDepartment As TS_Department, Direction As FillDirection, UserOptions As DTreeUserOptions)
        Dim DepartmentTable As DataTable = AsyncFunc(SqlTask, Function() As DataTable
                                                                  Return mysql.FillDT(SqlConn, "Select IdDept,DeptName,IdUpDept From Ts_Depts")
                                                              End Function)
        FillTreeDepartments(DepartmentTable, OriginDepartment, Direction, UserOptions)
    End Sub
    ''' <summary>
    ''' First sets every node to visible when the limit is 1 and to hidden otherwise. For any other
    ''' limit, the matching department and everything below it are then made visible. Example: tree
    ''' 1→4→7 and 1→5 with limit 4 leaves 1 and 5 hidden and makes 4 and 7 visible. An id that is
    ''' not in the tree leaves every node hidden.
    ''' </summary>
    Private Sub SetDeptVisbile()

        For Each De As TS_Department In Me.ListAllNodes
            De.IsVisibile = Me.HighestVisibileDepartment = 1

        Next


        'Department Ok
        If Me.HighestVisibileDepartment = 1 Then Exit Sub
        ' Find looks the department up by id, so the limit has an effect only if that id is inside
        ' the filled tree.
        Dim DeptMinimal As TS_Department = Find(Function(d) d.IdDept = Me.HighestVisibileDepartment)
        If Not DeptMinimal Is Nothing Then
            DeptMinimal.IsVisibile = True
            DeptMinimal.RecurseDown(Sub(d As TS_Department)
                                        d.IsVisibile = True
                                    End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Loads absences for the whole date range onto every department node and every user it holds.
    ''' </summary>
    Public Overloads Sub FillAbsences(ByVal Date1 As Date, ByVal Date2 As Date)
        'Ho riempito già dipattimenti e utenti

        ForEach(Sub(Dept As TS_Department)
                    Dept.FillAbsences(SqlConn, Date1, Date2)

                    For Each us In Dept.Users

                        us.FillAbsences(SqlConn, Date1, Date2)
                    Next
                End Sub)
    End Sub
    ''' <summary>
    ''' Finds the selection in the tree and throws if it is absent. A minimal selection is matched
    ''' by id, and a full object must be the very instance held by the tree. Only the branch of the
    ''' tree relevant to the selection is loaded.
    ''' </summary>
    Public Overloads Sub FillAbsences(ByVal Selection As IUserDept, ByVal Date1 As Date, ByVal Date2 As Date)

        If Selection.type = UserDeptType.Department Then
            'check department is in tree 

            Dim Dept As TS_Department
            If Selection.IsMinimal Then
                Dept = Find(Function(d) d.IdDept = Selection.id)
                If Dept Is Nothing Then Throw New Exception("DepartmentID Was not found")
            Else
                'Extract idDept
                Dept = Selection
                If Find(Function(d) d Is Dept) Is Nothing Then
                    Throw New Exception("Department was not part of tree")
                End If
            End If
            Dept.FillAbsences(SqlConn, Date1, Date2)
            ' The departments below the selection and the users of all of them are filled too:
            ' GetAbsences reads them for every user of the selection.
            Dept.RecurseDown(Sub(d As TS_Department)
                                 ' Each descendant's Absences is replaced, not added to, by a
                                 ' one-item list built directly for its IdDept.
                                 If d IsNot Dept Then d.Absences = New List(Of UserSchedulesEx) From {New UserSchedulesEx(SqlConn, d.IdDept, Date1, Date2, False)}
                                 For Each u In d.Users : u.FillAbsences(SqlConn, Date1, Date2) : Next
                             End Sub)
        Else
            Dim u As TS_User = Nothing
            Dim Dept As TS_Department = Nothing

            ' The closure records the matching user in u while Find returns that user's
            ' department, so both come from the tree's own instances.
            If Selection.IsMinimal Then
                'Searching 
                Dept = Find(Function(d)
                                For Each c As TS_User In d.Users
                                    If c.idUser_db = Selection.id Then
                                        u = c
                                        Return True
                                    End If
                                Next
                                Return False
                            End Function)
                If Dept Is Nothing Then Throw New Exception("UserID is not inside tree")
            Else
                u = Selection
                Dept = Find(Function(d) d.Users.Find(Function(x) x Is u) IsNot Nothing)
                If Dept Is Nothing Then Throw New Exception("User is not inside tree")
            End If

            ' In the user branch only the user and its own department are loaded, not the
            ' departments above it.
            u.FillAbsences(SqlConn, Date1, Date2)
            Dept.FillAbsences(SqlConn, Date1, Date2)

        End If

    End Sub

    ''' <summary>
    ''' Get Absences of user Department 
    ''' </summary>
    ''' <param name="Dept"></param>
    ''' <param name="Date1"></param>
    ''' <param name="Date2"></param>
    ''' <returns></returns>
    Public Overloads Function GetAbsences(ByVal Dept As TS_Department, ByVal Date1 As Date, ByVal Date2 As Date) As List(Of UserSchedulesEx)
        Dim AbsTotal As New List(Of UserSchedulesEx)

        AbsTotal.AddRange(Dept.Absences)
        Dim uDept = Dept.Parent

        If uDept Is Nothing Then Return AbsTotal

        While Not uDept Is Nothing

            AbsTotal.AddRange(uDept.Absences)
            uDept = uDept.Parent

        End While
        Return AbsTotal

    End Function

    ''' <summary>
    ''' Get absences of user from his department
    ''' </summary>
    ''' <param name="Utente"></param>
    ''' <param name="Date1"></param>
    ''' <param name="Date2"></param>
    ''' <returns></returns>
    Public Overloads Function GetAbsences(ByVal Utente As TS_User, ByVal Date1 As Date, ByVal Date2 As Date) As List(Of UserSchedulesEx)
        Dim AbsTotal As New List(Of UserSchedulesEx)
        Dim uDept As TS_Department = Nothing


        Find(Function(TNode As TS_Department)
                 For Each User In TNode.Users
                     If User.idUser_db = Utente.idUser_db Then
                         uDept = TNode
                         AbsTotal.AddRange(User.Absences)
                         Return True
                     End If
                 Next
                 Return False
             End Function)


        ' The rule flag is read from the passed Utente, not from the tree's copy. When it is set,
        ' the absences of the user's department and of all its ancestors are added after the
        ' user's own.
        If Not uDept Is Nothing AndAlso Utente.Rules.use_dept_abs Then
            uDept.RecurseUp(Sub(d As TS_Department)
                                AbsTotal.AddRange(d.Absences)
                            End Sub)
        End If

        Return AbsTotal


    End Function

    ''' <summary>
    ''' Flattens all stored absences, with each department's entries placed before those of its
    ''' users.
    ''' </summary>
    Public Overloads Function GetAbsences(ByVal Date1 As Date, ByVal Date2 As Date) As List(Of UserSchedulesEx)
        Dim abs As New List(Of UserSchedulesEx)
        ForEach(Sub(Dept As TS_Department)
                    abs.AddRange(Dept.Absences)

                    For Each us In Dept.Users
                        abs.AddRange(us.Absences)
                    Next
                End Sub)

        Return abs
    End Function

    ''' <summary>
    ''' Reads only TopNodes(0), so any further top nodes are ignored, and an empty tree makes the
    ''' index throw. Disabled users are kept only when GetInactive is true.
    ''' </summary>
    Public Function GetUsers(Optional ByVal GetInactive As Boolean = False) As List(Of [TS_User])
        Dim tmpList As New List(Of TS_User)
        TopNodes(0).RecurseDown(Sub(x As TS_Department)
                                    tmpList.AddRange(x.Users.Where(Function(u) u.enabled Or GetInactive))
                                End Sub)
        ' Users are sorted by GetFullName, and idUser breaks ties. Lists of zero or one user are
        ' returned as built.
        If tmpList.Count > 1 Then
            Return tmpList.OrderBy(Function(x) x.GetFullName).ThenBy(Function(x) x.idUser).ToList
        Else
            Return tmpList
        End If

    End Function

    ''' <summary>
    ''' For a department, returns the users of that department and of every department below it. For
    ''' a user, returns that one user, provided it is the instance held by its idDept department.
    ''' </summary>
    Public Function GetUsers(ByVal Selection As IUserDept, Optional ByVal GetInactive As Boolean = False) As List(Of TS_User)
        Dim tmpList As New List(Of TS_User)
        'If selection is department
        If Selection.type = UserDeptType.Department Then
            Dim Dept As TS_Department

            If Selection.IsMinimal Then
                Dept = Find(Function(d) d.IdDept = Selection.id)
            Else
                Dept = Selection
                If Find(Function(d) d Is Dept) Is Nothing Then Throw New Exception("Department is not part of Department Tree")
            End If

            Dept.RecurseDown(Sub(x As TS_Department)
                                 tmpList.AddRange(x.Users.Where(Function(u) u.enabled Or GetInactive))
                             End Sub)
        Else
            ' The user branch ignores GetInactive, so a disabled user is returned as well.
            Dim User As TS_User = Selection
            Dim Dept As TS_Department = Find(Function(d) d.IdDept = User.idDept)
            If Dept Is Nothing Then Throw New Exception("User's Department is not part of tree")
            If Dept.Users.Find(Function(u) u Is User) Is Nothing Then Throw New Exception("User is not part of Tree")
            tmpList.Add(User)
        End If
        If tmpList.Count > 1 Then
            Return tmpList.OrderBy(Function(x) x.GetFullName).ThenBy(Function(x) x.idUser).ToList
        Else
            Return tmpList
        End If

    End Function


    ''' <summary>
    ''' Loads calendars for every department and user under each top node. Each user calendar's
    ''' Order becomes the holding department's IdDept plus 1, so a user in department 4 gets Order
    ''' 5. The selection overload does not set Order.
    ''' </summary>
    Public Overloads Sub FillCalendars(ByVal DateStart As Date, ByVal DateEnd As Date)
        For Each d In TopNodes
            d.RecurseDown(Sub(dd As TS_Department)
                              dd.FillCalendars(SqlConn, DateStart, DateEnd)
                              For Each u As TS_User In dd.Users
                                  u.FillCalendars(SqlConn, DateStart, DateEnd)

                                  For Each cal In u.Calendars
                                      cal.Order = dd.IdDept + 1
                                  Next
                              Next
                          End Sub)
        Next

    End Sub
    Public Overloads Sub FillCalendars(ByVal Selection As IUserDept, ByVal DateStart As Date, ByVal DateEnd As Date)
        If Selection.type = UserDeptType.Department Then
            Dim Dept As TS_Department
            If Selection.IsMinimal Then
                Dept = Find(Function(d) d.IdDept = Selection.id)
                If Dept Is Nothing Then Throw New Exception("DepartmentID Was not found")
            Else
                'Extract idDept
                Dept = Selection
                If Find(Function(d) d Is Dept) Is Nothing Then
                    Throw New Exception("Department was not part of tree")
                End If
            End If
            ' Calendars are filled from the selected department up to the root, which is the chain
            ' that GetCalendars(Department) reads back.
            Dept.RecurseUp(Sub(d As TS_Department)
                               d.FillCalendars(SqlConn, DateStart, DateEnd)
                           End Sub)
            ' So are the departments below the selection and the users of all of them, whose
            ' calendars GetCalendars reads.
            Dept.RecurseDown(Sub(d As TS_Department)
                                 If d IsNot Dept Then d.FillCalendars(SqlConn, DateStart, DateEnd)
                                 For Each u In d.Users : u.FillCalendars(SqlConn, DateStart, DateEnd) : Next
                             End Sub)
        Else
            Dim u As TS_User = Nothing
            Dim Dept As TS_Department = Nothing

            If Selection.IsMinimal Then
                'Searching 
                Dept = Find(Function(d)
                                For Each c As TS_User In d.Users
                                    If c.idUser_db = Selection.id Then
                                        u = c
                                        Return True
                                    End If
                                Next
                                Return False
                            End Function)
                If Dept Is Nothing Then Throw New Exception("UserID is not inside tree")
            Else
                u = Selection
                Dept = Find(Function(d) d.Users.Find(Function(x) x Is u) IsNot Nothing)
                If Dept Is Nothing Then Throw New Exception("User is not inside tree")
            End If

            ' The user, its department and all ancestors are filled: exactly the departments
            ' GetCalendars(User) walks when use_dept_plan is set.
            u.FillCalendars(SqlConn, DateStart, DateEnd)
            Dept.RecurseUp(Sub(d As TS_Department)
                               d.FillCalendars(SqlConn, DateStart, DateEnd)
                           End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Returns the passed user's own calendars, then, if its rules allow, those of its department
    ''' and every ancestor. Departments are reached with For Each over their Calendars, which throws
    ''' on Nothing, so those departments must have been filled first.
    ''' </summary>
    Public Function GetCalendars(ByVal [User] As TS_User, ByVal DateStart As Date, ByVal DateEnd As Date) As List(Of TS_Calendar)
        'Fill all calendars from user abnd his dept

        Dim totalCal As New List(Of TS_Calendar)
        ' The department is matched on idUser here, while most other lookups in this class match
        ' on idUser_db.
        Dim uDept = Find(Function(TNode As TS_Department) TNode.Users.Any(Function(x) x.idUser = [User].idUser))

        If uDept Is Nothing Then Throw New Exception("User does not exist in tree")
        If Not [User].Calendars Is Nothing Then
            For Each cal In User.Calendars
                totalCal.Add(cal)
            Next
        End If

        If [User].Rules.use_dept_plan Then
            uDept.RecurseUp(Sub(x As TS_Department)
                                For Each dcal In x.Calendars
                                    totalCal.Add(dcal)
                                Next
                            End Sub)


        End If
        Return totalCal
    End Function
    ''' <summary>
    ''' Collects the calendars of the department and of each ancestor, without checking that the
    ''' department belongs to this tree.
    ''' </summary>
    Public Function GetCalendars(ByVal Department As TS_Department, ByVal DateStart As Date, ByVal DateEnd As Date) As List(Of TS_Calendar)
        Dim totalCal As New List(Of TS_Calendar)
        Department.RecurseUp(Sub(x As TS_Department)
                                 For Each cal In x.Calendars
                                     totalCal.Add(cal)
                                 Next
                             End Sub)
        Return totalCal
    End Function

    ''' <summary>
    ''' Only throws when the selection cannot be found: by id for a minimal selection, by instance
    ''' identity for a full object. The departments it finds are discarded.
    ''' </summary>
    Private Sub CheckUserDeptSelctionIsValid(ISel As IUserDept)
        If ISel.type = UserDeptType.Department Then
            Dim Dept As TS_Department
            If ISel.IsMinimal Then
                Dept = Find(Function(d) d.IdDept = ISel.id)
                If Dept Is Nothing Then Throw New Exception("DepartmentID Was not found")
            Else
                'Extract idDept
                Dept = ISel
                If Find(Function(d) d Is Dept) Is Nothing Then
                    Throw New Exception("Department was not part of tree")
                End If
            End If
        Else
            Dim u As TS_User = Nothing
            Dim Dept As TS_Department = Nothing

            If ISel.IsMinimal Then
                'Searching 
                Dept = Find(Function(d) d.Users.Any(Function(x) x.idUser_db = ISel.id))
                If Dept Is Nothing Then Throw New Exception("UserID is not inside tree")
            Else
                u = ISel
                Dept = Find(Function(d) d.Users.Find(Function(x) x Is u) IsNot Nothing)
                If Dept Is Nothing Then Throw New Exception("User is not inside tree")
            End If
        End If
    End Sub

    Public Function GetRecords(ByVal PeriodStart As Date, ByVal PeriodEnd As Date, ByVal Selection As RecordDirections, ByVal ExtraData As RecordExtraInformation) As List(Of TS_Record)
        ' Uses the first top node as the selection, which normally covers the whole tree.
        Return GetRecords(TopNodes(0), PeriodStart, PeriodEnd, Selection, ExtraData)
    End Function

    ''' <summary>
    ''' Validates the selection, builds the query from it, and runs the query with the period bounds
    ''' formatted as "yyyy-MM-dd HH:mm:ss". Each row becomes a TS_Record filled according to
    ''' ExtraData.
    ''' </summary>
    Public Function GetRecords(ByVal ISel As IUserDept, ByVal PeriodStart As Date, ByVal PeriodEnd As Date, ByVal Selection As RecordDirections, ByVal ExtraData As RecordExtraInformation) As List(Of TS_Record)

        CheckUserDeptSelctionIsValid(ISel)
        Dim FoundData As New List(Of TS_Record)
        Dim q As String = Helper_GetRecordsQuery(ISel, PeriodStart, PeriodEnd, Selection, ExtraData)

        Dim SqlData As DataTable = AsyncFunc(SqlTask, Function() As DataTable
                                                          Return mysql.FillDT(q, SqlConn, PeriodStart.ToString("yyyy-MM-dd HH:mm:ss"), PeriodEnd.ToString("yyyy-MM-dd HH:mm:ss"))
                                                      End Function)
        For Each dr As DataRow In SqlData.Rows
            Dim TSrec As New TS_Record
            TSrec.FillFromDR(dr, ExtraData)
            FoundData.Add(TSrec)
            ' Once tsglobal.STOP_ALL is set, reading stops and the records built so far, including
            ' the current one, are returned.
            If tsglobal.STOP_ALL Then Exit For
        Next
        SqlData = Nothing
        Return FoundData

    End Function
    Public Function GetRecordsDividedByUser(ByVal PeriodStart As Date, ByVal PeriodEnd As Date, ByVal Selection As RecordDirections, ByVal ExtraData As RecordExtraInformation) As Dictionary(Of Integer, List(Of TS_Record))
        Return GetRecordsDividedByUser(TopNodes(0), PeriodStart, PeriodEnd, Selection, ExtraData)
    End Function

    ''' <summary>
    ''' Same query and validation as GetRecords, but the records are grouped by their idUser. Each
    ''' user's list keeps the order of the result rows.
    ''' </summary>
    Public Function GetRecordsDividedByUser(ByVal ISel As IUserDept, ByVal PeriodStart As Date, ByVal PeriodEnd As Date, ByVal Selection As RecordDirections, ByVal ExtraData As RecordExtraInformation) As Dictionary(Of Integer, List(Of TS_Record))

        CheckUserDeptSelctionIsValid(ISel)
        Dim newDic As New Dictionary(Of Integer, List(Of TS_Record))

        Dim q As String = Helper_GetRecordsQuery(ISel, PeriodStart, PeriodEnd, Selection, ExtraData)
        Dim SqlData As DataTable = AsyncFunc(SqlTask, Function() As DataTable
                                                          Return mysql.FillDT(q, SqlConn, PeriodStart.ToString("yyyy-MM-dd HH:mm:ss"), PeriodEnd.ToString("yyyy-MM-dd HH:mm:ss"))
                                                      End Function)

        For Each dr As DataRow In SqlData.Rows
            Dim TSrec As New TS_Record
            TSrec.FillFromDR(dr, ExtraData)
            ' The key is prepared before the next line indexes it, so the first record of each
            ' user starts that user's list.
            newDic.IfExistsAdd(TSrec.idUser)
            newDic(TSrec.idUser).Add(TSrec)
            If tsglobal.STOP_ALL Then Exit For
        Next
        SqlData = Nothing

        Return newDic

    End Function

    ''' <summary>
    ''' Reloads the rounding rule of every department and user under all top nodes, replacing any
    ''' rule already held.
    ''' </summary>
    Public Sub FillRules()
        For Each Dept In TopNodes
            Dept.RecurseDown(Sub(x As TS_Department)
                                 'Department Rules
                                 x.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, x.IdDept, UserDeptType.Department, SqlConn)
                                 'Users Rules
                                 For Each u As TS_User In x.Users
                                     ' The third argument is Department for department rules keyed
                                     ' by IdDept and UserAccount for user rules keyed by idUser_db.
                                     u.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, u.idUser_db, UserDeptType.UserAccount, SqlConn)
                                 Next
                             End Sub)
        Next
    End Sub
    ''' <summary>
    ''' A user gets its own rule, then its department and every ancestor get theirs. A department
    ''' gets rules for its whole subtree and their users, then for its ancestors. Both cases load
    ''' what GetRules can reach for the subject.
    ''' </summary>
    Public Sub FillRules(ByVal Subject As IUserDept)
        'Fill rules on all departments and users fot the passed department or user


        'FindParent Dept
        Dim uDept As TS_Department = Nothing

        If Subject.type = UserDeptType.UserAccount Then
            'Find the tree Department Parent
            Dim u As TS_User = Subject
            ' The department is found by instance identity, so Subject must be the user object the
            ' tree holds.
            uDept = Find(Function(TNode As TS_Department) TNode.Users.Any(Function(x) x Is u))
            If u Is Nothing Then Throw New Exception("User does not exist in tree")
            'rules for user
            u.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, u.idUser_db, UserDeptType.UserAccount, SqlConn)
        Else
            ' A department subject is also matched by instance identity, not by id.
            uDept = Find(Function(TNode As TS_Department) TNode Is Subject)
            ' The departments below the selection and their users get their rules as well:
            ' GetRules reads them for every user of the selection.
            If uDept IsNot Nothing Then uDept.RecurseDown(Sub(x As TS_Department)
                                                              x.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, x.IdDept, UserDeptType.Department, SqlConn)
                                                              For Each u As TS_User In x.Users : u.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, u.idUser_db, UserDeptType.UserAccount, SqlConn) : Next
                                                          End Sub)
        End If
        ' A user object that no department holds also ends here, after its own rule was already
        ' assigned, and the department message is thrown.
        If uDept Is Nothing Then Throw New Exception("Department does not exist in tree")
        uDept.RecurseUp(Sub(x As TS_Department)
                            'rules for dept
                            x.RoundRules = New TS_Rule(TS_Rules_Codes.Rounding, x.IdDept, UserDeptType.Department, SqlConn)
                        End Sub)

    End Sub

    ''' <summary>
    ''' A user's own rounding rule wins when it exists. Otherwise the search moves from the
    ''' subject's department toward the root. Example: a user without its own rule in department 7,
    ''' with a rule only on 4 in 7→4→1, gets 4's rule. Nothing is returned when no department on the
    ''' path has one.
    ''' </summary>
    Public Function GetRules(ByVal Subject As IUserDept) As TS_Rule
        'Find Parent Dept
        Dim uDept As TS_Department = Nothing
        If Subject.type = UserDeptType.UserAccount Then
            'Find the tree Department Parent
            Dim User As TS_User = Nothing
            ' The inner lambda captures the tree's instance of the user matched on idUser_db, and
            ' Find returns that user's department.
            uDept = Find(Function(TNode As TS_Department)
                             Return TNode.Users.Any(Function(x)
                                                                    Dim b1 As Boolean = x.idUser_db = Subject.id
                                                                    If b1 Then User = x
                                                                    Return b1
                                                                End Function)
                         End Function)

            If User Is Nothing Then Throw New Exception("User does not exist in tree")
            'rules for user
            If User.RoundRules.exist Then
                ' RoundRules must already be assigned by FillRules, because exist is read on the
                ' user and on each department climbed.
                Return User.RoundRules
            End If

        Else
            uDept = Find(Function(TNode As TS_Department) TNode.IdDept = Subject.id)
        End If
        If uDept Is Nothing Then Throw New Exception("Department does not exist in tree")
        Dim FoundRule As TS_Rule = Nothing
        ' FoundRule is set only at a department whose rule exists, and the lambda returns True
        ' there.
        uDept.RecurseUp(Function(x As TS_Department) As Boolean
                            'rules for dept
                            If x.RoundRules.exist Then
                                FoundRule = x.RoundRules
                                Return True
                            Else
                                Return False
                            End If
                        End Function)

        Return FoundRule


    End Function

    ''' <summary>
    ''' Converts the subtree under TopNodes(0) into a nested sa_dept structure, starting from the
    ''' root's id.
    ''' </summary>
    Public Function GetTreeForSmartAccess() As sa_dept
        Dim TreeSA As sa_dept
        TreeSA = New sa_dept()
        TreeSA.did = Me.TopNodes(0).IdDept
        MapSaNode(TreeSA)
        Return TreeSA
    End Function


    ''' <summary>
    ''' Fills one sa_dept from the tree node with the same IdDept and then recurses into its
    ''' children. Sub-departments are stored in a dictionary keyed by IdDept and users in one keyed
    ''' by idUser, so a duplicate key throws.
    ''' </summary>
    Private Sub MapSaNode(ByRef topDept As sa_dept)

        Dim TopDeptId As Integer = topDept.did
        Dim sTS_dept = ListAllNodes.Where(Function(d) d.IdDept = TopDeptId).First
        ' The parent's IdDept is stored, or 0 for a node with no Parent.
        topDept.pd = If(sTS_dept.Parent Is Nothing, 0, sTS_dept.Parent.IdDept)
        topDept.dn = sTS_dept.FullName
        topDept.sd = New Dictionary(Of Integer, sa_dept)
        topDept.du = New Dictionary(Of Integer, sa_user_in_dept)

        For Each Ud In sTS_dept.Users
            If Ud.enabled Then
                ' Only enabled users are exported, and a user is skipped when its username and
                ' both name parts are all empty.
                If Not (Ud.Username = "" AndAlso Ud.Nome = "" AndAlso Ud.Cognome = "") Then

                    Dim NewSAuser As New sa_user_in_dept
                    NewSAuser.u_num = Ud.idUser
                    NewSAuser.u_n = Ud.Nome
                    NewSAuser.u_s = Ud.Cognome
                    NewSAuser.d_id = sTS_dept.IdDept
                    NewSAuser.username = Ud.Username
                    topDept.du.Add(NewSAuser.u_num, NewSAuser)
                End If
            End If
        Next

        ' Each child is filled completely by the recursive call before it is added under its
        ' IdDept.
        For Each sTS_subDept In sTS_dept.SubNodes
            Dim newSA_dept As New sa_dept
            newSA_dept.did = sTS_subDept.IdDept
            MapSaNode(newSA_dept)
            topDept.sd.Add(newSA_dept.did, newSA_dept)
        Next


    End Sub

    ''' <summary>
    ''' Maps each IdDept under TopNodes(0) to its FullName; Dictionary.Add throws if the same IdDept
    ''' appears twice.
    ''' </summary>
    Public Function GetDepartmentNames() As Dictionary(Of Integer, String)
        Dim dic As New Dictionary(Of Integer, String)
        TopNodes(0).RecurseDown(Sub(x As TS_Department)
                                    dic.Add(x.IdDept, x.FullName)
                                End Sub)

        Return dic
    End Function

End Class 'DepartmentTree
