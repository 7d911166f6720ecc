''' <summary>
''' Holds a start and an end time of day and answers whether a time or another period falls within
''' it and how long it lasts. The end is set only by the constructors or, through the protected
''' field, by subclasses. StartTime and EndTime are overridable, and the checks read them through
''' the properties, so they see a subclass's values. The period-based checks report a match when
''' either endpoint of the other period lies inside this one, with both bounds inclusive.
''' </summary>
Public Class TS_TimeChunk

    Private _StartTime As TimeSpan
    Protected _EndTime As TimeSpan
    Private _Segment As TS_TimeSegment

    Public Overridable Property StartTime() As TimeSpan
        Get
            Return _StartTime
        End Get
        Set(value As TimeSpan)
            _StartTime = value
        End Set
    End Property
    Public Overridable ReadOnly Property EndTime() As TimeSpan
        Get
            Return _EndTime
        End Get
    End Property

    Public Property Segment() As TS_TimeSegment
        Get
            Return _Segment
        End Get
        Set(value As TS_TimeSegment)
            _Segment = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByRef St As TS_TimeTableTimePoint, ByRef ET As TS_TimeTableTimePoint)
        _StartTime = St.Time
        _EndTime = ET.Time

        If St.ParentSegment IsNot Nothing Then
            Segment = St.ParentSegment
        End If
    End Sub
    Public Sub New(ByRef St As TimeSpan, ByRef ET As TimeSpan)
        _StartTime = St
        _EndTime = ET
    End Sub

    Public Function IsInside(ByVal TimeToCheck As TimeSpan) As Boolean
        Return (TimeToCheck >= StartTime And TimeToCheck <= EndTime)
    End Function
    Public Function IsInside(ByVal OtherPeriod As TS_TimeChunk) As Boolean
        ' A chunk whose start and end are both zero minutes never contains another period; for
        ' example 00:00–00:00 against 00:00–01:00 gives False, even though that start would match.
        If StartTime.TotalMinutes = 0 And EndTime.TotalMinutes = 0 Then
            Return False
        Else
            Return ((OtherPeriod.StartTime >= Me.StartTime And OtherPeriod.StartTime <= Me.EndTime) Or (OtherPeriod.EndTime >= Me.StartTime And OtherPeriod.EndTime <= Me.EndTime))
        End If
    End Function

    Public Function IsInside(ByVal TimeToCheckStart As TimeSpan, ByVal TimeToCheckEnd As TimeSpan) As Boolean
        Return ((TimeToCheckStart >= Me.StartTime And TimeToCheckStart <= Me.EndTime) Or (TimeToCheckEnd >= Me.StartTime And TimeToCheckEnd <= Me.EndTime))
    End Function
    Public Function TotalMinutes() As Integer
        ' Reads the fields directly rather than the overridable properties; for example 08:00 to
        ' 16:30 gives 510.
        Return CInt((_EndTime - _StartTime).TotalMinutes)
    End Function
    Public Function TotalTime() As TimeSpan
        Return _EndTime - _StartTime
    End Function
End Class
