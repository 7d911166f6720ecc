Public Class SmartExportUser
    Public User As TS_User
    Public Calanders As New List(Of TS_Calendar)
    Public Absences As New List(Of mdlData.UserSchedulesEx)
    Public Records As New List(Of TS_Record)
    Public CalculatedDays As List(Of TS_CalcPeriodDay)
    Public CalculatedDaysInPeriod As List(Of TS_CalcPeriodDay)
    Public RawRecords As New List(Of TS_Record)

    Private DtDepartments As New DataTable
    Private IsDepartmentsLoaded As Boolean = False
    ''' <summary>
    ''' Departments load once per instance, on the first lookup. An unknown Id returns "".
    ''' </summary>
    Public Function GetDepartmentName(Id As Integer) As String
        If Not IsDepartmentsLoaded Then
            DtDepartments = GetDepartments()
            ' The flag is set only after the load returns, so a failed load is tried again on the
            ' next call.
            IsDepartmentsLoaded = True
        End If
        For Each DRow As DataRow In DtDepartments.Rows
            If DRow.Field(Of Integer)("idDept") = Id Then
                Return DRow.Field(Of String)("deptName")
            End If
        Next
        Return ""
    End Function
    Private Function GetDepartments() As DataTable
        Return ToolKit.mysql.FillDT("SELECT * FROM ts_depts")
    End Function
End Class
