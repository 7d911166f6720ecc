' Computes export field values for single absence records and absence groups. It also supplies the
' shared rules that reshape those values as strings, and the filters that produce the rows absence
' loops iterate over. Each instance getter receives o in one of two forms: a bare Object meaning
' no row, or a List(Of Object) whose item 0 is the SmartExportUser and item 1 the absence record
' or group. The getter adds to the shared ExpCounter and hands its raw value to ApplyRules with
' the field's rule list. The shared Apply*Rule functions read their settings by position from
' SE_Rule.ValueList, while most filters pull the user out of the filter list and defer to
' SmartExportMethods.FilterAbsencePeriods.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports ToolKit
Imports System.Text.RegularExpressions
Imports CModule.Utils
Imports CMITech.Client
Imports Devart.Data.MySql
Imports telvetix.SmartExportManager

Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Derives a day count by adding exLen_days to dayStart and measuring the span back,
    ''' subtracting one from exLen_days unless it is exactly one. For example, 3 days gives
    ''' AddDays(2) and a result of 2, while 1 day gives AddDays(1) and 1. The u parameter is not
    ''' read; the record comes from item 1 of o.
    ''' </summary>
    Private Function GetAbsenceDays(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ' Each getter counts one step for the field plus one per rule before the empty check, so
        ' rows without data still advance ExpCounter.
        ExpCounter += 1 + v.Rules.Count
        ' A bare Object's ToString is its type name, which a List(Of Object) does not match. This
        ' test therefore detects the no-row placeholder and lets the rules format an empty string
        ' instead of failing on the casts below.
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Dim rec = CType(CType(o, List(Of Object))(1), UserSchedulesEx_Record)
        Return ApplyRules((rec.dayStart.AddDays(rec.exLen_days - If(rec.exLen_days = 1, 0, 1)) - rec.dayStart).TotalDays, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Passes the record's exCode to the rules unchanged; the reason getter below does the same
    ''' with exWhy.
    ''' </summary>
    Private Function GetAbsenceCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Return ApplyRules(CType(CType(o, List(Of Object))(1), UserSchedulesEx_Record).exCode, v.Rules, SkipSum)
    End Function
    Private Function GetAbsenceReason(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Return ApplyRules(CType(CType(o, List(Of Object))(1), UserSchedulesEx_Record).exWhy, v.Rules, SkipSum)
    End Function

    ''' <summary>
    ''' Sums absence minutes by wrapping the single record in a fresh UserSchedulesEx, so
    ''' GenerateDaysForReport can expand it into per-day entries, then adding each day's
    ''' CalculateAbsance amount.
    ''' </summary>
    Private Function GetAbsenceMinutes(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)

        Dim rec As UserSchedulesEx_Record = CType(CType(o, List(Of Object))(1), UserSchedulesEx_Record)
        Dim abx As New UserSchedulesEx
        abx.Records.Add(rec)
        Dim dx As List(Of UserSchedulesExDay) = abx.GenerateDaysForReport

        Dim mins As Integer = 0
        For Each d As UserSchedulesExDay In dx
            Dim tl As TS_TimeLine = Nothing
            ' A LengthAsMinutes of -1 marks a day whose length must come from the schedule, so the
            ' user calendar valid on that date supplies its timeline for that weekday. Otherwise,
            ' or when no calendar is valid, tl stays Nothing.
            If d.LengthAsMinutes = -1 Then
                ' The user is taken from item 0 of o, not from the u parameter.
                Dim c = CType(CType(o, List(Of Object))(0), SmartExportUser).Calanders.GetValid(d.Giorno)
                If c IsNot Nothing Then
                    ' The timeline is regenerated on every such day, with nothing kept between
                    ' iterations, then indexed by DayOfWeek, where Sunday is 0.
                    c.GenerateTimeLine()
                    tl = c.TimeLines(d.Giorno.DayOfWeek)
                End If
            End If
            Dim cx As CalcAbsence = d.CalculateAbsance(tl)
            mins += cx.Amount
        Next
        Return ApplyRules(mins, v.Rules, SkipSum)
    End Function
    Private Function GetAbsenceHasTime(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)

        ' Yields whether the record carries a time length, an exLen_time of -1 meaning none; the
        ' Boolean goes through the ToInt extension before the rules see it.
        Return ApplyRules((CType(CType(o, List(Of Object))(1), UserSchedulesEx_Record).exLen_time > -1).ToInt, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Totals exLen_days over every absence in the group without the one-day adjustment used above,
    ''' so lengths 3 and 2 give 5 and an empty group gives 0.
    ''' </summary>
    Private Function GetGroupDays(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Dim Absence As AbsenceGroup = CType(CType(o, List(Of Object))(1), AbsenceGroup)
        Dim days As Integer = 0
        For Each abs In Absence.Absences
            days += abs.exLen_days
        Next
        Return ApplyRules(days, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Code and reason of a group come from its first absence only, so the group must hold at least
    ''' one absence or Item(0) throws.
    ''' </summary>
    Private Function GetGroupCode(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Return ApplyRules(CType(CType(o, List(Of Object))(1), AbsenceGroup).Absences.Item(0).exCode, v.Rules, SkipSum)
    End Function
    Private Function GetGroupReason(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Return ApplyRules(CType(CType(o, List(Of Object))(1), AbsenceGroup).Absences.Item(0).exWhy, v.Rules, SkipSum)
    End Function
    ''' <summary>
    ''' Runs the same per-day minute calculation as GetAbsenceMinutes for each absence in the group
    ''' and accumulates a single total; the calendar lookup is repeated for every qualifying day of
    ''' every absence.
    ''' </summary>
    Private Function GetGroupMinutes(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        ExpCounter += 1 + v.Rules.Count
        If o.ToString = New Object().ToString Then Return ApplyRules("", v.Rules, SkipSum)
        Dim Absence As AbsenceGroup = CType(CType(o, List(Of Object))(1), AbsenceGroup)
        Dim mins As Integer = 0
        For Each a In Absence.Absences
            Dim abx As New UserSchedulesEx
            abx.Records.Add(a)
            Dim dx As List(Of UserSchedulesExDay) = abx.GenerateDaysForReport
            For Each d As UserSchedulesExDay In dx
                Dim tl As TS_TimeLine = Nothing
                If d.LengthAsMinutes = -1 Then
                    Dim c = CType(CType(o, List(Of Object))(0), SmartExportUser).Calanders.GetValid(d.Giorno)
                    If c IsNot Nothing Then
                        c.GenerateTimeLine()
                        tl = c.TimeLines(d.Giorno.DayOfWeek)
                    End If
                End If
                Dim cx As CalcAbsence = d.CalculateAbsance(tl)
                mins += cx.Amount
            Next

        Next
        Return ApplyRules(mins, v.Rules, SkipSum)
    End Function

    ''' <summary>
    ''' ValueList holds the side at index 0 (0 pads on the left, any other value on the right), the
    ''' width at 1 and the pad character text at 2. An empty pad text skips truncation; otherwise
    ''' the value first goes through TruncRight or TruncLeft with the width. PadLeft and PadRight
    ''' never shorten, so 42 left-padded to width 5 with 0 becomes 00042.
    ''' </summary>
    Private Shared Function ApplyPadRule(x As String, c As SE_Rule) As String
        If c.ValueList(0).Value = 0 Then
            If c.ValueList(2).Value.ToString = "" Then
                Return x.PadLeft(CInt(c.ValueList(1).Value), CChar(c.ValueList(2).Value.ToString))
            Else
                Return x.TruncRight(CInt(c.ValueList(1).Value)).PadLeft(CInt(c.ValueList(1).Value), CChar(c.ValueList(2).Value.ToString))
            End If
        ElseIf c.ValueList(2).Value.ToString = "" Then
            Return x.PadRight(CInt(c.ValueList(1).Value), CChar(c.ValueList(2).Value.ToString))
        Else
            Return x.TruncLeft(CInt(c.ValueList(1).Value)).PadRight(CInt(c.ValueList(1).Value), CChar(c.ValueList(2).Value.ToString))
        End If
    End Function

    ''' <summary>
    ''' Formats a date string with the .NET custom format in ValueList(0); DateTime.Parse uses the
    ''' current culture and throws on text it cannot read.
    ''' </summary>
    Private Shared Function ApplyDateFormatRule(x As String, c As SE_Rule) As String
        Dim d As DateTime
        ' With no value, the default DateTime of 1 January of year 1 is formatted and every digit
        ' turned into 0, giving a placeholder of the same shape: dd/MM/yyyy yields 00/00/0000.
        If x = "" Then
            d = New DateTime
            Dim b As Char() = d.ToString(c.ValueList(0).Value.ToString).ToCharArray
            For i As Integer = 0 To b.Length - 1
                If Char.IsDigit(b(i)) Then b(i) = "0"c
            Next
            Return New String(b)
        Else
            d = DateTime.Parse(x)
            Return d.ToString(c.ValueList(0).Value.ToString)
        End If
    End Function

    ''' <summary>
    ''' Works like ApplyDateFormatRule, but first rewrites cc or CC pairs in the format into the
    ''' time's minute expressed as hundredths of an hour, so times can print as decimal hours.
    ''' </summary>
    Private Shared Function ApplyDateCentsFormatRule(x As String, c As SE_Rule) As String
        Dim d As DateTime
        If x = "" Then
            d = New DateTime
            Dim b As Char() = d.ToString(c.ValueList(0).Value.ToString).ToCharArray
            For i As Integer = 0 To b.Length - 1
                If Char.IsDigit(b(i)) Then b(i) = "0"c
            Next
            Return New String(b)
        Else
            Dim fmt As String = c.ValueList(0).Value.ToString
            Dim dt As DateTime = DateTime.Parse(x)
            ' The lookarounds select pairs by checking their neighbours for apostrophes, which
            ' quote literal text in .NET custom formats.
            Dim rx As New Regex("((?<=')[cC]{2})(?!')|((?<!')[cC]{2}(?='))|((?<=[^'])[cC]{2}(?=[^']*))")
            Dim cents As Integer = dt.Minute
            ' 30 minutes gives 30/60*100 = 50 and 45 minutes gives 75. The padding added here is
            ' lost again by CInt and restored by PadLeft on the next line, so a value under 10
            ' still gets a leading zero.
            cents = CInt((cents / 60 * 100).ToInt.ToString.PadLeft(2, "0"c))
            ' The digits are spliced into the format as plain characters, which DateTime.ToString
            ' copies to the output unchanged.
            fmt = rx.Replace(fmt, cents.ToString.PadLeft(2, "0"c))
            d = DateTime.Parse(x)
            Return d.ToString(fmt)
        End If
    End Function

    ''' <summary>
    ''' Builds text from a format where doubled letters are placeholders: HH is total hours (mins \
    ''' 60, not wrapped at 24), MM the minutes within the hour, CC those minutes as hundredths of an
    ''' hour, and SS always 00. Other characters are copied. For 135 minutes, HH:MM gives 02:15 and
    ''' HH.CC gives 02.25.
    ''' </summary>
    Private Shared Function ApplyMinutesFormatRule(x As String, c As SE_Rule) As String
        Dim fmt As String = c.ValueList(0).Value.ToString
        ' An empty value counts as 0; any other value must be an integer string, since CInt throws
        ' otherwise.
        Dim mins As Integer = If(x = "", 0, CInt(x))
        Dim result As String = ""
        Dim last As Char = ControlChars.NullChar
        For Each ch As Char In fmt
            ' A placeholder needs the same character twice in a row, case included, so Mm emits
            ' nothing and a lone letter is dropped. Resetting last after each pair lets MMMM emit
            ' two fields.
            If ch = "M" Or ch = "m" Then
                If last = ch Then
                    result &= (mins Mod 60).ToString.PadLeft(2, "0"c)
                    last = ControlChars.NullChar
                Else
                    last = ch
                End If
            ElseIf ch = "H" Or ch = "h" Then
                If last = ch Then
                    result &= (mins \ 60).ToString.PadLeft(2, "0"c)
                    last = ControlChars.NullChar
                Else
                    last = ch
                End If
            ElseIf ch = "C" Or ch = "c" Then
                If last = ch Then
                    result &= ((mins Mod 60) / 60 * 100).ToInt.ToString.PadLeft(2, "0"c)
                    last = ControlChars.NullChar
                Else
                    last = ch
                End If
            ElseIf ch = "S" Or ch = "s" Then
                If last = ch Then
                    result &= "00"
                    last = ControlChars.NullChar
                Else
                    last = ch
                End If
            Else
                result &= CStr(ch)
                last = ch
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps the numbers 0, 1 and 3 to the texts at ValueList positions 0, 1 and 2; any other
    ''' number, including 2, is returned as given. x must parse as a number, or CDbl throws.
    ''' </summary>
    Private Shared Function ApplyValueMapRule(x As String, c As SE_Rule) As String
        If CDbl(x.ToString) = 0 Then
            Return c.ValueList(0).Value.ToString
        ElseIf CDbl(x.ToString) = 1 Then
            Return c.ValueList(1).Value.ToString
        ElseIf CDbl(x.ToString) = 3 Then
            Return c.ValueList(2).Value.ToString
        Else
            Return x
        End If
    End Function

    ''' <summary>
    ''' The include and out-of-period rules ignore x and return the rule's Valid flag as True or
    ''' False text.
    ''' </summary>
    Private Shared Function IncludeInvalidRecordsRule(x As String, c As SE_Rule) As String
        Return c.Valid.ToString
    End Function

    Private Shared Function IncludeGeneratedRecordsRule(x As String, c As SE_Rule) As String
        Return c.Valid.ToString
    End Function

    ''' <summary>
    ''' The loop limit rules ignore x and return their first configured value as text.
    ''' </summary>
    Private Shared Function MinimumLoopsRule(x As String, c As SE_Rule) As String
        Return c.ValueList(0).Value.ToString
    End Function

    Private Shared Function MaximumLoopsRule(x As String, c As SE_Rule) As String
        Return c.ValueList(0).Value.ToString
    End Function

    Private Shared Function AbsenceOutOfPeriodRule(x As String, c As SE_Rule) As String
        Return c.Valid.ToString
    End Function

    ''' <summary>
    ''' The nine ExecuteSumObject functions share one body. When the field has attached sums and
    ''' summing is not skipped, o is replaced by their evaluation, and because o is ByRef the caller
    ''' sees that value too. With SkipSum set, o is returned as text with no rules applied. Unlike
    ''' the instance getters, these leave ExpCounter unchanged.
    ''' </summary>
    Private Shared Function ExecuteSumObject1(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject2(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject3(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject4(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject5(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject6(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject7(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject8(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    Private Shared Function ExecuteSumObject9(ByRef o As Object, u As SmartExportUser, v As SE_Object, SkipSum As Boolean) As String
        If v.AttachSums IsNot Nothing AndAlso Not SkipSum Then
            o = v.AttachSums.Evaluate
        End If
        If SkipSum Then
            Return CStr(o)
        Else
            Return ApplyRules(o, v.Rules, SkipSum)
        End If
    End Function

    ''' <summary>
    ''' Returns the loop data as is; D must be a List(Of Object) or CType throws.
    ''' </summary>
    Private Shared Function FilterPassThrough(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Return CType(D, List(Of Object))
    End Function

    ''' <summary>
    ''' Absence filters take the user from Filters(0) and return whatever FilterAbsencePeriods
    ''' selects from that user's Absences for the given loop.
    ''' </summary>
    Private Shared Function FilterUserAbsences(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(0), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    Private Shared Function FilterRecordAbsences(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(0), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        ' Filters(1) must hold a TS_Record here, or the cast throws.
        Dim rec As TS_Record = CType(Filters(1), TS_Record)
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    Private Shared Function FilterDateAbsences(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(0), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        ' Filters(1) must be convertible by CDate, or this call throws.
        Dim day As Date = CDate(Filters(1))
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    Private Shared Function FilterDayAbsences(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(0), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        Dim day As Date = CDate(Filters(1))
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    Private Shared Function FilterPeriodAbsences(D As Object, filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(filters(0), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        ' This variant reads its date from filters(2), so the list needs at least three items.
        Dim day As Date = CDate(filters(2))
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    ''' <summary>
    ''' Same as FilterUserAbsences, but the user comes from Filters(1) instead of Filters(0).
    ''' </summary>
    Private Shared Function FilterSecondUserAbsences(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(1), SmartExportUser)
        Dim abs As List(Of UserSchedulesEx) = user.Absences
        Return SmartExportMethods.FilterAbsencePeriods(SeLoop, abs, user)
    End Function

    ''' <summary>
    ''' Produces a one-item list holding the user from Filters(0), so the loop data has a single
    ''' row.
    ''' </summary>
    Private Shared Function FilterCurrentUser(D As Object, Filters As List(Of Object), SeLoop As SE_Loop) As List(Of Object)
        Dim user As SmartExportUser = CType(Filters(0), SmartExportUser)
        Return New List(Of Object) From {user}
    End Function

End Class
