' Extends the plain time chunk with a duration, an upper limit, a minimum service time, a period
' type and a pause mode, and keeps the inherited end time equal to start plus duration. Setting
' start, duration, maximum or minimum raises PropertyChanged, which an owning day segment
' re-raises and answers by re-validating. Construction goes through create, which sets start
' before duration so the end is computed from both, defaults the maximum to 16 hours, and assigns
' the period type and pause mode last.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class TS_TimeSegment_TimeChunk
    Inherits TS_TimeChunk
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    Private _PeriodType As PeriodType
    ''' <summary>
    ''' Plain field: changing it raises no event and, for a Break, switches EndTime between the
    ''' stored end and zero.
    ''' </summary>
    Public PauseMode As PauseMode

    Private _Duration As TimeSpan
    Private _MaxDuration As TimeSpan
    Private _MinimumService As TimeSpan

    <JsonProperty()>
    Public Property PeriodType As PeriodType
        Get
            Return _PeriodType
        End Get
        Private Set(value As PeriodType)
            _PeriodType = value
        End Set
    End Property

    Public Overrides Property StartTime As TimeSpan
        Get
            Return MyBase.StartTime
        End Get
        Set(value As TimeSpan)
            MyBase.StartTime = value
            ' Keeps the end in step with the duration; for example, start 08:00 with duration 8 h
            ' gives 16:00.
            _EndTime = StartTime + _Duration

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartTime"))
        End Set
    End Property
    Public Overrides ReadOnly Property EndTime() As TimeSpan
        Get
            ' A flexible break reports an end of zero whatever its start and duration, so the
            ' inherited IsInside checks, which read EndTime, see that zero.
            If Me.PeriodType = telvetix.PeriodType.Break And Me.PauseMode = telvetix.PauseMode.flexible Then
                Return New TimeSpan(0)
            Else
                Return _EndTime
            End If
        End Get
    End Property

    Public Property Duration() As TimeSpan
        Get
            Return _Duration
        End Get
        Set(value As TimeSpan)
            _Duration = value
            _EndTime = StartTime + _Duration

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Duration"))
        End Set
    End Property

    Public Property MaxDuration() As TimeSpan
        Get
            Return _MaxDuration
        End Get
        Set(value As TimeSpan)
            _MaxDuration = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MaxDuration")) ' propagate the event of selfChanged to myParent
        End Set
    End Property
    Public Property MinimumService() As TimeSpan
        Get
            Return _MinimumService
        End Get
        Set(value As TimeSpan)
            _MinimumService = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MinimumService")) ' propagate the event of selfChanged to myParent
        End Set
    End Property

    '--------------------------------------------------------------------------------------

    <JsonConstructor()>
    Public Sub New()

        ' Zero start and duration, a 16-hour maximum, zero minimum service, and a fixed Service
        ' chunk.
        create(New TimeSpan(), New TimeSpan(), New TimeSpan(16, 0, 0), New TimeSpan, telvetix.PeriodType.Service, telvetix.PauseMode.fixed)
    End Sub

    'should not use this
    Public Sub New(ByVal Start As TimeSpan, ByVal Length As TimeSpan, ByVal Type As PeriodType)

        create(Start, Length, New TimeSpan(16, 0, 0), New TimeSpan, Type, telvetix.PauseMode.fixed)
    End Sub
    'default to service start when everything 0
    Public Sub New(ByVal Type As PeriodType)

        create(New TimeSpan(), New TimeSpan(), New TimeSpan(16, 0, 0), New TimeSpan, Type, telvetix.PauseMode.fixed)
    End Sub
    ''' <summary>
    ''' A one-argument call binds to the overload above, because Visual Basic prefers the candidate
    ''' without optional parameters; both give a fixed pause mode.
    ''' </summary>
    Public Sub New(ByVal Type As PeriodType, Optional ByVal PMode As PauseMode = telvetix.PauseMode.fixed)

        create(New TimeSpan(), New TimeSpan(), New TimeSpan(16, 0, 0), New TimeSpan, Type, PMode)
    End Sub
    '--------------------------------------------------------------------------------------


    Private Sub create(StartTime As TimeSpan, Duration As TimeSpan, MaxDuration As TimeSpan,
                      MinimumService As TimeSpan, Optional PeriodType As PeriodType = telvetix.PeriodType.Service, Optional PauseMode As PauseMode = telvetix.PauseMode.fixed)

        ' Each of these setters raises PropertyChanged during construction, before any owner has
        ' had a chance to subscribe.
        Me.StartTime = StartTime
        Me.Duration = Duration
        Me.MaxDuration = MaxDuration
        Me.MinimumService = MinimumService
        ' The period type is set here; afterwards only the JSON reader sets it, through the
        ' private setter.
        Me._PeriodType = PeriodType
        Me.PauseMode = PauseMode

    End Sub



End Class
