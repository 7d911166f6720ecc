' Models one day's entry in a weekly segment: a service chunk and a break chunk, whose combined
' shape depends on the segment type and pause mode, plus a validity flag that is kept up to date.
' Constructors build both chunks, set type, pause mode and day, and then wire events. Property
' changes on either chunk are re-raised as this object's PropertyChanged, and this object handles
' its own event by calling Validate, so editing a chunk's start, duration or limits re-validates
' the day. Pause mode and flexibility changes call Validate directly. End time, length and overlap
' checks read the chunks on demand rather than storing results.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class TS_TimeSegment_Day
    Implements INotifyPropertyChanged


    Private _Flexibility As TimeFlexibility
    Private _Day As DayOfWeek
    Private _Type As SegmentType
    Private _ServiceChunk As TS_TimeSegment_TimeChunk
    Private _BreakChunk As TS_TimeSegment_TimeChunk
    Private _ApplyFirstDayNight As PreferenceInDay = PreferenceInDay.Night
    ''' <summary>
    ''' Defaults to Night; the setter raises PropertyChanged, which through the handler wired in
    ''' AddEvents also runs Validate.
    ''' </summary>
    Public Property GetApplyFirstDayNight As PreferenceInDay
        Get
            Return _ApplyFirstDayNight
        End Get
        Set(value As PreferenceInDay)
            _ApplyFirstDayNight = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ApplyFirstDayNight"))
        End Set
    End Property
    Private _Parent As TS_TimeSegment



    'PROPERTIES

    Public Property Flexibility() As TimeFlexibility
        Get
            Return _Flexibility
        End Get
        Set(value As TimeFlexibility)
            ' Re-validates only when the value really changes; assigning the same flexibility just
            ' stores it.
            Dim Changed As Boolean = (value <> _Flexibility)
            _Flexibility = value

            If Changed Then Validate()
        End Set
    End Property
    Public Property Day() As DayOfWeek
        Get
            Return _Day
        End Get
        Set(value As DayOfWeek)
            _Day = value
        End Set
    End Property
    Public Property Type() As SegmentType
        Get
            Return _Type
        End Get
        Set(value As SegmentType)
            _Type = value
        End Set
    End Property

    Public Property ServiceChunk() As TS_TimeSegment_TimeChunk
        Get
            Return _ServiceChunk
        End Get
        Set(value As TS_TimeSegment_TimeChunk)
            _ServiceChunk = value
        End Set
    End Property

    Public Property BreakChunk() As TS_TimeSegment_TimeChunk
        Get
            Return _BreakChunk
        End Get
        Set(value As TS_TimeSegment_TimeChunk)
            _BreakChunk = value
        End Set
    End Property

    ''' <summary>
    ''' Excluded from JSON, so a deserialized day has no parent until one is assigned; of the
    ''' constructors, only the one taking a parent sets it.
    ''' </summary>
    <JsonIgnore>
    Public Property Parent() As TS_TimeSegment
        Get
            Return _Parent
        End Get
        Set(value As TS_TimeSegment)
            _Parent = value
        End Set
    End Property

    ''' <summary>
    ''' Result of the last Validate call; Valid returns it without re-running the checks.
    ''' </summary>
    Private _validated As Boolean = False

    '--------------------------------------------------------------------------------------
    Private _Pause_Mode As PauseMode

    Public Property Pause_Mode() As PauseMode
        Get
            Return _Pause_Mode
        End Get
        Set(value As PauseMode)
            _Pause_Mode = value
            ' PauseMode on the chunk is a plain field that raises no event, so the mode is copied
            ' here and Validate is called explicitly instead of waiting for a change notification.
            BreakChunk.PauseMode = value

            Validate()
        End Set
    End Property
    '--------------------------------------------------------------------------------------
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        ' Re-raises with the chunk as sender, so outside listeners and OnMePropertyChanged receive
        ' the chunk's own property name.
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    Public Sub OnMePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Validate()
    End Sub

    'READ ONLY PROPERTIES
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property EndTime As TimeSpan
        Get
            Dim ret As TimeSpan
            ' Time ends where the service chunk ends, and TimeWithPause adds the break duration on
            ' top. For example, service from 08:00 for 8 h ends at 16:00, and a 30-minute break
            ' makes it 16:30. Pause and any other type report zero.
            Select Case Type
                Case SegmentType.Time
                    ret = ServiceChunk.EndTime

                Case SegmentType.TimeWithPause
                    ret = ServiceChunk.EndTime + BreakChunk.Duration
                Case Else
                    ret = New TimeSpan()
            End Select
            Return ret
        End Get
    End Property
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property Valid() As Boolean
        Get
            Return _validated
        End Get

    End Property
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property Length As Double
        Get
            Dim ret As Double
            Select Case Type
                Case SegmentType.Time, SegmentType.TimeWithPause
                    ' Under full_weekly flexibility the service length is its allowed maximum (960
                    ' minutes with the default 16 h MaxDuration) instead of its set duration.
                    If Flexibility = TimeFlexibility.full_weekly Then
                        ret = ServiceChunk.MaxDuration.TotalMinutes
                    Else
                        ret = ServiceChunk.Duration.TotalMinutes
                    End If
                ' A Pause segment's length is its break duration alone.
                Case SegmentType.Pause
                    ret = BreakChunk.Duration.TotalMinutes
                Case Else
                    ret = 0
            End Select
            Return ret
        End Get
    End Property
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property HasLength As Boolean
        Get
            Return Me.Length > 0
        End Get
    End Property
    '--------------------------------------------------------------------------------------
    Public ReadOnly Property EndTime_ToString(Optional format As String = "hh\:mm") As String
        Get
            Dim T = EndTime
            ' An end past midnight is wrapped in parentheses. The default format prints only the
            ' hours and minutes components, so an end of 25:30 shows as (01:30).
            If T.TotalDays >= 1 Then
                Return String.Format("({0})", T.ToString(format))
            Else
                Return T.ToString(format)
            End If
        End Get

    End Property

    'CONSTRUCTORS
    '--------------------------------------------------------------------------------------
    <JsonConstructor()>
    Public Sub New()
        ' Leaves Type, Day and Pause_Mode at their defaults and the break's MinimumService at zero
        ' for the JSON reader to fill; only New_Sub sets the four-hour minimum.
        ServiceChunk = New TS_TimeSegment_TimeChunk(PeriodType.Service)
        BreakChunk = New TS_TimeSegment_TimeChunk(PeriodType.Break, Pause_Mode)

        AddEvents()
    End Sub
    Public Sub New(ByVal dayNumber As DayOfWeek)
        New_Sub(SegmentType.Time, dayNumber, PauseMode.fixed)
    End Sub
    Public Sub New(ByVal segType As SegmentType, ByVal daynumber As DayOfWeek, ByVal Parent As TS_TimeSegment)
        ' Pause segments get a flexible break and every other type a fixed one.
        New_Sub(segType, daynumber, If(segType = SegmentType.Pause, PauseMode.flexible, PauseMode.fixed))
        Me.Parent = Parent
    End Sub
    Public Sub New(ByVal segType As SegmentType, ByVal daynumber As DayOfWeek, ByVal pMode As PauseMode)
        New_Sub(segType, daynumber, pMode)
    End Sub

    Public Sub New_Sub(ByVal segType As SegmentType, ByVal daynumber As DayOfWeek, ByVal pMode As PauseMode)
        ServiceChunk = New TS_TimeSegment_TimeChunk(PeriodType.Service)
        ' The break chunk starts with the current Pause_Mode. Type is assigned before Pause_Mode
        ' because the Pause_Mode setter pushes pMode into the break and runs Validate, which
        ' branches on the type.
        BreakChunk = New TS_TimeSegment_TimeChunk(PeriodType.Break, Me.Pause_Mode)

        Me.Type = segType
        Me.Pause_Mode = pMode
        Me.Day = daynumber


        ' With a flexible pause, the service must last longer than this four hours to validate.
        BreakChunk.MinimumService = New TimeSpan(4, 0, 0)
        'update break chunk with some minimum service
        AddEvents()
    End Sub

    '--------------------------------------------------------------------------------------

    Public Function IsInside(ByVal TimeToCheck As TimeSpan) As Boolean
        ' Pause segments never contain a time. Otherwise the bounds run inclusively from service
        ' start to EndTime, which includes any TimeWithPause break.
        If Type = SegmentType.Pause Then
            Return False
        Else
            Return (TimeToCheck >= ServiceChunk.StartTime And TimeToCheck <= EndTime)
        End If
    End Function

    Public Function IsInside(ByVal OtherSegment As TS_TimeSegment_Day) As Boolean
        ' Overlap holds when the other's start or end falls inside this segment, or when the other
        ' spans it completely. For example, this 08:00–16:00 against 07:00–17:00 matches only the
        ' third clause. A Pause on either side never overlaps.
        If Type = SegmentType.Pause Or OtherSegment.Type = SegmentType.Pause Then
            Return False
        Else
            Return ((OtherSegment.ServiceChunk.StartTime >= Me.ServiceChunk.StartTime And OtherSegment.ServiceChunk.StartTime <= EndTime) Or (OtherSegment.EndTime >= Me.ServiceChunk.StartTime And OtherSegment.EndTime <= EndTime) Or (OtherSegment.ServiceChunk.StartTime <= Me.ServiceChunk.StartTime And OtherSegment.EndTime >= EndTime))
        End If
    End Function

    ''' <summary>
    ''' Same three-clause overlap test as the segment overload, applied to a raw start and end.
    ''' </summary>
    Public Function IsInside(ByVal TimeToCheckStart As TimeSpan, ByVal TimeToCheckEnd As TimeSpan) As Boolean
        If Type = SegmentType.Pause Then
            Return False
        Else
            Return ((TimeToCheckStart >= ServiceChunk.StartTime And TimeToCheckStart <= EndTime) Or (TimeToCheckEnd >= ServiceChunk.StartTime And TimeToCheckEnd <= EndTime) Or (TimeToCheckStart <= ServiceChunk.StartTime And TimeToCheckEnd >= EndTime))
        End If
    End Function

    '-------------------------------------------------------------------------------------

    Public Function Validate() As Boolean
        ' Time and Pause segments are always valid and unknown types never are; only TimeWithPause
        ' is checked against its break.
        Select Case Type
            Case SegmentType.Time
                _validated = True

            Case SegmentType.TimeWithPause

                If Length > 0 Then
                    If (BreakChunk.Duration.TotalMinutes > 0) Then
                        If (Pause_Mode = PauseMode.flexible) Then

                            ' A flexible pause needs the service to strictly exceed the break's
                            ' MinimumService: 8 h against 4 h passes, exactly 4 h fails.
                            _validated = (ServiceChunk.Duration > BreakChunk.MinimumService)
                            'Validate: minimum service too high
                        ElseIf (Pause_Mode = PauseMode.fixed) Then

                            ' A fixed pause must start strictly after service start and before
                            ' service start plus duration; for example, service from 08:00 for 8 h
                            ' accepts a break at 12:00 but not one at 08:00 or 16:00.
                            _validated = (ServiceChunk.StartTime < BreakChunk.StartTime) AndAlso (BreakChunk.StartTime < (ServiceChunk.StartTime + ServiceChunk.Duration))
                            'Validate: pause outside time
                        Else
                            _validated = False
                        End If

                    Else
                        ' A zero-length break needs no placement and is accepted.
                        _validated = True
                    End If
                Else
                    _validated = True
                    'Validate: length = 0 for timewithpause indicates pending selection within contract range 
                End If

            Case SegmentType.Pause
                _validated = True
            Case Else
                _validated = False

        End Select
        Return _validated
    End Function

    '-------------------------------------------------------------------------------------
    Private Sub AddEvents()
        ' Subscribes to the chunks present at this moment; a chunk assigned later through
        ' ServiceChunk or BreakChunk does not get these handlers.
        AddHandler ServiceChunk.PropertyChanged, AddressOf OnChildPropertyChanged
        AddHandler BreakChunk.PropertyChanged, AddressOf OnChildPropertyChanged
        AddHandler Me.PropertyChanged, AddressOf OnMePropertyChanged
    End Sub
End Class
