''' <summary>
''' The profile signed in to the application: its id and name.
''' </summary>
Public Class TS_Profile
    Public id As Integer = 0
    Public name As String = ""

    Public Sub New()
    End Sub

    Public Sub New(id As Integer, name As String)
        Me.id = id
        Me.name = name
    End Sub
End Class
