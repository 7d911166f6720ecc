''' <summary>
''' Timetable time points are modelled here, each one a time-of-day offset tagged with a
''' TimePointType. TS_TimeTableTimePoint adds scheduling settings: alignment margins, precision,
''' partial flex, flip range and an optional flexible break. It also keeps back-references to its
''' parent segment and to a paired point that points back at it. GenerateVirutalRecord turns the
''' offset into a virtual record on a chosen day and remembers that record. Clone copies a point
''' together with its partner while keeping the two copies linked to each other. Small holders for
''' break rules, per-day validation totals and a colour per timetable id follow.
''' </summary>
Public Class TS_TimePoint
    Public Type As TimePointType
    Public Time As TimeSpan
End Class
Public Class TS_TimeTableTimePoint
    Inherits TS_TimePoint

    Private _ParentSegment As TS_TimeSegment

    ''' <summary>
    ''' The parent segment reference is excluded from Newtonsoft.Json serialization, while every
    ''' other public property of the point is written.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property ParentSegment As TS_TimeSegment
        Get
            Return _ParentSegment
        End Get
        Set(ByVal value As TS_TimeSegment)
            _ParentSegment = value
        End Set
    End Property
    Private _RefToVirtualRecord As TS_Record
    Public Property RefToVirtualRecord As TS_Record
        Get
            Return _RefToVirtualRecord
        End Get
        Set(value As TS_Record)
            _RefToVirtualRecord = value
        End Set
    End Property
    Private _Precision As TimePrecision
    Public Property Precision As TimePrecision
        Get
            Return _Precision
        End Get
        Set(ByVal value As TimePrecision)
            _Precision = value
        End Set
    End Property
    Private _PauseNoPunchReqiuerd As Boolean = False
    Public Property PauseNoPunchReqiuerd As Boolean
        Get
            Return _PauseNoPunchReqiuerd
        End Get
        Set(value As Boolean)
            _PauseNoPunchReqiuerd = value
        End Set
    End Property
    Private _AlignmentPre As Integer
    Public Property AlignmentPre As Integer
        Get
            Return _AlignmentPre
        End Get
        Set(ByVal value As Integer)
            _AlignmentPre = value
        End Set
    End Property
    Private _AlignmentPost As Integer
    Public Property AlignmentPost As Integer
        Get
            Return _AlignmentPost
        End Get
        Set(ByVal value As Integer)
            _AlignmentPost = value
        End Set
    End Property
    Private _FlexBreak As TS_FlexBreak
    Public Property FlexBreak As TS_FlexBreak
        Get
            Return _FlexBreak
        End Get
        Set(ByVal value As TS_FlexBreak)
            _FlexBreak = value
        End Set
    End Property
    Private _PairedTimePoint As TS_TimeTableTimePoint
    Public Property PairedTimePoint As TS_TimeTableTimePoint
        Get
            Return _PairedTimePoint
        End Get
        Set(ByVal value As TS_TimeTableTimePoint)
            _PairedTimePoint = value

        End Set
    End Property
    ''' <summary>
    ''' A point counts as assigned once either alignment flag is set. Clone clears both flags, so a
    ''' copy always starts out unassigned.
    ''' </summary>
    Public ReadOnly Property RecordAssigned As Boolean
        Get
            Return Me.RecordFlipAligned Or Me.RecordTimeAligned
        End Get
    End Property
    Public Property RecordFlipAligned As Boolean = False
    Public Property RecordTimeAligned As Boolean = False
    Private _PartialFlex As Integer = 0
    Public Property PartialFlex As Integer
        Get
            Return _PartialFlex
        End Get
        Set(value As Integer)
            _PartialFlex = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new derived point on every read, shifted by PartialFlex minutes. It moves earlier
    ''' for a StartService and later for an EndService. For example, StartService 08:00 with
    ''' PartialFlex 15 gives PartialFlexStart 07:45, and EndService 17:00 gives PartialFlexStop
    ''' 17:15. A zero or negative PartialFlex, or any other point type, yields Nothing.
    ''' </summary>
    Public ReadOnly Property PartialFlexPoint As TS_TimeTableTimePoint
        Get
            If PartialFlex > 0 Then
                If Type = TimePointType.StartService Then
                    Return New TS_TimeTableTimePoint(Time.Add(TimeSpan.FromMinutes(-PartialFlex)), TimePointType.PartialFlexStart)
                ElseIf Type = TimePointType.EndService Then
                    Return New TS_TimeTableTimePoint(Time.Add(TimeSpan.FromMinutes(PartialFlex)), TimePointType.PartialFlexStop)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' A FlexBreak whose BreakDuration is zero or negative is treated the same as having no break
    ''' at all.
    ''' </summary>
    Public ReadOnly Property HasFlexBreak As Boolean
        Get
            Dim _result As Boolean = False
            If Me.FlexBreak IsNot Nothing Then
                If Me.FlexBreak.BreakDuration.TotalMinutes > 0 Then
                    _result = True
                End If

            End If
            Return _result
        End Get
    End Property
    Private _FlipRange As Integer
    Public Property FlipRange As Integer
        Get
            Return _FlipRange
        End Get
        Set(value As Integer)
            _FlipRange = value
        End Set
    End Property

    Public Sub New(ByVal Time_ As TimeSpan, ByVal Type_ As TimePointType)
        Me.Time = Time_
        Type = Type_
    End Sub
    ''' <summary>
    ''' The record time is Day plus the offset, so a midnight Day with an offset of 08:30 gives
    ''' 08:30 on that day. An offset of 24 hours or more lands on a later date. StartService
    ''' produces an entrance record, and every other type produces an exit record. The new record
    ''' replaces any earlier value held in RefToVirtualRecord.
    ''' </summary>
    Public Function GenerateVirutalRecord(ByVal Day As Date) As TS_Record
        Dim _rec = New TS_Record(RecordSource.VIRTUAL)
        _rec.logTime = Day.Add(Me.Time)
        _rec.logAction = If(Me.Type = TimePointType.StartService, ts_directions.ent, ts_directions.usc)
        RefToVirtualRecord = _rec
        Return _rec
    End Function
    ''' <summary>
    ''' Settings are copied by value. ParentSegment, FlexBreak and RefToVirtualRecord are shared
    ''' references, not duplicated, so changes to those objects show up in both the original and the
    ''' copy.
    ''' </summary>
    Friend Function Clone() As TS_TimeTableTimePoint
        Dim _new As New TS_TimeTableTimePoint(Me.Time, Me.Type)
        _new.ParentSegment = Me.ParentSegment
        _new.AlignmentPost = Me.AlignmentPost
        _new.AlignmentPre = Me.AlignmentPre
        _new.FlexBreak = Me.FlexBreak
        _new.PartialFlex = Me.PartialFlex
        _new.Precision = Me.Precision
        _new.RecordFlipAligned = False
        _new.RecordTimeAligned = False
        _new.RefToVirtualRecord = Me.RefToVirtualRecord
        _new.PauseNoPunchReqiuerd = Me.PauseNoPunchReqiuerd
        _new.FlipRange = Me.FlipRange
        ' The partner is copied as well, and the two copies point at each other. This keeps a
        ' cloned pair from linking back to the original pair. The partner's own PairedTimePoint is
        ' never read and is always replaced by the new copy.
        If Me.PairedTimePoint IsNot Nothing Then
            Dim _paired As TS_TimeTableTimePoint = New TS_TimeTableTimePoint(Me.PairedTimePoint.Time, Me.PairedTimePoint.Type)
            _paired.ParentSegment = Me.PairedTimePoint.ParentSegment
            _paired.AlignmentPost = Me.PairedTimePoint.AlignmentPost
            _paired.AlignmentPre = Me.PairedTimePoint.AlignmentPre
            _paired.FlexBreak = Me.PairedTimePoint.FlexBreak
            _paired.PartialFlex = Me.PairedTimePoint.PartialFlex
            _paired.Precision = Me.PairedTimePoint.Precision
            _paired.RecordFlipAligned = False
            _paired.RecordTimeAligned = False
            _paired.RefToVirtualRecord = Me.PairedTimePoint.RefToVirtualRecord
            _paired.PauseNoPunchReqiuerd = Me.PairedTimePoint.PauseNoPunchReqiuerd
            _paired.FlipRange = Me.PairedTimePoint.FlipRange
            _paired.PairedTimePoint = _new
            _new.PairedTimePoint = _paired
        Else
            _new.PairedTimePoint = Nothing
        End If

        Return _new
    End Function
End Class
''' <summary>
''' HasFlexBreak reads only BreakDuration from this holder. The shared parentSegment field lets a
''' break be tied back to its segment.
''' </summary>
Public Class TS_FlexBreak
    Public BreakDuration As TimeSpan
    Public MinService As TimeSpan
    Public AllowMultiple As Boolean
    Public ServiceTotal As TimeSpan
    Public AutoBreak As Boolean = False
    Public parentSegment As TS_TimeSegment
End Class
Public Class TimeTableValidationDay
    Public Property TotalService As Integer = 0
    Public Property TotalPause As Integer = 0
    Public Property EndTime As System.TimeSpan = New TimeSpan(0)
    Public Property StartTime As System.TimeSpan = New TimeSpan(0)
    Public Property Valid As Boolean = True
    ''' <summary>
    ''' Returns every property to its construction default: zero totals and times, with Valid set
    ''' back to True.
    ''' </summary>
    Public Sub Clear()
        TotalService = False
        TotalPause = 0
        EndTime = New TimeSpan(0)
        StartTime = New TimeSpan(0)
        Valid = True
    End Sub
End Class
Public Class TTColor
    ''' <summary>
    ''' Assigning Nothing gives the value-type defaults, an empty Color and an idTT of 0.
    ''' </summary>
    Public color As Drawing.Color = Nothing
    Public idTT As Integer = Nothing
End Class
