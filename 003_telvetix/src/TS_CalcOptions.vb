''' <summary>
''' Options one calculation runs with: the maximum and minimum gap between paired punches, the
''' rounding rule and the night band. A new instance takes the global settings (APP.TimeSettings
''' and APP.DayNight); LoadRule then puts a user's or department's rounding rule in place of the
''' global one. Values are minutes.
''' </summary>
Public Class TS_CalcOptions
    ''' <summary>
    ''' Longest gap between an entrance and its exit; a later exit does not close the entrance.
    ''' </summary>
    Public MaxServiceFallOffMinutes As Integer
    ''' <summary>
    ''' Shortest gap between two punches of one day; a closer punch is dropped.
    ''' </summary>
    Public MinTimeBetweenRecordsMinutes As Integer

    ''' <summary>Increment and round-up threshold for ordinary time.</summary>
    Public Rounding As Integer
    Public RoundingOver As Integer
    ''' <summary>Increment and round-up threshold for overtime.</summary>
    Public RoundingOverTime As Integer
    Public RoundingOverTimeOver As Integer
    ''' <summary>Increment and round-up threshold for entrance punches.</summary>
    Public RoundingIn As Integer
    Public RoundingIn_Over As Integer
    ''' <summary>Increment and round-up threshold for exit punches.</summary>
    Public RoundingOut As Integer
    Public RoundingOut_Over As Integer
    ''' <summary>How a rounded total is shared between its day and night parts.</summary>
    Public RoundingCompensation As TS_TimeSettings.RoundingRuleCompensation

    ''' <summary>Whether night hours are counted apart, and the band they cover.</summary>
    Public NightActive As Boolean
    Public NightStart As TimeSpan
    Public NightEnd As TimeSpan

    Public Sub New()
        Dim DayNight As TS_DayNight = If(APP IsNot Nothing AndAlso APP.DayNight IsNot Nothing, APP.DayNight, New TS_DayNight)
        NightActive = DayNight.Active
        NightStart = DayNight.NightStart
        NightEnd = DayNight.NightEnd
        LoadRule(Nothing)
    End Sub

    ''' <summary>
    ''' Takes the rounding values of Rule, decoded by TS_TimeSettings.Load_Rounding; a part the
    ''' rule leaves empty comes from the global settings. With no rule, or one not stored, the global
    ''' settings apply. The gaps between punches always come from the global settings.
    ''' </summary>
    Public Sub LoadRule(ByVal Rule As TS_Rule)
        Dim GlobalSettings As TS_TimeSettings = If(APP IsNot Nothing AndAlso APP.TimeSettings IsNot Nothing, APP.TimeSettings, New TS_TimeSettings)
        Dim Settings As TS_TimeSettings = GlobalSettings
        If Rule IsNot Nothing AndAlso Rule.exist Then
            Settings = New TS_TimeSettings(Rule.subject_id, CType(Rule.subject_type, UserDeptType))
            Settings.Load_Rounding(Rule, GlobalSettings)
        End If

        MaxServiceFallOffMinutes = GlobalSettings.MaxTimeBetweenRecords
        MinTimeBetweenRecordsMinutes = GlobalSettings.MinTimeBetweenRecords

        Rounding = Settings.Round
        RoundingOver = Settings.RoundOver
        ' OT_Round and OT_RoundOver give the special overtime values only where they may be used.
        RoundingOverTime = Settings.OT_Round
        RoundingOverTimeOver = Settings.OT_RoundOver
        RoundingIn = Settings.RoundIn
        RoundingIn_Over = Settings.RoundIn_Over
        RoundingOut = Settings.RoundOut
        RoundingOut_Over = Settings.RoundOut_Over
        RoundingCompensation = GlobalSettings.RoundingCompensation
    End Sub
End Class
