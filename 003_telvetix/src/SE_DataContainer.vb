''' <summary>
''' Carries the data of one loop step, together with an optional link to its SE_Loop.
''' </summary>
Public Class SE_DataContainer
    Public LoopNumber As Integer
    Public DataFilter As List(Of LoopType)
    Public DataType As LoopType
    Public OtherLoopData As List(Of Object)
    Public LoopData As Object
    Public LinkToLoop As SE_Loop
    Public Sub New()

    End Sub
    Public Sub LinkLoop(ByRef Sel As SE_Loop)
        LinkToLoop = Sel
    End Sub
    ''' <summary>
    ''' Builds a new list on each call, with the OtherLoopData items first and LoopData always last,
    ''' even when it is Nothing.
    ''' </summary>
    Public ReadOnly Property PointerData As List(Of Object)
        Get
            Dim Lst As New List(Of Object)
            If OtherLoopData IsNot Nothing Then
                Lst.AddRange(OtherLoopData)
            End If
            Lst.Add(LoopData)
            Return Lst
        End Get

    End Property
End Class
