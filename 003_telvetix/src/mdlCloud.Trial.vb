Imports ToolKit
Imports CModule

Partial Public Module mdlCloud

    Public Class ts_web_trial
        Public trl_id As Int32 = 0
        Public trl_cod_prod As String
        Public trl_acc_id As Int32 = 0
        Public trl_acc_cod As String
        Public trl_start_date As Date?
        Public trl_expire_date As Date?
        Public trl_today As Date = Today
        Public trl_last_start As Date?
        Public trl_days_left As Int32?

        ''' <summary>
        ''' These computed properties are marked JsonIgnore, so only the trl_ fields travel in JSON.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore> Public ReadOnly Property Started As Boolean
            Get
                Return Not IsNothing(trl_start_date)
            End Get
        End Property

        <Newtonsoft.Json.JsonIgnore> Public ReadOnly Property Expired As Boolean
            Get
                ' Reads the stored trl_days_left, not DaysLeft. A negative value gives True, while
                ' a missing value makes the comparison Nothing, which GetValueOrDefault turns into
                ' False.
                Return (trl_days_left < 0).GetValueOrDefault
            End Get
        End Property

        <Newtonsoft.Json.JsonIgnore> Public ReadOnly Property DaysDone As Int32
            Get
                Return 1 + Math.Abs(extensions.ToInt(ToolKit.common.DateDiff(ToolKit.DateInterval.Day, trl_start_date.Value, trl_today, False)))
            End Get
        End Property

        <Newtonsoft.Json.JsonIgnore> Public ReadOnly Property DaysLeft As Int32
            Get
                ' DaysDone reads trl_start_date.Value, so the Started check must come first.
                If Not Started Then Return 0
                Return GetMaxDays - DaysDone
            End Get
        End Property

        <Newtonsoft.Json.JsonIgnore> Public ReadOnly Property GetMaxDays As Int32
            Get
                Dim retval As Int32 = 0
                Try
                    If Not IsNothing(trl_start_date) AndAlso Not IsNothing(trl_expire_date) Then
                        ' Counts both ends: a trial whose expiry is nine days after its start
                        ' gives 10. If it started three days before trl_today, DaysDone is 4 and
                        ' DaysLeft is 6. Math.Abs makes the order of the two dates irrelevant.
                        retval = 1 + Math.Abs(extensions.ToInt(ToolKit.common.DateDiff(ToolKit.DateInterval.Day, trl_expire_date.Value, trl_start_date.Value, False)))
                    End If
                Catch ex As Exception
                    tsglobal.WriteLog("Ex[GetMaxDays()]: " & ex.Message, False)
                End Try
                Return retval
            End Get
        End Property

    End Class

End Module
