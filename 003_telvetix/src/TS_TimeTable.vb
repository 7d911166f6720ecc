''' <summary>
''' A timetable, one row of ts_timetables: a name, the flexibility and overtime limits of the whole
''' timetable, and its segments (stored as JSON in the segments column), from which
''' TS_CalculationEngine.GenerateTimeLinesFromTimeTable builds the weekday timelines. The same
''' model as the C# CTS_TimeTable.
''' </summary>
Public Class TS_TimeTable
    ''' <summary>
    ''' Colours already handed out, shared by all timetables, so that different timetables get
    ''' colours that can be told apart.
    ''' </summary>
    Private Shared UsedColors As New List(Of TTColor)

    Private _Segments As New List(Of TS_TimeSegment)
    Private _Flexibility As TimeFlexibility

    ''' <summary>idTime; 0 while the timetable is not stored.</summary>
    Public Property id As Integer
    Public Property Name As String
    Public Property ShortName As String
    Public Property Hidden As Boolean
    ''' <summary>
    ''' Minutes of partial flexibility around each service of a partially flexible timetable.
    ''' </summary>
    Public Property PartialFlexAmount As Integer
    ''' <summary>Overtime caps of a day and of a week; -1 means no cap.</summary>
    Public Property MaxOvertime_day As Integer
    Public Property MaxOvertime_week As Integer
    ''' <summary>
    ''' With weekly flexibility, whether ordinary time over a day's value fills the days of the
    ''' week that fall short.
    ''' </summary>
    Public Property Weekly_RearrangeHours As Boolean

    ''' <summary>
    ''' The flexibility of the whole timetable; setting it sets every segment to it.
    ''' </summary>
    Public Property Flexibility As TimeFlexibility
        Get
            Return _Flexibility
        End Get
        Set(value As TimeFlexibility)
            _Flexibility = value
            For Each Segment In _Segments
                Segment.Flexibility = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' A read-only view: segments are added through AddSegment, which gives them the timetable's
    ''' flexibility.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Segments As System.Collections.ObjectModel.ReadOnlyCollection(Of TS_TimeSegment)
        Get
            Return _Segments.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' A new timetable, not stored, without segments.
    ''' </summary>
    Public Sub New()
        id = 0
        Name = ""
        ShortName = ""
        Hidden = False
        PartialFlexAmount = 60
        MaxOvertime_day = -1
        MaxOvertime_week = -1
        Weekly_RearrangeHours = False
        _Flexibility = TimeFlexibility.disabled
    End Sub

    ''' <summary>
    ''' Loads the timetable idTime. When no row has that id, the new-timetable values stay and id
    ''' stays 0.
    ''' </summary>
    Public Sub New(ByVal idTime As Integer)
        Me.New()
        Dim DT As DataTable = ToolKit.mysql.FillDT("SELECT * FROM ts_timetables WHERE idTime = @ID", idTime)
        If DT.Rows.Count > 0 Then LoadDBData(DT.Rows(0))
    End Sub

    Private Sub LoadDBData(ByVal Dr As DataRow)
        id = ToolKit.extensions.ToInt(Dr("idTime"))
        Name = If(ToolKit.common.IsDBNullOrNothing(Dr("timeName")), "", Dr("timeName").ToString)
        ShortName = If(ToolKit.common.IsDBNullOrNothing(Dr("timeShortName")), "", Dr("timeShortName").ToString)
        MaxOvertime_day = ToolKit.extensions.ToInt(Dr("maxOvertime_day"))
        MaxOvertime_week = ToolKit.extensions.ToInt(Dr("maxOvertime_week"))
        Hidden = ToolKit.extensions.ToBool(Dr("hidden"))
        _Flexibility = CType(ToolKit.extensions.ToInt(Dr("flexTime")), TimeFlexibility)
        PartialFlexAmount = ToolKit.extensions.ToInt(Dr("maxFlexibility"))
        Weekly_RearrangeHours = ToolKit.extensions.ToBool(Dr("weeklyRearrange"))

        _Segments = New List(Of TS_TimeSegment)
        If Not ToolKit.common.IsDBNullOrNothing(Dr("segments")) Then
            Dim Loaded As TS_TimeSegment() = ToolKit.common.FromJson(Of TS_TimeSegment())(Dr("segments").ToString)
            If Loaded IsNot Nothing Then
                For Each Segment In Loaded
                    AddSegment(Segment)
                    ' A segment read back from JSON is checked again, day by day, before it is used.
                    For Each SegmentDay In Segment.Days
                        SegmentDay.Validate()
                    Next
                    Segment.Validate()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The segment takes the timetable's flexibility.
    ''' </summary>
    Public Sub AddSegment(ByVal Segment As TS_TimeSegment)
        _Segments.Add(Segment)
        Segment.Flexibility = _Flexibility
    End Sub

    ''' <summary>
    ''' The segments as stored in the segments column; null members are left out.
    ''' </summary>
    Private Function Segments_to_json() As String
        Dim Settings As New Newtonsoft.Json.JsonSerializerSettings
        Settings.ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Auto
        Settings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        Settings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
        Settings.ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore
        Return ToolKit.common.ToJson(_Segments, Settings)
    End Function

    ''' <summary>
    ''' Inserts the timetable when id is 0 (id then takes the new idTime), otherwise updates its row.
    ''' </summary>
    Public Function Save(ByVal cn As Devart.Data.MySql.MySqlConnection) As Boolean
        Dim SegmentsJson As String = Segments_to_json()
        If id = 0 Then
            id = ToolKit.mysql.Execute_ReturnInsert("INSERT INTO ts_timetables (timeName, timeShortName, maxOvertime_day, maxOvertime_week, flexTime, maxFlexibility, segments, hidden, weeklyRearrange) VALUES (@timeName, @timeSN, @mOT_day, @mOT_week, @flex, @maxFlex, @segments, @hidden, @weeklyRearrange)",
                                                    cn, Name, ShortName, MaxOvertime_day, MaxOvertime_week, Flexibility, PartialFlexAmount, SegmentsJson, Hidden, Weekly_RearrangeHours)
            Return id > 0
        End If
        Return ToolKit.mysql.Execute("UPDATE ts_timetables SET timeName = @name, timeShortName = @timeSN, maxOvertime_day = @mOT_day, maxOvertime_week = @mOT_week, flexTime = @flex, maxFlexibility = @maxFlex, segments = @segments, hidden = @hidden, weeklyRearrange = @weeklyRearrange WHERE idTime = @id",
                                     cn, Name, ShortName, MaxOvertime_day, MaxOvertime_week, Flexibility, PartialFlexAmount, SegmentsJson, Hidden, Weekly_RearrangeHours, id)
    End Function

    ''' <summary>
    ''' The colour that stands for this timetable, drawn from the MD5 of its id and the PC token
    ''' and kept apart from the colours of other timetables. An unsaved timetable has none (an
    ''' empty colour).
    ''' </summary>
    Public Function GetColor() As Color
        If id = 0 Then Return Color.Empty
        Dim Hash As String = ToolKit.common.SimpleMD5(String.Format("{0}.{1}", id, APP.PCTOKEN))
        SyncLock UsedColors
            Return PickColor(Hash, id)
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads each run of six hex digits of Hash, from each position in turn, as an RGB colour, and
    ''' keeps the first one more than Threshold away, in some channel, from the colour of every
    ''' other timetable (the last one tried when none is). A near-black colour is lightened and a
    ''' near-white one darkened first, a channel at a time. The colour chosen joins the shared list.
    ''' </summary>
    Private Shared Function PickColor(ByVal Hash As String, ByVal idTT As Integer) As Color
        Const Threshold As Integer = 30
        Const WhiteLimit As Integer = 245
        Const BlackLimit As Integer = 80
        Dim Chosen As Color = Color.White
        For i = 0 To Hash.Length - 6
            Dim Candidate As Integer = Convert.ToInt32(Hash.Substring(i, 6), 16)
            Dim RGB As Integer() = {(Candidate >> 16) And 255, (Candidate >> 8) And 255, Candidate And 255}
            Dim c As Integer = 0
            While RGB(0) < BlackLimit AndAlso RGB(1) < BlackLimit AndAlso RGB(2) < BlackLimit
                RGB(c Mod 3) += Threshold : c += 1
            End While
            c = 0
            While RGB(0) > WhiteLimit AndAlso RGB(1) > WhiteLimit AndAlso RGB(2) > WhiteLimit
                RGB(c Mod 3) -= Threshold : c += 1
            End While
            Chosen = Color.FromArgb(RGB(0), RGB(1), RGB(2))
            Dim Distinct As Boolean = UsedColors.All(Function(u) u.idTT = idTT OrElse
                                                         Math.Abs(CInt(u.color.R) - RGB(0)) > Threshold OrElse
                                                         Math.Abs(CInt(u.color.G) - RGB(1)) > Threshold OrElse
                                                         Math.Abs(CInt(u.color.B) - RGB(2)) > Threshold)
            If Distinct Then Exit For
        Next
        ' A timetable asked again gets its entry replaced, so the list holds one colour per id.
        UsedColors.RemoveAll(Function(u) u.idTT = idTT)
        UsedColors.Add(New TTColor With {.color = Chosen, .idTT = idTT})
        Return Chosen
    End Function
End Class
