Imports Devart.Data.MySql
Imports ToolKit

''' <summary>
''' A department node of the DepartmentTree: CModule's department (ts_depts row, tree links) with
''' the library's own users, calendars, absences and rounding rules, as TS_User is to CTS_User.
''' </summary>
Public Class TS_Department
    Inherits CModule.CTS_Department(Of TS_Department)
    Implements ITS_Rules
    Implements IUserDept

#Region "Constructors"
    ''' <summary>
    ''' An empty, minimal department (only its ids are meant to be set).
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitLists()
    End Sub

    ''' <summary>
    ''' The department with this id, read from ts_depts.
    ''' </summary>
    Public Sub New(IdDept As Integer)
        MyBase.New(IdDept.ToString, CType(Nothing, MySqlConnection))
        InitLists()
    End Sub

    ''' <summary>
    ''' A department from the fields of its row, without a query.
    ''' </summary>
    Public Sub New(IdDept As String, DeptName As String, IdUpDept As String)
        MyBase.New(IdDept, DeptName, IdUpDept)
        InitLists()
    End Sub

    Private Sub InitLists()
        Users = New List(Of TS_User)
        Calendars = New List(Of TS_Calendar)
        Absences = New List(Of mdlData.UserSchedulesEx)
    End Sub
#End Region

#Region "Identification (IUserDept)"
    Private ReadOnly Property IUserDept_type As UserDeptType Implements IUserDept.type
        Get
            Return UserDeptType.Dept
        End Get
    End Property

    ''' <summary>
    ''' A department's id and number are both its IdDept.
    ''' </summary>
    Public Property id As Integer Implements IUserDept.id
        Get
            Return IdDept
        End Get
        Set(value As Integer)
            IdDept = value
        End Set
    End Property

    Public Property num As Integer Implements IUserDept.num
        Get
            Return IdDept
        End Get
        Set(value As Integer)
            IdDept = value
        End Set
    End Property

    Public Property parent_id As Integer Implements IUserDept.parent_id
        Get
            Return IdUpDept
        End Get
        Set(value As Integer)
            IdUpDept = value
        End Set
    End Property

    Public ReadOnly Property FullName As String Implements IUserDept.FullName
        Get
            Return DeptName
        End Get
    End Property

    Public Shadows Property IsMinimal As Boolean Implements IUserDept.IsMinimal
        Get
            Return MyBase.IsMinimal
        End Get
        Set(value As Boolean)
            MyBase.IsMinimal = value
        End Set
    End Property

    ''' <summary>
    ''' Whether the department is shown (CModule's IsVisible); the tree sets it from its highest
    ''' visible department.
    ''' </summary>
    Public Property IsVisibile As Boolean
        Get
            Return IsVisible
        End Get
        Set(value As Boolean)
            IsVisible = value
        End Set
    End Property
#End Region

#Region "Users, calendars, absences, rules"
    Public Shadows Property Users As List(Of TS_User)

    Public Shadows Property Calendars As List(Of TS_Calendar) Implements ITS_Rules.Calendars, IUserDept.Calendars

    Public Shadows Property Absences As List(Of mdlData.UserSchedulesEx) Implements IUserDept.Absences

    Public Shadows Property RoundRules As TS_Rule

    Public Shadows Property CalculationOptions As TS_CalculationSettings Implements ITS_Rules.CalculationOptions

    ''' <summary>
    ''' Adds the department's staff to Users, each with its rules (and biometric data when asked);
    ''' inactive users only with ShowInactive. The connection stays open.
    ''' </summary>
    Public Shadows Sub GetUsers(ByRef Conn As MySqlConnection, UserOptions As DTreeUserOptions)
        For Each row As DataRow In SelectUsers(Conn, UserOptions).Rows
            Dim user As New TS_User(row)
            If UserOptions.GetBio Then user.GetBio(True)
            Users.Add(user)
        Next
    End Sub

    Public Shadows Sub FillCalendars(DateStart As Date, DateEnd As Date) Implements IUserDept.FillCalendars
        Using cn As MySqlConnection = mysql.NewCN(False)
            FillCalendars(cn, DateStart, DateEnd)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces Calendars with the department's plans that overlap StartDate..EndDate (all of them
    ''' when a bound is missing).
    ''' </summary>
    Public Shadows Sub FillCalendars(Conn As MySqlConnection, Optional StartDate As Date? = Nothing, Optional EndDate As Date? = Nothing)
        Dim Sql As String = String.Format("Select IdPlan,IdDeptUser From ts_schedules where IdDeptUser = @IdDept and TypeDeptUser = {0}", CInt(UserDeptType.Dept))
        Dim args As Object()
        If StartDate IsNot Nothing AndAlso EndDate IsNot Nothing Then
            Sql &= " And NOT(StartDate > @EndDate or EndDate < @StartDate)"
            args = {IdDept, EndDate, StartDate}
        Else
            args = {IdDept}
        End If

        Calendars = New List(Of TS_Calendar)
        If Conn Is Nothing Then Conn = mysql.NewCN(True)

        For Each dr As DataRow In mysql.FillDT(Sql, Conn, args).Rows
            Calendars.Add(New TS_Calendar(dr("IdPlan").ToString, Conn))
        Next
    End Sub

    Public Shadows Sub FillAbsences(Date1 As Date, Date2 As Date) Implements IUserDept.FillAbsences
        Using cn As MySqlConnection = mysql.NewCN(False)
            FillAbsences(cn, Date1, Date2)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the absences of the department, and those of every department above it, with the
    ''' ones of Date1..Date2.
    ''' </summary>
    Public Shadows Sub FillAbsences(ByRef cn As MySqlConnection, Date1 As Date, Date2 As Date)
        Dim sql_cn As MySqlConnection = cn
        RecurseUp(Sub(d As TS_Department)
                      d.Absences = New List(Of mdlData.UserSchedulesEx) From {
                          New mdlData.UserSchedulesEx(sql_cn, d.IdDept, Date1, Date2, False)
                      }
                  End Sub)
    End Sub
#End Region

End Class
