Imports System.Diagnostics
Imports System.Threading

Public Class MainProgramTests

    ''' <summary>
    ''' TimeStudio_main.exe started as the Launcher starts it (its arguments, and the Launcher's own
    ''' debug ones passed on), on a database holding the base schema of an installation, named in the
    ''' machine-wide settings INI; an OS user of its own (HOME).
    ''' </summary>
    <Fact>
    Public Sub Started_UpgradesTheBaseSchema_AsksTheLicenceService_AndEndsOnTheLaunchersShutdown()
        Dim ini As String = IniCommands.iniPath
        ' The machine-wide INI is saved byte for byte, or as Nothing when it is absent, so the
        ' finally block can restore or delete it.
        Dim before As Byte() = If(File.Exists(ini), File.ReadAllBytes(ini), Nothing)
        Dim home As String = Path.Combine(Path.GetTempPath(), "main-test-" & Guid.NewGuid().ToString("N"))
        Using web As New WebStandIn, db As New TestDatabase("base")
            IniCommands.Write("database", "Addr", "127.0.0.1", ini)
            IniCommands.Write("database", "Name", db.Name, ini)
            ' A shutdown value of 0 lets the program keep running; it is set to 1 later to end it.
            IniCommands.Write("launcher", "shutdown", "0", ini)
            Dim psi As New ProcessStartInfo(Path.Combine(TestDatabase.Root, "003_telvetix", "TimeStudio_main", "bin", "Release", "net48", "TimeStudio_main.exe"),
                                            "-launch -online " & String.Join(" ", web.Arguments)) With {.UseShellExecute = False}
            ' A fresh HOME directory gives the process a user profile of its own, which is removed
            ' at the end.
            psi.EnvironmentVariables("HOME") = home
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            psi.EnvironmentVariables("Username") = Environment.UserName
            Dim main As Process = Process.Start(psi)
            Try
                Dim version As Integer = CInt(TestDatabase.App.GetVersion(True))
                ' The upgrade is done when the highest version in ts_updates with Extra = 0
                ' reaches the version the test assembly reports. The wait allows up to 90 seconds.
                Assert.True(SpinWait.SpinUntil(Function() ToolKit.mysql.Scalar(Of Integer)("SELECT IFNULL(MAX(Ver), 0) FROM ts_updates WHERE Extra = 0") = version, 90000))
                Assert.True(web.Received("check_modules"))
                Assert.False(main.HasExited)

                IniCommands.Write("launcher", "shutdown", "1", ini)
                ' Setting shutdown to 1 must end the process within 30 seconds with exit code 0.
                Assert.True(main.WaitForExit(30000))
                Assert.Equal(0, main.ExitCode)
            Finally
                If Not main.HasExited Then main.Kill()
                If before Is Nothing Then File.Delete(ini) Else File.WriteAllBytes(ini, before)
                If Directory.Exists(home) Then Directory.Delete(home, True)
            End Try
        End Using
    End Sub
End Class
