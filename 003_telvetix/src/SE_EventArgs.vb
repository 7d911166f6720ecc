''' <summary>
''' Event argument types that report a counter change with its step, and a finish with its state and
''' final counter.
''' </summary>
Public Class CounterChangedEventArgs
    Inherits EventArgs
    Public Increment As Integer
    Public Counter As Integer
End Class
Public Class SEFinishedEventArgs
    Inherits EventArgs
    Public Counter As Integer
    Public ExitState As FinishState
    Public Sub New(FS As FinishState, Counter As Integer)
        Me.Counter = Counter
        ExitState = FS
    End Sub
End Class
