''' <summary>
''' The application object after the program's start (Inizializza: log, languages, context), as the
''' screens find it, in folders of the test's own (AppFolders) and in the fixture's language.
''' </summary>
Public NotInheritable Class StartedApp
    Implements IDisposable

    Private ReadOnly folders As New AppFolders
    Public ReadOnly App As TS_Application = TestDatabase.App

    Public Sub New()
        IniCommands.Write("main", "Culture", "en-US", IniCommands.UserRoamingSettingsPath)
        Assert.True(App.Inizializza())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        folders.Dispose()
    End Sub
End Class
