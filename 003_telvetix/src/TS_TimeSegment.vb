' Models a work-time segment made of seven per-day entries plus in and out alignment settings,
' with change notification and self-validation. Every property setter raises PropertyChanged, and
' the segment listens to its own event through OnMePropertyChanged. That handler revalidates after
' any change other than ErrorMessage and AutoBreakSegmentExists, and pushes flexibility and type
' down to the days. Events from the days and from the two TS_Allineamento objects are re-raised by
' OnChildPropertyChanged, so one subscriber on the segment sees changes from the whole tree.
' Validate derives Valid and ErrorMessage from the summed day durations and each day's own Valid
' flag, and ToJson serializes only a valid segment.
Imports System.ComponentModel

Public Class TS_TimeSegment
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Section key passed with every GLS and GPS lookup in this class.
    ''' </summary>
    Private languageSection = "Ts_TimeSegment"

    ''' <summary>
    ''' Handler for the segment's own PropertyChanged, attached last in New_sub. ErrorMessage and
    ''' AutoBreakSegmentExists are skipped because Validate itself writes ErrorMessage; without the
    ''' exclusion, each validation that changed the message would re-enter Validate.
    ''' </summary>
    Public Sub OnMePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        'all'evento del segmento viene innescato solo se le proprietà cambiate non sono di applicazione locale
        If e.PropertyName <> "ErrorMessage" And e.PropertyName <> "AutoBreakSegmentExists" Then

            If e.PropertyName = "Flexibility" Then
                'ho cambiato la flessibilità del segmento
                'quindi cambio la flessibilità di tutti i giorni
                For Each day In Days
                    day.Flexibility = Flexibility
                    ' Days receive the Type getter, not _Type, so a TimeWithPause segment that has
                    ' just become fully flexible hands Time to its days.
                    day.Type = Type
                Next
            End If

            'se cambio qualsiasi proprietà, valido il segmento
            Validate()
        End If
    End Sub

    ''' <summary>
    ''' The child's sender is kept, so listeners can tell which day or alignment changed.
    ''' OnMePropertyChanged also receives these re-raised events, so child changes revalidate the
    ''' segment too, except child events named ErrorMessage or AutoBreakSegmentExists.
    ''' </summary>
    Public Sub OnChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        'se cambio qualcosa del figlio trigghero l'evento che l'ha determinato sul padre
        'se l'evento non proviene direttamente dal safesegment ma da qualche oggetto contenuto (questo vuol dire che un parametro
        'di un oggetto contenuto in questo safesegment (TS_TimeSegment_Day o limit) è cambiato. 
        'L'evento è propagato all'esterno
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    'Proprietà

    Private _Flexibility As TimeFlexibility
    Property Flexibility As TimeFlexibility
        Set(value As TimeFlexibility)
            _Flexibility = value

            ' Raised even when the value is unchanged, and OnMePropertyChanged then re-pushes
            ' flexibility and type to every day and revalidates.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Flexibility"))
        End Set
        Get
            Return _Flexibility
        End Get
    End Property

    Private _AutoBreakSegmentExists As Boolean = False
    Property AutoBreakSegmentExists As Boolean
        Get
            Return _AutoBreakSegmentExists
        End Get
        Set(value As Boolean)
            _AutoBreakSegmentExists = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AutoBreakSegmentExists"))
        End Set
    End Property

    Private _ErrorMessage As String
    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            ' Compared before assigning so the event fires only on a real change. VB string
            ' equality treats Nothing and an empty string as equal, so switching between the two
            ' raises nothing.
            Dim eq = (value = _ErrorMessage)
            _ErrorMessage = value
            If eq = False Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ErrorMessage"))
        End Set
    End Property

    Private _Type As SegmentType
    Property Type As SegmentType
        Set(value As SegmentType)

            _Type = value
            ' Each day gets the effective Type from the getter rather than the raw value just
            ' stored.
            For i = 0 To Days.Count - 1
                Days(i).Type = Type
            Next

            ' Cleared before the Type event, so the validation that the event triggers writes a
            ' fresh message for the new type.
            ErrorMessage = ""

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Type"))
        End Set
        Get
            ' Effective type: fully flexible time with pause is reported as Time. For example,
            ' _Type TimeWithPause with Flexibility full_weekly returns Time, so the days and
            ' Set_DefaultSegmentName treat it as a plain time segment.
            If TimeIsFlexible = True AndAlso _Type = SegmentType.TimeWithPause Then
                Return SegmentType.Time
            Else
                Return _Type
            End If
        End Get
    End Property

    Private _Pause_Mode
    Public Property Pause_Mode As PauseMode
        Get
            Return _Pause_Mode
        End Get
        Set(value As PauseMode)
            _Pause_Mode = value
            ' Pause mode is kept identical on all seven days.
            For i = 0 To Days.Count - 1
                Days(i).Pause_Mode = value
            Next

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pause_Mode"))
        End Set
    End Property

    Public Property Pause_ModeFlexEnabled As Boolean
        Get
            Return Pause_Mode = PauseMode.flexible
        End Get
        Set(value As Boolean)
            ' The getter compares with PauseMode.flexible, so setting flexible for True and fixed
            ' for False makes the round trip hold.
            Pause_Mode = If(value, PauseMode.flexible, PauseMode.fixed)
            ' Pause_Mode has already raised its own event and triggered a validation; this second
            ' event names the derived property for bindings and validates once more.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pause_ModeFlexEnabled"))
        End Set
    End Property

    Public ReadOnly Property Pause_MustHaveStartTime As Boolean
        Get
            ' Reads the stored _Type, not the Type getter. Pause segments and flexible pause mode
            ' need no start time; every other case does.
            If _Type = SegmentType.Pause Then Return False
            If Pause_Mode = PauseMode.flexible Then Return False
            Return True
        End Get
    End Property

    Private _Pause_PunchRequired As Boolean = True
    Public Property Pause_PunchRequired As Boolean
        Get
            Return _Pause_PunchRequired
        End Get
        Set(value As Boolean)
            _Pause_PunchRequired = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pause_PunchRequired"))
        End Set
    End Property

    Private _Pause_MinServiceMode As PauseMinServiceMode
    Public Property Pause_MinServiceMode As PauseMinServiceMode
        Get
            Return _Pause_MinServiceMode
        End Get
        Set(value As PauseMinServiceMode)
            _Pause_MinServiceMode = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pause_MinServiceMode"))
        End Set
    End Property

    Private _Pause_AutoBreakRemoveFrom As AutoBreakRemoveFrom
    Public Property Pause_AutoBreakRemoveFrom As AutoBreakRemoveFrom
        Get
            Return _Pause_AutoBreakRemoveFrom
        End Get
        Set(value As AutoBreakRemoveFrom)
            _Pause_AutoBreakRemoveFrom = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Pause_AutoBreakRemoveFrom"))
        End Set
    End Property

    Private _Precision As TimePrecision
    Public Property Precision As TimePrecision
        Get
            Return _Precision
        End Get
        Set(value As TimePrecision)
            _Precision = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Precision"))
        End Set
    End Property

    Private _SegmentName As String
    Public Property SegmentName As String
        Get
            Return _SegmentName
        End Get
        Set(value As String)
            ' Trimmed on every assignment, so " Shift A " is stored as "Shift A"; assigning
            ' Nothing throws, because Trim is called on it.
            _SegmentName = value.Trim
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SegmentName"))
        End Set
    End Property

    Public defaultName_TimeSegment
    Public defaultName_PauseSegment
    Public defaultName_TimeWithPauseSegment

    Public id As Integer
    Private _WeekMinutes As Integer

    Public Property WeekMinutes As Integer
        Set(value As Integer)
            _WeekMinutes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WeekMinutes"))
        End Set
        Get
            Return _WeekMinutes
        End Get
    End Property
    ''' <summary>
    ''' Seven entries, indexes 0 to 6; New_sub creates each one with its index.
    ''' </summary>
    Private _days(6) As TS_TimeSegment_Day
    Property Days As TS_TimeSegment_Day()
        Set(value As TS_TimeSegment_Day())
            ' Handlers move from the old array to the new one so replaced days stop reaching this
            ' segment. The setter raises no event, so replacing the days does not revalidate.
            For Each d In _days
                RemoveHandler d.PropertyChanged, AddressOf OnChildPropertyChanged
            Next

            _days = value

            For Each d In _days
                AddHandler d.PropertyChanged, AddressOf OnChildPropertyChanged
            Next

        End Set
        Get
            Return _days
        End Get
    End Property

    Private _fliprange As Integer
    Public Property FlipRange As Integer
        Set(value As Integer)
            _fliprange = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FlipRange"))
        End Set
        Get
            Return _fliprange
        End Get
    End Property
    Public allineamento_in As TS_Allineamento
    Public allineamento_out As TS_Allineamento

    ''' <summary>
    ''' Recomputed only by Validate. It starts False, so ToJson returns Nothing until a validation
    ''' passes.
    ''' </summary>
    Private _Valid As Boolean = False

    Public Sub New()
        defaultName_TimeSegment = GLS(languageSection, "defaultname_timesegment")
        defaultName_PauseSegment = GLS(languageSection, "defaultname_pausesegment")
        defaultName_TimeWithPauseSegment = GLS(languageSection, "defaultname_TimeWithPausesegment")
        ' Without an argument the segment is built as a Time segment.
        Call New_sub(SegmentType.Time)
    End Sub

    Public Sub New(segment_type As SegmentType)
        defaultName_TimeSegment = GLS(languageSection, "defaultname_timesegment")
        defaultName_PauseSegment = GLS(languageSection, "defaultname_pausesegment")
        defaultName_TimeWithPauseSegment = GLS(languageSection, "defaultname_TimeWithPausesegment")

        Call New_sub(segment_type)
    End Sub

    ''' <summary>
    ''' Sets every default through backing fields, so no PropertyChanged fires and no validation
    ''' runs before the days exist; the self-handler is attached last for the same reason.
    ''' </summary>
    Public Sub New_sub(type_ As SegmentType)
        id = 0
        _Type = type_
        _Precision = TimePrecision.fill_and_flip
        _Pause_MinServiceMode = PauseMinServiceMode.servizio
        _Pause_PunchRequired = True
        ' Pause segments default to eachday mode, all other types to flexible.
        _Pause_Mode = If(_Type = SegmentType.pause, PauseMode.eachday, PauseMode.flexible)
        _fliprange = 30    'di default l'intervallo di switch è mezz'ora
        _WeekMinutes = 2400  'minuti settimanali di lavoro
        ' The in and out alignments start with mirrored pre/post pairs, (15, 2) and (2, 15).
        allineamento_in = New TS_Allineamento(15, 2)
        allineamento_out = New TS_Allineamento(2, 15)

        For i = 0 To Days.Count - 1
            ' Filled element by element through the getter, which bypasses the Days setter and its
            ' handler swapping, so the handler is added here instead.
            Days(i) = New TS_TimeSegment_Day(_Type, i, Me)
            AddHandler Days(i).PropertyChanged, AddressOf OnChildPropertyChanged
        Next

        AddHandler allineamento_in.PropertyChanged, AddressOf OnChildPropertyChanged
        AddHandler allineamento_out.PropertyChanged, AddressOf OnChildPropertyChanged
        AddHandler PropertyChanged, AddressOf OnMePropertyChanged

    End Sub
    Public Sub New_sub(ByRef cn As Devart.Data.MySql.MySqlConnection, id As Integer)


    End Sub

    Public ReadOnly Property isPause As Boolean
        Get
            Return (Type = SegmentType.Pause)
        End Get
    End Property

    Public ReadOnly Property isTime As Boolean
        Get
            ' TimeWithPause counts as time, so such segments are validated on service minutes, not
            ' pause minutes.
            Return (Type = SegmentType.Time Or Type = SegmentType.TimeWithPause)
        End Get
    End Property

    Public ReadOnly Property servizio_durata As TimeSpan
        Get
            ' Adds each day's service duration in minutes as a Double, then converts the total to
            ' whole minutes for the TimeSpan. Five days of 480 minutes and two of 0 give 2400
            ' minutes, a 40-hour TimeSpan.
            Dim minutes = Aggregate x In Days Into Sum(x.ServiceChunk.Duration.TotalMinutes)
            Return New TimeSpan(0, minutes, 0)
        End Get
    End Property

    Public ReadOnly Property pausa_durata As TimeSpan
        Get
            ' Same summation as servizio_durata, over each day's break duration; Validate uses it
            ' for pause segments.
            Dim minutes = Aggregate x In Days Into Sum(x.BreakChunk.Duration.TotalMinutes)
            Return New TimeSpan(0, minutes, 0)
        End Get
    End Property

    Public ReadOnly Property Valid As Boolean
        Get
            Return _Valid
        End Get
    End Property

    Public ReadOnly Property TimeIsFlexible As Boolean
        Get
            ' Fully flexible means full_daily or full_weekly; any other flexibility value gives
            ' False.
            Return (New TimeFlexibility() {TimeFlexibility.full_daily, TimeFlexibility.full_weekly}.Contains(Flexibility))
        End Get
    End Property


    Public Function Validate() As Boolean
        Dim e = ""
        _Valid = False

        'se il segmento è un orario ed ha durata positiva
        If Me.isTime Then
            ' Emptiness comes first: a time segment needs positive service minutes and a pause
            ' segment positive break minutes. Otherwise the fixed message is set and the per-day
            ' checks are skipped.
            _Valid = servizio_durata.TotalMinutes > 0
        Else
            _Valid = pausa_durata.TotalMinutes > 0
        End If

        If _Valid = False Then
            e = "Segmento vuoto"
            ErrorMessage = e
            Return _Valid
        End If

        Dim invalidDays As New List(Of DayOfWeek)

        'devo controllare se i miei figli sono validi
        For Each child As TS_TimeSegment_Day In Days
            If child.Valid = False Then
                invalidDays.Add(child.Day)
            End If
        Next

        ' Invalid days count only when APP is set; with APP Nothing the segment stays valid after
        ' the duration check. A single invalid day is named through APP, while several are
        ' reported only by their count.
        If invalidDays.Count > 0 And APP IsNot Nothing Then
            e = If(invalidDays.Count > 1, GPS(languageSection, "ValidateErrorMessage", invalidDays.Count), GPS(languageSection, "ValidateInvalidMessage", APP(invalidDays(0))))
            _Valid = False
        End If

        If _Valid = True Then e = ""
        ' Written on every call, but ErrorMessage raises its event only when the text differs from
        ' the previous one.
        ErrorMessage = e
        Return _Valid

    End Function

    Public Function ToJson() As String
        Try
            ' Reads the flag left by the last Validate call rather than validating again.
            If Valid = False Then Return Nothing
            Dim st As New Newtonsoft.Json.JsonSerializerSettings
            st.ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Auto
            st.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
            st.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
            ' Null members are left out and unknown members ignored. Any exception is logged and
            ' turned into a Nothing result, the same as for an invalid segment.
            Return ToolKit.common.ToJson(Of TS_TimeSegment)(Me, st)
        Catch ex As Exception
            CModule.tsglobal.WriteLog(String.Format("[Ex Segment.ToJson] {0}", ex.Message), True)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Replaces the name only when it is empty or is still another type's default, so a name the
    ''' user typed survives a type change. For example, a Time segment still carrying the pause
    ''' default gets the time default. Nothing compares equal to "", so an unset name is filled too,
    ''' and the assignment revalidates through the SegmentName event.
    ''' </summary>
    Public Sub Set_DefaultSegmentName()

        Select Case Type

            Case SegmentType.Time

                If SegmentName = "" Or SegmentName = defaultName_PauseSegment Or SegmentName = defaultName_TimeWithPauseSegment Then
                    SegmentName = defaultName_TimeSegment
                End If

            Case SegmentType.TimeWithPause

                If SegmentName = "" Or SegmentName = defaultName_TimeSegment Or SegmentName = defaultName_PauseSegment Then
                    SegmentName = defaultName_TimeWithPauseSegment
                End If

            Case SegmentType.Pause
                If SegmentName = "" Or SegmentName = defaultName_TimeSegment Or SegmentName = defaultName_TimeWithPauseSegment Then
                    SegmentName = defaultName_PauseSegment
                End If

        End Select

    End Sub

End Class

''' <summary>
''' Pair of integers, pre and post, that raise PropertyChanged on every set. The constructor writes
''' the fields directly, so creating one raises nothing; TS_TimeSegment re-raises these events as
''' its own.
''' </summary>
Public Class TS_Allineamento
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(pre_ As Integer, post_ As Integer)
        _pre = pre_
        _post = post_
    End Sub

    Private _pre As Integer
    Public Property pre() As Integer
        Set(value As Integer)
            _pre = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("pre"))
        End Set
        Get
            Return _pre
        End Get
    End Property

    Private _post As Integer
    Public Property post() As Integer
        Set(value As Integer)
            _post = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("post"))
        End Set
        Get
            Return _post
        End Get
    End Property

End Class
