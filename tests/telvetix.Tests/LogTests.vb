Imports System.Threading

Public Class LogTests

    <Fact>
    Public Sub ApplicationLog_WritesEachLineOnceWithItsTime_InTheUsersLogFolder()
        Using started As New StartedApp
            Dim log As TS_Log = started.App.Log
            Dim file As String = tsglobal.Folder.UserLocalLog & log.current_log_file
            Assert.StartsWith(mdlComune.Logger_Prefix & "_log_", log.current_log_file)

            log.Write("first")
            ' One line goes through the log object and one through the global helper. Both end up
            ' in the same file, in that order.
            tsglobal.WriteLog("second")

            Dim lines As String() = {}
            ' The file is read again for up to five seconds until the second line shows, because
            ' the write may land later than the call returns.
            Assert.True(SpinWait.SpinUntil(Function()
                                               ' read as an editor does, leaving the writer its appends
                                               Using reader As New IO.StreamReader(New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                                                   Dim read As New List(Of String)
                                                   Do Until reader.EndOfStream : read.Add(reader.ReadLine()) : Loop
                                                   lines = read.ToArray()
                                               End Using
                                               Return lines.Any(Function(l) l.EndsWith(": second"))
                                           End Function, 5000))
            Dim at As Integer = Array.FindIndex(lines, Function(l) l.EndsWith(": first"))
            ' Each line is the time as yyyy-MM-dd HH:mm:ss, then a colon and a space, then the
            ' text. The second line comes right after the first.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d: first$", lines(at))
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d: second$", lines(at + 1))
            ' Neither write leaves an empty line in the file.
            Assert.DoesNotContain("", lines)
        End Using
    End Sub

End Class
