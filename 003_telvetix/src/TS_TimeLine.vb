Imports Newtonsoft.Json

''' <summary>
''' One weekday of a timetable. Totals are minutes and keep their last computed values until
''' CalculateTotals runs again.
''' </summary>
Public Class TS_TimeLine
    Public WeekDay As DayOfWeek
    Property TimeTableID As Integer = -1
    Property WeekFlexibility As Integer 'in minuti
    Property WeekFlexibilityRedistributeOrdinaryTime As Boolean 'se va redistribuita, la flessibilità settimanale va inserita al primo giorno disponibile come orario ordinario, altrimenti come orario straordinario

    Public AutoBreakChunks As List(Of TS_AutoBreak) = New List(Of TS_AutoBreak) ' le fasce di stacco automatico messe a disposizione nella programmazione oraria
    Public DayFlexibilityProperties As TS_FlexabilityProperties = New TS_FlexabilityProperties()
    Public TimePoints As List(Of TS_TimeTableTimePoint) = New List(Of TS_TimeTableTimePoint)

    Public InNextDay As Boolean = False 'Flag per indicare se il periodo di servizio è a cavallo di due giorni consecutivi
    Public Flexibility As TimeFlexibility 'Tipo di flessibilità che applica alla variazione
    Public Property MaxPartialFlexibility As Integer
        Get
            ' The stored value survives while the type is not partial, and Clone copies it.
            If Flexibility <> TimeFlexibility.partial Then Return 0
            Return Me._MaxPartialFlexibility
        End Get
        Set(value As Integer)
            Me._MaxPartialFlexibility = value
        End Set
    End Property
    Dim _MaxPartialFlexibility As Integer
    Public MaxOverTimeDay As Integer 'calcolato sulla base del contratto

    Property MaxOverTimeWeek As Integer

    Private _TotalBreak As Integer
    Private _TotalService As Integer
    Private _TotalServiceWithoutBreak As Integer
    Private _TotalAutoBreak As Integer
    Private _TotalFlexBreak As Integer
    Private _EndOfServiceTime As TimeSpan
    Private _StartOfServiceTime As TimeSpan

    Public Sub CalculateTotals()

        'Totali
        _TotalBreak = 0
        ' Totals are reset first, so repeated calls do not accumulate. With no time points only
        ' day flexibility and auto breaks count.
        _TotalService = 0
        _TotalServiceWithoutBreak = 0
        _TotalAutoBreak = 0
        _TotalFlexBreak = 0
        _EndOfServiceTime = TimeSpan.FromMinutes(0)
        _StartOfServiceTime = TimeSpan.FromMinutes(0)

        Dim ServiceMinutes As Double

        Dim UsedTP As TS_TimeTableTimePoint = Nothing
        Dim PreviousTP As TS_TimeTableTimePoint = Nothing
        Dim i As Integer = 0

        UsedTP = If(TimePoints.Count - 1 >= i, TimePoints(i), Nothing)

        ' Points are taken in list order, not sorted by time. Only start-then-end adds service and
        ' only end-then-start adds out-of-service time; a repeated start or end just replaces the
        ' previous point.
        While Not (UsedTP Is Nothing)

            'Cerco un timepoint di partenza servizio o, se ho già visto una partenza servizio, un timepoint di fine servizio
            If (UsedTP.Type = TimePointType.StartService Or UsedTP.Type = TimePointType.EndService) Then
                'Quando ho trovato verifico che siano compatibili con il controllo pausa lavorativa
                If Not (PreviousTP Is Nothing) Then

                    'PARTENZA SERVIZIO - FINE SERVIZIO, dobbiamo calcolarci la pausa lavorativa (interno)
                    If PreviousTP.Type = TimePointType.StartService And UsedTP.Type = TimePointType.EndService Then

                        'Calcolo le lunghezze
                        ServiceMinutes = (UsedTP.Time - PreviousTP.Time).TotalMinutes

                        'Aggiungo le pause sommate sotto forma di segmento temporale e la media delle lavorate
                        _TotalService += ServiceMinutes
                        _TotalServiceWithoutBreak += ServiceMinutes

                        'Devo togliere dalle lavorate eventuali pause flessibili inserite nel segmento in maniera relativa
                        If PreviousTP.HasFlexBreak Then
                            ' Only the start point's flex break is deducted, and only from the
                            ' total with breaks.
                            _TotalService -= PreviousTP.FlexBreak.BreakDuration.TotalMinutes
                            _TotalFlexBreak += PreviousTP.FlexBreak.BreakDuration.TotalMinutes
                        End If

                        'FINE SERVIZIO - PARTENZA SERVIZIO dobbiamo calcolarci il fuori servizio (esterno)
                    ElseIf PreviousTP.Type = TimePointType.EndService And UsedTP.Type = TimePointType.StartService Then
                        _TotalBreak += (UsedTP.Time - PreviousTP.Time).TotalMinutes
                    End If

                End If

                'La posizione è completata con fine servizio invece che partenza servizio e si va a cercare la nuova partenza servizio
                PreviousTP = UsedTP
                i += 1
                UsedTP = If(TimePoints.Count - 1 >= i, TimePoints(i), Nothing)
                Continue While
            End If
            'Se il timepoint non è ne partenza servizio ne fine servizio non lo considero e cerco il prossimo timepoint
            i += 1
            UsedTP = If(TimePoints.Count - 1 >= i, TimePoints(i), Nothing)

        End While

        ' Start and end of service are the first start and the last end in list order, whatever
        ' their pairing; they stay at zero when absent.
        Dim StartTS As TS_TimeTableTimePoint = TimePoints.FirstOrDefault(Function(x) x.Type = TimePointType.StartService)
        Dim EndTS As TS_TimeTableTimePoint = TimePoints.LastOrDefault(Function(x) x.Type = TimePointType.EndService)

        'Importante avere questi totali avanzati, in questo pezzo di codice. altrimenti può alterare tutto il computo.

        'Mi aggiungo anche una flessibilità di giornata se presente, per renderla visibile e considerarla ferie
        _TotalService += DayFlexibilityProperties.MaxFlexibility
        ' Day flexibility is added first so it counts toward the automatic breaks' minimum time.
        ' Example: 480 worked minus a 30 flex break gives 450; a break with minimum 360 and
        ' duration 30 applies, leaving 420.
        _TotalServiceWithoutBreak += DayFlexibilityProperties.MaxFlexibility

        'Devo togliere dalle lavorate eventuali pause automatiche inserite nel segmento
        For Each ab As TS_AutoBreak In AutoBreakChunks
            ' Each break is tested against the running total already reduced by earlier ones, so
            ' list order can decide whether a later one applies; straordinario breaks are never
            ' deducted.
            If ab.MinimumTime.TotalMinutes <= _TotalService And ab.Pause_MinServiceMode <> PauseMinServiceMode.straordinario Then
                _TotalService -= ab.Duration.TotalMinutes
                _TotalAutoBreak += ab.Duration.TotalMinutes
            End If
        Next

        'Il totale delle pause comprende anche quelle automatiche e flessibili lavorate
        _TotalBreak += _TotalFlexBreak + _TotalAutoBreak

        'imposto i valori di servizio / pause / diario cronologico

        If StartTS IsNot Nothing Then
            _StartOfServiceTime = StartTS.Time
        End If
        If EndTS IsNot Nothing Then
            _EndOfServiceTime = EndTS.Time
        End If


    End Sub
    Public ReadOnly Property TotalBreak() As Integer
        Get
            Return _TotalBreak
        End Get
    End Property
    Public ReadOnly Property TotalService() As Integer
        Get
            Return _TotalService
        End Get
    End Property
    Public ReadOnly Property TotalServiceWithoutBreak() As Integer
        Get
            Return _TotalServiceWithoutBreak
        End Get
    End Property
    Public ReadOnly Property TotalAutoBreak() As Integer
        Get
            Return _TotalAutoBreak
        End Get
    End Property
    Public ReadOnly Property TotalFlexBreak() As Integer
        Get
            Return _TotalFlexBreak
        End Get
    End Property
    Public ReadOnly Property EndOfServiceTime() As TimeSpan
        Get
            Return _EndOfServiceTime
        End Get
    End Property
    Public ReadOnly Property StartOfServiceTime() As TimeSpan
        Get
            Return _StartOfServiceTime
        End Get
    End Property

    Public Sub New(Day As DayOfWeek, _TimeTableID As Integer)
        WeekDay = Day
        TimeTableID = _TimeTableID
    End Sub

    Public Function Clone() As TS_TimeLine
        Dim c As TS_TimeLine = New TS_TimeLine(WeekDay, TimeTableID)
        ' The clone shares this same AutoBreakChunks list, so adding or removing chunks on either
        ' timeline affects both.
        c.AutoBreakChunks = Me.AutoBreakChunks
        c.DayFlexibilityProperties.AbsenceValue = Me.DayFlexibilityProperties.AbsenceValue
        c.DayFlexibilityProperties.MaxFlexibility = Me.DayFlexibilityProperties.MaxFlexibility
        c.WeekFlexibilityRedistributeOrdinaryTime = Me.WeekFlexibilityRedistributeOrdinaryTime

        Dim TS_TP_Clone As TS_TimeTableTimePoint

        For Each tp As TS_TimeTableTimePoint In TimePoints
            Dim add_it As Boolean = True
            For Each _tp As TS_TimeTableTimePoint In c.TimePoints
                ' A point is skipped when one with the same Time and Type is already in the clone,
                ' including a paired point added alongside an earlier one.
                If _tp.Time = tp.Time AndAlso _tp.Type = tp.Type Then add_it = False : Exit For
            Next
            If add_it Then
                TS_TP_Clone = tp.Clone()
                c.TimePoints.Add(TS_TP_Clone)
                If TS_TP_Clone.PairedTimePoint IsNot Nothing Then
                    c.TimePoints.Add(TS_TP_Clone.PairedTimePoint)
                End If
            End If
        Next

        c.InNextDay = Me.InNextDay
        c.Flexibility = Me.Flexibility
        c._MaxPartialFlexibility = Me._MaxPartialFlexibility
        c.MaxOverTimeDay = Me.MaxOverTimeDay
        ' Cached totals are copied so the clone reports them without calling CalculateTotals.
        c._TotalBreak = Me._TotalBreak
        c._TotalService = Me._TotalService
        c._TotalServiceWithoutBreak = Me._TotalServiceWithoutBreak
        c._TotalAutoBreak = Me._TotalAutoBreak
        c._TotalFlexBreak = Me._TotalFlexBreak
        c._EndOfServiceTime = Me._EndOfServiceTime
        c._StartOfServiceTime = Me._StartOfServiceTime
        c.MaxOverTimeWeek = Me.MaxOverTimeWeek
        c.WeekFlexibility = Me.WeekFlexibility
        ' SegmentDay is not carried over and is excluded from JSON serialization.
        c.SegmentDay = Nothing
        Return c
    End Function

    <JsonIgnore()>
    Public SegmentDay As TS_TimeSegment_Day

End Class
