''' <summary>
''' Builds minimal placeholder departments or users that carry only an id. For users, the number
''' falls back to the database id when num is not positive, and any other type returns Nothing.
''' </summary>
Public Module telvetix_IUserDept

    Public Function NewIUserDept(type As UserDeptType, Optional id As Integer = 0, Optional num As Integer = 0) As IUserDept
        Select Case type
            Case UserDeptType.Dept
                Dim dpt = New TS_Department With {.IdDept = id}
                dpt.IsMinimal = True
                Return dpt
            Case UserDeptType.User
                Dim usr = New TS_User With {.idUser_db = id}
                If num > 0 Then usr.idUser = num Else usr.idUser = id
                usr.IsMinimal = True
                Return usr
            Case Else
                Return Nothing
        End Select
    End Function

End Module
