''' <summary>
''' The application object after the program's start has initialised it (log, languages, context),
''' as the screens find it. The start reads the user's language from a settings file of its own here,
''' so that the suite keeps the fixture's en-US whatever the machine's user chose.
''' </summary>
Public NotInheritable Class StartedApp
    Private Shared started As Boolean

    Public Shared Sub Ensure()
        If started Then Return
        Dim app As TS_Application = TestDatabase.App
        Dim userSettings As String = IniCommands.UserRoamingSettingsPath
        IniCommands.UserRoamingSettingsPath = Path.GetTempFileName()
        Try
            IniCommands.Write("main", "Culture", "en-US", IniCommands.UserRoamingSettingsPath)
            Assert.True(app.Inizializza())
        Finally
            File.Delete(IniCommands.UserRoamingSettingsPath)
            IniCommands.UserRoamingSettingsPath = userSettings
        End Try
        started = True
    End Sub
End Class
