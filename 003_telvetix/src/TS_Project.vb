' Holds one ts_projects row plus its id lists from ts_projects_associations, and tracks whether
' either needs writing back. Loading sets IsLoading so the setters fill values without marking the
' object dirty. Editing Name, ShortName or Description, or changing any of the five id lists,
' raises the dirty flags and OnPropertiesModified. Save picks Insert or Update by whether
' ProjectID is still -1, and both then call UpdateAssociations. UserInProject and
' WorkCodeInProject answer access questions from the loaded lists.
Option Explicit On
Imports Devart.Data.MySql
Imports ToolKit
Imports ToolKit.mysql

''' <summary>
''' Custom Class Used to hold the data for the projects in TS
''' </summary>
Public Class TS_Project
    Inherits TS_TreeNode(Of TS_Project)
    ''' <summary>
    ''' While True, writes to _RequiresSave are dropped and OnPropertiesModified is not raised;
    ''' LoadDB sets it around its assignments.
    ''' </summary>
    Public IsLoading As Boolean = False


    ''' <summary>
    ''' Raised on every write to _RequiresSave outside loading, including the writes that clear it
    ''' after a save or load.
    ''' </summary>
    Public Event OnPropertiesModified As Action

#Region "Properties"
    ''' <summary>
    ''' -1 means the project has no database row yet; Save, Revert and Delete all branch on it.
    ''' </summary>
    Private _ProjectID As Integer = -1
    Public Property ProjectID As Integer
        Get
            Return _ProjectID
        End Get
        Set(ByVal value As Integer)
            _ProjectID = value
        End Set
    End Property

    Private _Name As String
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' Trim is called on the incoming value, so assigning Nothing throws a
            ' NullReferenceException rather than storing it.
            _Name = value.Trim
            _RequiresSave = True
        End Set
    End Property

    Private _ShortName As String
    Public Property ShortName As String
        Get
            Return _ShortName
        End Get
        Set(ByVal value As String)
            _ShortName = value.Trim

            ' The value is trimmed first and then cut to four characters, so "  Alpha " becomes
            ' "Alpha" and then "Alph".
            If _ShortName.Count > 4 Then
                _ShortName = _ShortName.Substring(0, 4)
            End If

            _RequiresSave = True
        End Set
    End Property

    Private _Description As String
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
            _RequiresSave = True
        End Set
    End Property

    ''' <summary>
    ''' The five id lists get their change handlers in the constructor, so a list assigned through
    ''' one of these setters carries none of those handlers.
    ''' </summary>
    Private _AuthUsers As EventList(Of Integer)
    Public Property AuthUsers As EventList(Of Integer)
        Get
            Return _AuthUsers
        End Get
        Set(ByVal value As EventList(Of Integer))
            _AuthUsers = value
        End Set
    End Property

    Private _AuthDepartments As EventList(Of Integer)
    Public Property AuthDepartments As EventList(Of Integer)
        Get
            Return _AuthDepartments
        End Get
        Set(ByVal value As EventList(Of Integer))
            _AuthDepartments = value
        End Set
    End Property

    Private _AuthWorkcodes As EventList(Of Integer)
    Public Property AuthWorkcodes As EventList(Of Integer)
        Get
            Return _AuthWorkcodes
        End Get
        Set(ByVal value As EventList(Of Integer))
            _AuthWorkcodes = value
        End Set
    End Property

    Private _ExclDepartments As EventList(Of Integer)
    Public Property ExclDepartments As EventList(Of Integer)
        Get
            Return _ExclDepartments
        End Get
        Set(ByVal value As EventList(Of Integer))
            _ExclDepartments = value
        End Set
    End Property

    Private _ExclUsers As EventList(Of Integer)

    Public Property ExclUsers As EventList(Of Integer)
        Get
            Return _ExclUsers
        End Get
        Set(ByVal value As EventList(Of Integer))
            _ExclUsers = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0, but LoadDB stores -1 when prj_parent_id is NULL, and -1 is what ProjectTree
    ''' treats as top-level.
    ''' </summary>
    Private _ParentID As Integer = 0
    Public Property ParentID As Integer
        Get
            Return _ParentID
        End Get
        Set(ByVal value As Integer)
            _ParentID = value
        End Set
    End Property

    Public ReadOnly Property RequiresSave As Boolean
        Get
            Return _RequiresSave
        End Get
    End Property

    ''' <summary>
    ''' The setter ignores writes during loading. Otherwise it stores the value and raises
    ''' OnPropertiesModified, even when the value is unchanged.
    ''' </summary>
    Private Property _RequiresSave As Boolean
        Get
            Return __RequiresSave
        End Get
        Set(value As Boolean)
            If Not IsLoading Then
                __RequiresSave = value
                RaiseEvent OnPropertiesModified()
            End If
        End Set
    End Property

    Public ReadOnly Property IsAssociationsChanged As Boolean
        Get
            Return _IsAssociationsChanged
        End Get
    End Property

    ''' <summary>
    ''' Setting this True also sets RequiresSave when it is False. Setting it False leaves an
    ''' existing True RequiresSave in place, so only Save or LoadDB clears it.
    ''' </summary>
    Private Property _IsAssociationsChanged As Boolean
        Get
            Return __IsAssociationsChanged
        End Get
        Set(value As Boolean)
            __IsAssociationsChanged = value

            If Not _RequiresSave Then
                _RequiresSave = value
            End If
        End Set
    End Property


    Private __RequiresSave As Boolean
    Private __IsAssociationsChanged As Boolean = False
#End Region

    Sub New()
        AuthUsers = New EventList(Of Integer)
        AuthDepartments = New EventList(Of Integer)
        AuthWorkcodes = New EventList(Of Integer)

        ExclDepartments = New EventList(Of Integer)
        ExclUsers = New EventList(Of Integer)

        SubNodes = New List(Of TS_Project)
        Parent = Nothing

        ' One handler serves add and remove on all five lists. It only flags the change, and
        ' UpdateAssociations later rewrites every association row rather than applying individual
        ' edits.
        Dim OnAssociationChanged As EventListHandler(Of Integer) = Sub(e As EventListEventArgs(Of Integer)) _IsAssociationsChanged = True

        AddHandler AuthUsers.AddEvent, OnAssociationChanged
        AddHandler AuthUsers.RemoveEvent, OnAssociationChanged
        AddHandler AuthDepartments.AddEvent, OnAssociationChanged
        AddHandler AuthDepartments.RemoveEvent, OnAssociationChanged
        AddHandler AuthWorkcodes.AddEvent, OnAssociationChanged
        AddHandler AuthWorkcodes.RemoveEvent, OnAssociationChanged
        AddHandler ExclDepartments.AddEvent, OnAssociationChanged
        AddHandler ExclDepartments.RemoveEvent, OnAssociationChanged
        AddHandler ExclUsers.AddEvent, OnAssociationChanged
        AddHandler ExclUsers.RemoveEvent, OnAssociationChanged

    End Sub
    ''' <summary>
    ''' Creates an unsaved child: ProjectID stays -1, so a later Save inserts it with Par's id as
    ''' parent.
    ''' </summary>
    Sub New(ByVal Par As TS_Project)
        Me.New
        Parent = Par
        Me.ParentID = Par.ProjectID
    End Sub
    Sub New(ByVal ID As Integer)
        Me.New
        LoadDB(ID)
    End Sub
    Sub New(ByVal ID As Integer, ByVal cn As MySqlConnection)
        Me.New
        LoadDB(ID, cn)
    End Sub
    Private Function LoadDB(ID As Integer) As Boolean
        Using cn As MySqlConnection = mysql.NewCN(False)
            Return LoadDB(ID, cn)
        End Using
    End Function
    Private Function LoadDB(ID As Integer, cn As MySqlConnection) As Boolean
        ' Set before any property assignment so the setters below do not mark the object dirty;
        ' both return paths reset it.
        IsLoading = True
        Dim dt As DataTable = ToolKit.mysql.FillDT(cn, "SELECT * FROM ts_projects WHERE prj_project_id = @id", ID)
        Dim dr As DataRow
        If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
        Else
            IsLoading = False
            Return False
        End If
        ProjectID = If(Not IsDBNull(dr.Item("prj_project_id")), dr.Field(Of Integer)("prj_project_id"), "")
        Name = If(Not IsDBNull(dr.Item("prj_name")), dr.Field(Of String)("prj_name"), "")
        ShortName = If(Not IsDBNull(dr.Item("prj_shortname")), dr.Field(Of String)("prj_shortname"), "")
        Description = If(Not IsDBNull(dr.Item("prj_description")), dr.Field(Of String)("prj_description"), "")
        ' A NULL parent is stored as -1, the marker for a top-level project.
        If Not IsDBNull(dr.Item("prj_parent_id")) Then
            ParentID = dr.Field(Of Integer)("prj_parent_id")
        Else
            ParentID = -1
        End If

        ' Must follow the ProjectID assignment, because the association query filters on
        ' ProjectID.
        GetAssociations()

        'Ensure default project has all departments have access
        'Dont need to update associations, because its part of the load procedure
        If ProjectID = 1 AndAlso Not AuthDepartments.Contains(1) Then
            AuthDepartments.Add(1)
        End If

        IsLoading = False

        ' Cleared only after IsLoading is False, so this write takes effect and raises
        ' OnPropertiesModified.
        _RequiresSave = False

        Return True
    End Function
    ''' <summary>
    ''' Reloads from the database and discards unsaved edits to fields and lists; a project with no
    ''' id throws instead.
    ''' </summary>
    Public Function Revert() As Boolean
        If ProjectID <> -1 Then
            Return LoadDB(ProjectID)
        Else
            Throw New Exception("Project that does not exist is trying to load from database")
        End If
    End Function
    Sub UpdateAssociations()
        Using cn As MySqlConnection = mysql.NewCN(False)
            UpdateAssociations(cn)
        End Using
    End Sub
    Sub UpdateAssociations(ByRef cn As MySqlConnection)
        ' With no recorded change this only clears the flag, so an unchanged project issues no
        ' association queries.
        If _IsAssociationsChanged Then

            ' Works as delete-then-insert: every row for the project is removed, and each id in
            ' the five lists is written back with its AssociationType as pja_type. For example,
            ' AuthUsers {3,7} becomes two rows of type user.
            Execute(cn, String.Format("Delete FROM ts_projects_associations WHERE pja_project_id = {0}", ProjectID))

            For Each id As Integer In AuthUsers
                Execute(cn, "Insert INTO ts_projects_associations (pja_project_id,pja_type,pja_target_id) VALUES (@1,@2,@3)",
                            ProjectID, AssociationType.user, id)
            Next

            For Each id As Integer In AuthDepartments
                Execute(cn, "Insert INTO ts_projects_associations (pja_project_id,pja_type,pja_target_id) VALUES (@1,@2,@3)",
                            ProjectID, AssociationType.department, id)
            Next

            For Each id As Integer In AuthWorkcodes
                Execute(cn, "Insert INTO ts_projects_associations (pja_project_id,pja_type,pja_target_id) VALUES (@1,@2,@3)",
                            ProjectID, AssociationType.workcode, id)
            Next

            For Each id As Integer In ExclUsers
                Execute(cn, "Insert INTO ts_projects_associations (pja_project_id,pja_type,pja_target_id) VALUES (@1,@2,@3)",
                            ProjectID, AssociationType.ExclUser, id)
            Next

            For Each id As Integer In ExclDepartments
                Execute(cn, "Insert INTO ts_projects_associations (pja_project_id,pja_type,pja_target_id) VALUES (@1,@2,@3)",
                            ProjectID, AssociationType.ExclDepartment, id)
            Next
        End If
        ' Clearing this leaves RequiresSave True if it already was; Save clears it afterwards.
        _IsAssociationsChanged = False

    End Sub
    Sub GetAssociations()
        ' Every list is emptied before the rows are read, so the result mirrors only what the
        ' table holds for this ProjectID.
        Dim dt As DataTable = mysql.FillDT(String.Format("Select * From ts_projects_associations Where pja_project_id = {0}", ProjectID))

        AuthUsers.Clear()
        AuthDepartments.Clear()
        AuthWorkcodes.Clear()

        ExclUsers.Clear()
        ExclDepartments.Clear()

        For Each drAssociation As DataRow In dt.Rows
            ' A NULL type or target becomes -1, and a type matching no case below is skipped.
            Dim pja_type As Integer = If(Not IsDBNull(drAssociation.Item("pja_type")), CUInt(drAssociation.Item("pja_type")), -1)
            Dim pja_target_id As Integer = If(Not IsDBNull(drAssociation.Item("pja_target_id")), CUInt(drAssociation.Item("pja_target_id")), -1)

            Select Case pja_type
                Case AssociationType.user : AuthUsers.Add(pja_target_id)
                Case AssociationType.department : AuthDepartments.Add(pja_target_id)
                Case AssociationType.workcode : AuthWorkcodes.Add(pja_target_id)
                Case AssociationType.ExclUser : ExclUsers.Add(pja_target_id)
                Case AssociationType.ExclDepartment : ExclDepartments.Add(pja_target_id)
            End Select
        Next
        ' Any change flag raised while the lists were refilled is reset, marking them as matching
        ' the database.
        _IsAssociationsChanged = False

    End Sub
    ''' <summary>
    ''' Both branches write associations before the dirty flag is cleared here.
    ''' </summary>
    Sub Save()
        If ProjectID <> -1 Then
            Update()
        Else
            Insert()
        End If

        _RequiresSave = False
    End Sub
    Private Sub Update()
        ' ProjectID is formatted into the statement, while the four fields are passed as
        ' parameters in the order @Name, @ShortName, @Desc, @PID.
        Execute(String.Format("UPDATE ts_projects SET prj_name = @Name,prj_shortname = @ShortName,prj_description = @Desc,prj_parent_id = @PID WHERE prj_project_id = {0}", ProjectID),
                Name,
                ShortName,
                Description,
                ParentID)

        UpdateAssociations()

    End Sub
    Private Sub Insert()
        If ProjectID <> -1 Then
            Throw New Exception("Project already has id and is trying to be inserted to database")
        End If

        ' The new id is stored before UpdateAssociations runs, because association rows are
        ' written with ProjectID.
        ProjectID = Execute_ReturnInsert("INSERT INTO ts_projects (prj_name,prj_shortname,prj_description,prj_parent_id) VALUES (@Name,@ShortName,@Desc,@PID)",
                                         Name,
                                         ShortName,
                                         Description,
                                         ParentID)

        UpdateAssociations()
    End Sub
    ''' <summary>
    ''' Removes the project row and then its association rows; the object in memory keeps its
    ''' ProjectID.
    ''' </summary>
    Sub Delete()
        If ProjectID <> -1 Then
            Execute(String.Format("Delete FROM ts_projects WHERE prj_project_id = {0}", ProjectID))
            Execute(String.Format("Delete FROM ts_projects_associations WHERE pja_project_id = {0}", ProjectID))
        Else
            Throw New Exception("Project Does not exist in database!")
        End If
    End Sub

    Public Function UserInProject(User As TS_User, DeptTree As DepartmentTree) As Boolean
        ' Dept is the user's own department, found by idDept; both department checks below start
        ' from it.
        Dim Dept As TS_Department = DeptTree.Find(Function(d) d.IdDept = User.idDept)

        ' Exclusions are checked before grants, so a user listed in both ExclUsers and AuthUsers
        ' is refused.
        If ExclUsers.Contains(User.idUser_db) Then Return False

        If ExclDepartments.Count > 0 Then
            ' ExclDepartments is consulted only when non-empty; the predicate tests the IdDept of
            ' each department RecurseUp passes to it.
            If Dept.RecurseUp(Function(x) ExclDepartments.Contains(x.IdDept)) Then
                Return False
            End If
        End If

        If AuthUsers.Contains(User.idUser_db) Then Return True
        ' Without a direct user grant, access depends on AuthDepartments holding an IdDept that
        ' RecurseUp tests from the user's department.
        Return Dept.RecurseUp(Function(x) AuthDepartments.Contains(x.IdDept))
    End Function

    Public Function WorkCodeInProject(WorkCode As TS_WorkCode) As Boolean
        ' Only the workcode's dbId is checked against AuthWorkcodes; workcodes have no exclusion
        ' list.
        Return AuthWorkcodes.Contains(WorkCode.dbId)
    End Function


End Class
