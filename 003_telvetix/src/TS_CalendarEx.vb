' Represents one row of the ts_schedules table, which ties a time table to a user or department
' over a date range, with a priority and an alternate-week setting. The mysql helper reads rows
' into the properties. Save inserts when IdSched is not positive and otherwise updates, and it
' keeps the generated id after an insert. The time table, its per-weekday timelines and the colour
' are all built lazily and then cached on the instance. TS_TimeLineContainer holds those timelines
' indexed by DayOfWeek, and TS_AutoBreak groups a break duration, a minimum time and removal
' options with an optional segment day and that day's parent.
Imports System.Drawing
Imports Devart.Data.MySql
Imports ToolKit

Public Class TS_Calendar
    ''' <summary>
    ''' Returns True when the single-row lookup for this plan id gives any value other than Nothing,
    ''' meaning at least one schedule row has that idPlan.
    ''' </summary>
    Public Shared Function CheckPlanExists(id As Integer) As Boolean
        Return Not IsNothing(mysql.Scalar("Select * from Ts_Schedules Where Idplan = @Idplan LIMIT 1", id))
    End Function

    Public Sub New()
        'Lasciare! Utilizzato per salvare
        Me.IdSched = 0
        ' A new unsaved instance has IdSched 0, so Save will take the insert path. The user or
        ' department reference starts as a department with id 0.
        Me.UserDept = telvetix_IUserDept.NewIUserDept(UserDeptType.Dept, 0, 0)
        Me.Order = 0
        Me.IdTime = 0
        Me.StartDate = Date.Now
        Me.EndDate = Date.Now
        Me.Priority = 0
        ' The default Set1Structure is disabled with one week on and one week off, so its stored
        ' value is "111".
        Me.AlternateWeeks = New TS_Calendar.Set1Structure()
        Me.set2 = ""
    End Sub

    ''' <summary>
    ''' CInt on the string throws if the id is not numeric. The row is read through a connection
    ''' this instance opens and disposes itself.
    ''' </summary>
    Public Sub New(IdSched As String)
        GetCalendar(CInt(IdSched))
    End Sub

    ''' <summary>
    ''' Reuses the caller's open connection, which lets several calendars load without opening a new
    ''' connection each time.
    ''' </summary>
    Public Sub New(IdSched As String, Conn As MySqlConnection)
        GetCalendar(CInt(IdSched), Conn)
    End Sub

    ''' <summary>
    ''' Starts from the parameterless constructor, so any property not copied keeps that
    ''' constructor's defaults.
    ''' </summary>
    Public Function Clone() As TS_Calendar
        Dim NewCal As New TS_Calendar
        Me.CopyPropertiesTo(NewCal)
        Return NewCal
    End Function

    Private Sub GetCalendar(IdSched As Integer)
        Using CN = mysql.NewCN(False)
            GetCalendar(IdSched, CN)
        End Using
    End Sub

    ''' <summary>
    ''' Reads one row by idPlan and overwrites every persisted property. Order is reset to 0 and
    ''' set2 is reset to an empty string, because neither is loaded from the row.
    ''' </summary>
    Public Sub GetCalendar(IdSched As Integer, Conn As MySqlConnection)
        Using Rdr = mysql.Reader("Select * from Ts_Schedules Where Idplan = @Idplan", Conn, CommandBehavior.SingleRow, IdSched)
            Rdr.Read()
            Me.IdSched = CInt(Rdr("IDplan"))
            Me.UserDept = telvetix_IUserDept.NewIUserDept(CInt(Rdr("typeDeptUser")), CInt(Rdr("IdDeptUser")), 0)
            Me.Order = 0
            Me.IdTime = CInt(Rdr("IdTime"))
            Me.StartDate = CDate(Rdr("StartDate"))
            Me.EndDate = CDate(Rdr("EndDate"))
            Me.Priority = CInt(Rdr("Priority"))
            ' Parses the three-character Set1 column, and throws if it is not exactly three
            ' numeric characters.
            Me.AlternateWeeks = New TS_Calendar.Set1Structure(CStr(Rdr("Set1")))
            Me.set2 = ""
        End Using
    End Sub

    Public Function Save() As Boolean
        If Me.IdSched <= 0 Then Return DbInsert() Else Return DbUpdate()
    End Function

    Private Function DbInsert() As Boolean
        ' The generated key replaces IdSched, so a second Save on the same instance runs an update
        ' instead of a second insert.
        Me.IdSched = mysql.Execute_ReturnInsert("INSERT INTO ts_schedules (idDeptUser, typeDeptUser, idTime, startDate, endDate, priority, set1, set2) VALUES (@idDeptUser,@TypeDeptUser,@TimeTableID,@StartDate,@EndDate,@Priority,@Set1,@Set2)", Me.UserDept.id, Me.UserDept.type, Me.IdTime, Me.StartDate, Me.EndDate, Me.Priority, Me.AlternateWeeks.Value, Me.set2)
        Return Me.IdSched > 0
    End Function

    Private Function DbUpdate() As Boolean
        ' Only the time table, the dates, the priority and the alternate-week value are written
        ' here; the user or department columns and set2 are left as they are in the row.
        Return mysql.Execute("UPDATE ts_schedules SET
               idTime = @IdTime, startDate = @data1, endDate = @data2, priority = @Priority, set1 = @AlternateWeek WHERE idPlan = @IdPlan", Me.IdTime, Me.StartDate, Me.EndDate, Me.Priority, Me.AlternateWeeks.Value, Me.IdSched)
    End Function

    Public Function Delete() As Boolean
        Return mysql.Execute("DELETE FROM ts_schedules WHERE idPlan = @IdPlan", Me.IdSched)
    End Function

    ''' <summary>
    ''' Reloads the row through a new connection. The cached TimeTable, TimeLines and Color are not
    ''' cleared, so they still reflect the earlier values.
    ''' </summary>
    Public Sub Reload()
        GetCalendar(Me.IdSched)
    End Sub

    ''' <summary>
    ''' Builds the timelines once and keeps them. Later calls do nothing while TimeLines is set.
    ''' </summary>
    Public Sub GenerateTimeLine()
        If Me.TimeLines Is Nothing Then
            ' The time table is loaded from IdTime only when none has been assigned, so a time
            ' table set by the caller is used as given.
            If Me.TimeTable Is Nothing Then Me.TimeTable = New TS_TimeTable(Me.IdTime)
            If Me.TimeTable.id > 0 Then
                Me.TimeLines = New TS_TimeLineContainer(TS_CalculationEngine.GenerateTimeLinesFromTimeTable(Me.TimeTable, False))
                ' Totals are computed for each generated day right away, so callers can read them
                ' without computing them first.
                For Each day In Me.TimeLines : day.CalculateTotals() : Next
            Else
                ' With no valid time table, TimeLines stays Nothing and the next call tries again,
                ' reusing the cached TimeTable.
                Me.TimeLines = Nothing
            End If
        End If
    End Sub


    Private _IdSched As Integer
    Public Property IdSched As Integer
        Get
            Return _IdSched
        End Get
        Set(value As Integer)
            _IdSched = value
        End Set
    End Property
    
    Private _UserDept As IUserDept
    Public Property UserDept As IUserDept
        Get
            Return _UserDept
        End Get
        Set(value As IUserDept)
            _UserDept = value
        End Set
    End Property
    
    Private _Order As Integer = 0
    Public Property Order As Integer
        Get
            ' For a user assignment, the order is the user's id and the stored value is ignored.
            ' For a department, it is the value that was set.
            If Me.UserDept.type = UserDeptType.User Then Return Me.UserDept.id
            Return _Order
        End Get
        Set(value As Integer)
            _Order = value
        End Set
    End Property
    
    Private _IdTime As Integer
    Public Property IdTime As Integer
        Get
            Return _IdTime
        End Get
        Set(value As Integer)
            _IdTime = value
        End Set
    End Property
    
    Private _StartDate As Date
    Public Property StartDate As Date
        Get
            Return _StartDate
        End Get
        Set(value As Date)
            _StartDate = value
        End Set
    End Property
    
    Private _EndDate As Date
    Public Property EndDate As Date
        Get
            Return _EndDate
        End Get
        Set(value As Date)
            _EndDate = value
        End Set
    End Property
    
    Private _Priority As Integer
    Public Property Priority As Integer
        Get
            Return _Priority
        End Get
        Set(value As Integer)
            _Priority = value
        End Set
    End Property
    
    Private _Color As Color = Nothing
    <Newtonsoft.Json.JsonIgnore>
    Public Property Color As Color
        Get
            ' An unset Color equals the default empty colour. The colour is resolved on first read
            ' and cached.
            If _Color = Nothing Then
                If Me.TimeTable IsNot Nothing Then
                    _Color = Me.TimeTable.GetColor()
                ElseIf Me.IdTime > 0 Then
                    ' With only an id known, a temporary time table carrying just that id supplies
                    ' the colour, so the full time table is never loaded here.
                    Dim tmp As New TS_TimeTable : tmp.id = Me.IdTime
                    _Color = tmp.GetColor
                End If
            End If
            Return _Color
        End Get
        Set(value As Color)
            _Color = value
        End Set
    End Property
    
    Private _AlternateWeeks As TS_Calendar.Set1Structure
    Public Property AlternateWeeks As TS_Calendar.Set1Structure
        Get
            Return _AlternateWeeks
        End Get
        Set(value As TS_Calendar.Set1Structure)
            _AlternateWeeks = value
        End Set
    End Property
    
    Private _set2 As String

    Public Property set2 As String
        Get
            Return _set2
        End Get
        Set(value As String)
            _set2 = value
        End Set
    End Property

    Private _TimeTable As TS_TimeTable = Nothing

    Public Property TimeTable As TS_TimeTable
        Get
            Return _TimeTable
        End Get
        Set(value As TS_TimeTable)
            _TimeTable = value
        End Set
    End Property

    Private _TimeLines As TS_TimeLineContainer = Nothing

    Public Property TimeLines As TS_TimeLineContainer
        Get
            Return _TimeLines
        End Get
        Set(value As TS_TimeLineContainer)
            _TimeLines = value
        End Set
    End Property

    Public Class Set1Structure
        Public ReadOnly Property Value As String
            Get
                Return Set1Calc()
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(Str As String)
            Assign(Str)
        End Sub

        ''' <summary>
        ''' Encodes the three fields as three characters: "2" or "1" for Enabled, then WeekYes, then
        ''' WeekNo. For example, Enabled with 2 weeks on and 1 week off gives "221".
        ''' </summary>
        Private Function Set1Calc() As String
            Dim Builder As String
            If Me.Enabled Then
                Builder = "2"
            Else
                Builder = "1"
            End If
            Builder &= Me.WeekYes.ToString
            Builder &= Me.WeekNo.ToString
            Return Builder
        End Function

        Public Sub Assign(Set1Data As String)
            ' Accepts exactly three numeric characters, so a value round-trips only while WeekYes
            ' and WeekNo stay single digits.
            If Set1Data.Length <> 3 Then Throw New Exception("Data non e formattata bene o is Nothing, Set1Data:" & Set1Data)
            If IsNumeric(Set1Data) = False Then Throw New Exception("Set1 Contiene Caratteri:" & Set1Data)
            Dim subs = Set1Data.ToCharArray
            ' Any first character other than "2" reads as disabled.
            Me.Enabled = (subs(0).ToString = "2")
            Me.WeekYes = CInt(subs(1).ToString)
            Me.WeekNo = CInt(subs(2).ToString)
        End Sub

        Public Enabled As Boolean = False
        Public WeekYes As Integer = 1
        Public WeekNo As Integer = 1

    End Class

End Class

Public Class TS_TimeLineContainer
    Implements IEnumerable(Of TS_TimeLine)
    ''' <summary>
    ''' Indexed by the DayOfWeek number, which runs from Sunday 0 to Saturday 6, so the array must
    ''' have at least seven slots for every weekday to be addressable.
    ''' </summary>
    Private TimeLines() As TS_TimeLine

    <Newtonsoft.Json.JsonConstructor>
    Public Sub New()

    End Sub

    Public Sub New(Days As TS_TimeLine())
        TimeLines = Days
    End Sub

    Default Public Property item(Day As System.DayOfWeek) As TS_TimeLine
        Get
            Return Me.TimeLines(Day)
        End Get
        Set(value As TS_TimeLine)
            Me.TimeLines(Day) = value
        End Set
    End Property

    Public Function GetEnumerator() As IEnumerator(Of TS_TimeLine) Implements IEnumerable(Of TS_TimeLine).GetEnumerator
        ' Empty weekday slots are skipped, so enumeration yields only the days that have a
        ' timeline.
        Return TimeLines.Where(Function(x) x IsNot Nothing).Cast(Of TS_TimeLine).GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function
End Class

Public Class TS_AutoBreak
    Public Sub New(Dur As TimeSpan, MinTime As TimeSpan, MinSerMode As PauseMinServiceMode, RemoveOption As AutoBreakRemoveFrom, SegDay As TS_TimeSegment_Day)
        Me.Duration = Dur
        Me.MinimumTime = MinTime
        Me.Pause_MinServiceMode = MinSerMode
        Me.RemoveOptionPriority = RemoveOption
        ' Parent comes from the segment day. When no segment day is given, both references stay
        ' Nothing.
        If SegDay IsNot Nothing Then Me.SegDay = SegDay : Me.Parent = SegDay.Parent
    End Sub

    Public Duration As TimeSpan
    Public MinimumTime As TimeSpan
    Public Pause_MinServiceMode As PauseMinServiceMode
    <Newtonsoft.Json.JsonIgnore>
    Public Parent As telvetix.TS_TimeSegment
    <Newtonsoft.Json.JsonIgnore>
    Public SegDay As TS_TimeSegment_Day

    Private _RemoveOptionPriority As AutoBreakRemoveFrom
    Public Property RemoveOptionPriority() As AutoBreakRemoveFrom
        Get
            Return _RemoveOptionPriority
        End Get
        Set(value As AutoBreakRemoveFrom)
            _RemoveOptionPriority = value
        End Set
    End Property
End Class
