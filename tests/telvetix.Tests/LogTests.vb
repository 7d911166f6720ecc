Imports System.Text.RegularExpressions
Imports System.Threading

Public Class LogTests

    <Fact>
    Public Sub ApplicationLog_WritesEachLineOnceWithItsTime_InTheUsersLogFolder()
        StartedApp.Ensure()
        Dim log As TS_Log = TestDatabase.App.Log
        Dim file As String = tsglobal.Folder.UserLocalLog & log.current_log_file
        Assert.StartsWith(mdlComune.Logger_Prefix & "_log_", log.current_log_file)
        Dim mark As String = Guid.NewGuid().ToString("N")

        log.Write("first " & mark)
        tsglobal.WriteLog("second " & mark)

        Dim lines As String() = {}
        Assert.True(SpinWait.SpinUntil(Function()
                                           lines = IO.File.ReadAllLines(file)
                                           Return lines.Any(Function(l) l.EndsWith("second " & mark))
                                       End Function, 5000))
        Dim at As Integer = Array.FindIndex(lines, Function(l) l.EndsWith(": first " & mark))
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d: first " & mark & "$", lines(at))
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d: second " & mark & "$", lines(at + 1))
        Assert.DoesNotContain("", lines)
    End Sub

End Class
