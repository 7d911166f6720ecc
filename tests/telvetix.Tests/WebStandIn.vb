Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' The web stand-in (stubs/WebServer) for one test, its state in a folder of its own. The
''' application reaches it through the code's own debug argument host_cloud, with nomods so that
''' the debug run opens no licence gate; the arguments are put back at the end.
''' </summary>
Public NotInheritable Class WebStandIn
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "webstandin-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Host As String
    Private ReadOnly server As Process
    Private ReadOnly savedArgs As String() = TestDatabase.App.Args

    Public Sub New()
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" --root ""{1}"" --port 0", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServer.exe"), Root)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        server = Process.Start(psi)
        Dim line As String = server.StandardOutput.ReadLine()
        Host = line.Substring(line.IndexOf("http")).TrimEnd("/"c)
        Arguments = {"-debug", "-nomods", "-host_cloud", Host}
        TestDatabase.App.Debug = True
        TestDatabase.App.Args = Arguments
    End Sub

    ''' <summary>
    ''' The debug arguments that lead the application here.
    ''' </summary>
    Public ReadOnly Arguments As String()

    ''' <summary>
    ''' Whether a request of the command cmd holding the text arrived; the stand-in logs a request
    ''' once it has answered it, so this waits a little for it.
    ''' </summary>
    Public Function Received(cmd As String, Optional holding As String = "") As Boolean
        Return SpinWait.SpinUntil(Function() Requests.Any(Function(r) r.Contains(String.Format("""cmd"":""{0}""", cmd)) AndAlso r.Contains(holding)), 5000)
    End Function

    ''' <summary>
    ''' The decrypted texts of the requests received.
    ''' </summary>
    Public ReadOnly Property Requests As String()
        Get
            Dim log As String = Path.Combine(Root, "requests.log")
            If Not File.Exists(log) Then Return {}
            Return File.ReadAllLines(log).Select(Function(l) CStr(Newtonsoft.Json.Linq.JObject.Parse(l)("text"))).ToArray()
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        TestDatabase.App.Debug = False
        TestDatabase.App.Args = savedArgs
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class
