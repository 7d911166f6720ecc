''' <summary>
''' The application's folders and settings files (tsglobal.Folder, IniCommands) moved into a folder of
''' the test's own while it runs. At the end the application log, when the test started it, is stopped
''' (its writer is a foreground thread) and everything is put back.
''' </summary>
Public NotInheritable Class AppFolders
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "telvetix-test-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly saved As String() = {tsglobal.Folder.App, tsglobal.Folder.User, tsglobal.Folder.UserLocalLog, tsglobal.Folder.Tmp,
                                          IniCommands.iniPath, IniCommands.UserRoamingSettingsPath}

    Public Sub New()
        tsglobal.Folder.App = Dir & "app" & Path.DirectorySeparatorChar
        tsglobal.Folder.User = Dir & "user" & Path.DirectorySeparatorChar
        tsglobal.Folder.UserLocalLog = Dir & "logs" & Path.DirectorySeparatorChar
        tsglobal.Folder.Tmp = tsglobal.Folder.App & "tmp" & Path.DirectorySeparatorChar
        For Each folder In {tsglobal.Folder.User, tsglobal.Folder.UserLocalLog, tsglobal.Folder.Tmp}
            Directory.CreateDirectory(folder)
        Next
        IniCommands.iniPath = tsglobal.Folder.App & "settings.ini"
        IniCommands.UserRoamingSettingsPath = tsglobal.Folder.User & "mysettings.ini"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If tsglobal.logger IsNot Nothing Then
            tsglobal.logger.Close()
            tsglobal.logger = Nothing
        End If
        tsglobal.Folder.App = saved(0)
        tsglobal.Folder.User = saved(1)
        tsglobal.Folder.UserLocalLog = saved(2)
        tsglobal.Folder.Tmp = saved(3)
        IniCommands.iniPath = saved(4)
        IniCommands.UserRoamingSettingsPath = saved(5)
        Directory.Delete(Dir, True)
    End Sub
End Class
