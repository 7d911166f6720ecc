''' <summary>
''' The application object after the program's start has initialised it (log, languages, context),
''' as the screens find it.
''' </summary>
Public NotInheritable Class StartedApp
    Private Shared started As Boolean

    Public Shared Sub Ensure()
        If started Then Return
        Assert.True(TestDatabase.App.Inizializza())
        started = True
    End Sub
End Class
