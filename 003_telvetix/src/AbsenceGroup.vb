''' <summary>
''' Groups a list of mdlData.UserSchedulesEx_Record entries into one object.
''' </summary>
Public Class AbsenceGroup
    Public Absences As New List(Of mdlData.UserSchedulesEx_Record)

End Class
