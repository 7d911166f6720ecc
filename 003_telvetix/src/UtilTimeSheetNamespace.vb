Namespace UtilTimeSheetNamespace
    ''' <summary>
    ''' The time sheet of the presence views.
    ''' </summary>
    Public Class MY_TimeSheetClass
        ''' <summary>
        ''' What a presence row stands for; the views keep it in the Tag of the row's type cell
        ''' (column 3), where 0 means untagged and sorts as LoginAziendale.
        ''' </summary>
        Public Enum CodeType
            ''' <summary>
            ''' A record of the company's clocking devices.
            ''' </summary>
            LoginAziendale = 1
        End Enum
    End Class
End Namespace
