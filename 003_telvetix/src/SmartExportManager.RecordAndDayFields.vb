' Turns one export field at a time into text. Each function takes a value from the object passed
' as o, which can be a clock record, a calculated day, a schedule exception, a loop, a counter or
' a parent SE_Object, or from the user's period days in u. It hands that value, with the field's
' rules v.Rules and the SkipSum flag, to ApplyRules and returns the resulting string. All
' functions share one signature, and each first adds 1 plus the rule count to the shared
' ExpCounter. The counter functions change the caller's variable through the ByRef o, so the order
' of calls decides the numbers printed.
Partial Public Class SmartExportManager

    Private Function RecordDeviceNumber(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ' Adds one for the field plus one per rule, so a field with two rules raises ExpCounter by
        ' 3. Every function here does this before anything else, so the count grows even when the
        ' field comes out empty.
        Me.ExpCounter += 1 + v.Rules.Count
        ' New Object.ToString gives the type name of a plain Object, so this test catches a bare
        ' New Object passed as a "no data" placeholder. o must not be Nothing, because ToString is
        ' called on it. The empty string still goes through ApplyRules instead of being returned
        ' directly.
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The implicit conversion from Object throws InvalidCastException if o holds anything
            ' other than a TS_Record.
            Dim r As TS_Record = o
            Return ApplyRules(r.deviceNum, v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' The log action goes through ToolKit.extensions.ToInt before the rules see it, while the
    ''' device number above goes in as it stands.
    ''' </summary>
    Private Function RecordLogAction(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_Record = o
            Return ApplyRules(ToolKit.extensions.ToInt(r.logAction), v.Rules, SkipSum)
        End If
    End Function
    Private Function RecordLogTime(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_Record = o
            ' logTime is turned into text by its own ToString before the rules, so ApplyRules
            ' receives a string and not the raw value.
            Return ApplyRules(r.logTime.ToString, v.Rules, SkipSum)
        End If
    End Function
    Private Function RecordWorkCodeTitle(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_Record = o
            Dim wc As IWorkCode = r.WorkCode
            ' A record with no work code yields an empty field instead of a
            ' NullReferenceException. The work code number below uses the same guard.
            Return ApplyRules(If(wc Is Nothing, "", wc.OutputTitle), v.Rules, SkipSum)
        End If
    End Function
    Private Function RecordWorkCodeNumber(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_Record = o
            Dim wc As IWorkCode = r.WorkCode
            Return ApplyRules(If(wc Is Nothing, "", wc.Number), v.Rules, SkipSum)
        End If
    End Function
    Private Function RecordLogNote(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_Record = o
            Dim ext As TS_Record_extra = r.ExtraInfo
            ' ExtraInfo may be Nothing, and then the note is empty.
            Return ApplyRules(If(ext Is Nothing, "", ext.LogNote), v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' LineFeed, CarriageReturn and NewLine ignore o and u and need no placeholder test. Each emits
    ''' a fixed control sequence (vbLf, vbCr or mdlComune.NL) passed through the rules.
    ''' </summary>
    Private Function LineFeed(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Return ApplyRules(vbLf, v.Rules, SkipSum)
    End Function
    Private Function CarriageReturn(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Return ApplyRules(vbCr, v.Rules, SkipSum)
    End Function
    Private Function NewLine(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Return ApplyRules(mdlComune.NL, v.Rules, SkipSum)
    End Function
    Private Function CurrentDateTime(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        ' Date.Now is read on each call, so two such fields in one export can show different
        ' times.
        Return ApplyRules(Date.Now, v.Rules, SkipSum)
    End Function
    Private Function ParentDateStart(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        ' Here o must be an SE_Object whose SemParent is set.
        Dim OV As SE_Object = o
        Return ApplyRules(OV.SemParent.DateStart, v.Rules, SkipSum)
    End Function
    Private Function ParentDateEnd(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        ' Same precondition as ParentDateStart: o must be an SE_Object with SemParent set. There
        ' is no placeholder test here either.
        Dim OV As SE_Object = o
        Return ApplyRules(OV.SemParent.DateEnd, v.Rules, SkipSum)
    End Function

    ''' <summary>
    ''' Takes its settings from o, not v: ValueList(0) is the text and ValueList(1) the repeat
    ''' count. With text "ab" and count 3, the loop runs i = 1, 2, 3 and builds "ababab". A count of
    ''' 0 or less skips the loop and leaves an empty string for the rules.
    ''' </summary>
    Private Function RepeatText(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Dim s As String = ""
        Dim ov As SE_Object = o
        For i As Integer = 1 To ov.ValueList(1).Value
            s = s & ov.ValueList(0).Value.ToString
        Next
        Return ApplyRules(s, v.Rules, SkipSum)
    End Function
    Private Function FixedText(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        ' o here is an SE_Object carrying the field's settings, and its first ValueList entry is
        ' emitted as text.
        Dim ov As SE_Object = o
        Return ApplyRules(ov.ValueList(0).Value.ToString, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Because o is ByRef, the increment lands in the caller's counter variable, and the new value
    ''' is what gets formatted: a counter at 4 becomes 5 and prints 5.
    ''' </summary>
    Private Function IncrementCounter(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        o += 1
        Return ApplyRules(o, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Sets the caller's counter to 0 through the ByRef parameter and prints 0, so a following
    ''' IncrementCounter prints 1.
    ''' </summary>
    Private Function ResetCounter(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        o = 0
        Return ApplyRules(o, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Prints the counter as it stands and leaves it unchanged.
    ''' </summary>
    Private Function CounterValue(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Return ApplyRules(o, v.Rules, SkipSum)
    End Function
    Private Function LoopPosition(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        Dim ol = CType(o, SE_Loop)
        ' Adds 1 to the loop's Pointer before formatting, so a Pointer of 0 prints 1.
        Return ApplyRules(ol.Pointer + 1, v.Rules, SkipSum)
    End Function
    Private Function DayDate(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As Date = o
            ' r.Date drops the time of day, so 14:30 on a given day becomes midnight of that day
            ' before the rules format it.
            Return ApplyRules(r.Date, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOfWeekNumber(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As Date = o
            ' .NET's DayOfWeek numbers Sunday 0 through Saturday 6, and that enum value is what
            ' ToInt receives.
            Return ApplyRules(ToolKit.extensions.ToInt(r.DayOfWeek), v.Rules, SkipSum)
        End If
    End Function
    Private Function DayCalendarTime(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' From here on, o is a TS_CalcPeriodDay, the same type held in
            ' u.CalculatedDaysInPeriod.
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.CalandarTime, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayTimeTableName(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Dim cTL As TS_TimeLine = r.TimeLine
            Dim TS As String = ""
            ' With no timeline, the name stays empty. Otherwise a TS_TimeTable is built from the
            ' timeline's TimeTableID on every call, and its ShortName is used.
            If cTL IsNot Nothing Then
                Dim cT As New TS_TimeTable(cTL.TimeTableID)
                TS = cT.ShortName
            End If
            Return ApplyRules(TS, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOrdinaryTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            ' Adds ordinary day and night time for this one day, so 360 and 120 give 480.
            Return ApplyRules(r.Ordinary_Day + r.Ordinary_Night, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOrdinaryDay(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.Ordinary_Day, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOrdinaryNight(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.Ordinary_Night, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOvertimeTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            ' Adds overtime day and night for this one day, the same way as the ordinary total.
            Return ApplyRules(r.OverTime_Day + r.Overtime_Night, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOvertimeDay(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.OverTime_Day, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayOvertimeNight(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.Overtime_Night, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayServiceTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.ServiceTotal, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayAbsenceG(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.AbsenceG, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayAbsenceNG(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.AbsenceNG, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayDiscardedOvertimeDay(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            ' Reads the discarded day-time overtime kept on the day. The night counterpart follows
            ' below.
            Return ApplyRules(r.DiscardedOverTimeDayTime, v.Rules, SkipSum)
        End If
    End Function
    Private Function DayDiscardedOvertimeNight(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim r As TS_CalcPeriodDay = o
            Return ApplyRules(r.DiscardedOverTimeNightTime, v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' o only serves the placeholder test. The total is the ServiceTotal of every day in
    ''' u.CalculatedDaysInPeriod, whichever day o is, so days of 300, 0 and 420 give 720.
    ''' </summary>
    Private Function PeriodServiceTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim tot As Integer = 0
            ' ForEach needs CalculatedDaysInPeriod to be a List. The lambda adds into the captured
            ' tot, and an empty list gives 0.
            u.CalculatedDaysInPeriod.ForEach(Sub(r)
                                                 tot += r.ServiceTotal
                                             End Sub)
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function

    Private Function WeekOrdinaryTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' Only o's own day supplies the week: its number, from mdlComune.GetIso8601WeekOfYear,
            ' picks which days of u are summed.
            Dim wk As Int32 = mdlComune.GetIso8601WeekOfYear(CType(o, TS_CalcPeriodDay).Day)
            Dim tot As Integer = 0
            ' Sums ordinary day and night time over every day of the period whose week number
            ' equals wk, including o's own day. Days outside the period never count, so a week cut
            ' by the period's edge gives a partial total.
            For Each c As TS_CalcPeriodDay In u.CalculatedDaysInPeriod.Where(Function(ax) mdlComune.GetIso8601WeekOfYear(ax.Day) = wk)
                tot += c.Ordinary_Day + c.Ordinary_Night
            Next
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function
    Private Function PeriodOrdinaryTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim tot As Integer = 0
            u.CalculatedDaysInPeriod.ForEach(Sub(r)
                                                 tot += r.Ordinary_Day + r.Ordinary_Night
                                             End Sub)
            ' Same as the period service total in shape, but each day adds its ordinary day plus
            ' night time.
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' Computes the same sum as PeriodServiceTotal, the ServiceTotal of every day in the period.
    ''' </summary>
    Private Function PeriodServiceSum(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim tot As Integer = 0
            u.CalculatedDaysInPeriod.ForEach(Sub(r)
                                                 tot += r.ServiceTotal
                                             End Sub)
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function
    Private Function WeekOvertimeTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' Picks the same week as WeekOrdinaryTotal but sums overtime day and night instead.
            Dim wk As Int32 = mdlComune.GetIso8601WeekOfYear(CType(o, TS_CalcPeriodDay).Day)
            Dim tot As Integer = 0
            For Each c As TS_CalcPeriodDay In u.CalculatedDaysInPeriod.Where(Function(ax) mdlComune.GetIso8601WeekOfYear(ax.Day) = wk)
                tot += c.OverTime_Day + c.Overtime_Night
            Next
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function
    Private Function PeriodOvertimeTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim tot As Integer = 0
            u.CalculatedDaysInPeriod.ForEach(Sub(r)
                                                 tot += r.OverTime_Day + r.Overtime_Night
                                             End Sub)
            ' Every day of the period adds its overtime day plus night, whichever day o is.
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If
    End Function
    Private Function PeriodDiscardedOvertimeTotal(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim tot As Integer = 0
            u.CalculatedDaysInPeriod.ForEach(Sub(r)
                                                 ' Each day adds both its discarded day-time and
                                                 ' night-time overtime. Two days with 30 + 10 and 0 +
                                                 ' 20 give 60.
                                                 tot += r.DiscardedOverTimeDayTime + r.DiscardedOverTimeNightTime
                                             End Sub)
            Return ApplyRules(tot, v.Rules, SkipSum)
        End If

    End Function
    ''' <summary>
    ''' Returns a count of days, not a time total, and an empty period gives 0.
    ''' </summary>
    Private Function PeriodOrdinaryDays(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The number of days of the period with some ordinary time, day or night.
            Return ApplyRules(u.CalculatedDaysInPeriod.Where(Function(r) r.Ordinary_Day + r.Ordinary_Night > 0).Count, v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' As with PeriodOrdinaryDays, the count ignores which day o is and only uses o for the
    ''' placeholder test.
    ''' </summary>
    Private Function PeriodOvertimeDays(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The number of days of the period with some overtime, day or night.
            Return ApplyRules(u.CalculatedDaysInPeriod.Where(Function(r) r.OverTime_Day + r.Overtime_Night > 0).Count, v.Rules, SkipSum)
        End If
    End Function
    Private Function PeriodServiceDays(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            ' The number of days of the period with punched service.
            Return ApplyRules(u.CalculatedDaysInPeriod.Where(Function(r) r.ServiceTotal > 0).Count, v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' From here on, o is a mdlData.UserSchedulesExDay, and its exCode is formatted as it stands.
    ''' </summary>
    Private Function ExceptionCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim es As mdlData.UserSchedulesExDay = o
            Return ApplyRules(es.exCode, v.Rules, SkipSum)
        End If
    End Function
    Private Function ExceptionLength(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim es As mdlData.UserSchedulesExDay = o
            ' The length is taken from LengthAsMinutes, so the rules receive minutes.
            Return ApplyRules(es.LengthAsMinutes, v.Rules, SkipSum)
        End If
    End Function
    Private Function ExceptionReason(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim es As mdlData.UserSchedulesExDay = o
            Return ApplyRules(es.exWhy, v.Rules, SkipSum)
        End If
    End Function
    Private Function ExceptionType(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Dim es As mdlData.UserSchedulesExDay = o
            ' The exception's type goes through ToolKit.extensions.ToInt before formatting, like
            ' the record log action.
            Return ApplyRules(ToolKit.extensions.ToInt(es.type), v.Rules, SkipSum)
        End If
    End Function
    ''' <summary>
    ''' Unlike the other exception fields, o here must be a List(Of Object) whose item at index 1 is
    ''' a UserSchedulesEx_Record. That record's dayStart is formatted.
    ''' </summary>
    Private Function ExceptionDayStart(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Try
                Return ApplyRules(CType(CType(o, List(Of Object))(1), mdlData.UserSchedulesEx_Record).dayStart, v.Rules, SkipSum)
            Catch ex As Exception
                ' Any failure, such as o not being a list, having fewer than two items, or item 1
                ' being another type, shows the error text in a modal message box. The field then
                ' falls back to empty text, so the export waits for the user and then continues.
                MessageBox.Show(ex.Message)
                Return ApplyRules("", v.Rules, SkipSum)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Reads EndDay from the same list position as ExceptionDayStart, but without the Try, so a
    ''' wrongly shaped o raises its exception to the caller.
    ''' </summary>
    Private Function ExceptionDayEnd(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        Me.ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object.ToString Then
            Return ApplyRules("", v.Rules, SkipSum)
        Else
            Return ApplyRules(CType(CType(o, List(Of Object))(1), mdlData.UserSchedulesEx_Record).EndDay, v.Rules, SkipSum)
        End If
    End Function
End Class
