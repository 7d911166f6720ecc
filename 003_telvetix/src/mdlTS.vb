''' <summary>
''' Queries shared by the trees, the users and the calculation engine.
''' </summary>
Public Module mdlTS

    ''' <summary>
    ''' The query of the clock records of a user, or of a department and the departments below it,
    ''' between two dates (CModule's QueryBuilder.Helper_GetRecordsQuery). The dates are not written
    ''' into the text: the query binds @StartDate and @EndDate, which the caller passes in that order.
    ''' </summary>
    Public Function Helper_GetRecordsQuery(ISel As IUserDept, PeriodStart As Date, PeriodEnd As Date, Selection As RecordDirections, ExtraData As RecordExtraInformation) As String
        Return CModule.Classes.Database.QueryBuilder.Helper_GetRecordsQuery(DirectCast(ISel, CModule.Interfaces.IUserDept), Selection, ExtraData)
    End Function

End Module
