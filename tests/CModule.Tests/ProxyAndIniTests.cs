/*
 * Covers reading and writing ini files through IniCommands, the round trip of ts_proxy settings
 * through an ini file, and ts_proxy's HTTP test against a local web server. WebStandIn starts that
 * server as a separate process under mono on a port it picks, reads its address from the first
 * line the process prints, and kills the process on Dispose.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using Xunit;

namespace CModule.Tests
{
    public class IniCommandsTests
    {
        /// <summary>
        /// A path under a folder that does not exist yet; xUnit creates the class anew for each
        /// fact, so every fact gets its own file.
        /// </summary>
        readonly string ini = Path.Combine(Path.GetTempPath(), "ini-" + Guid.NewGuid().ToString("N"), "sub", "a.ini");

        [Fact]
        public void Read_GivesTheDefault_WhenFileSectionOrKeyIsMissing()
        {
            // Before anything is written the file is missing, so the int default comes back.
            Assert.Equal(7, IniCommands.Read("s", "k", 7, ini));
            // With the file and section present, the next reads miss only a section or only a key.
            IniCommands.Write("s", "k", "v", ini);
            Assert.Equal("d", IniCommands.Read("other", "k", "d", ini));
            Assert.Equal("d", IniCommands.Read("s", "other", "d", ini));
        }

        [Fact]
        public void Write_CreatesTheFolder_UpdatesInPlace_AndKeepsSectionsApart()
        {
            IniCommands.Write("proxy", "Mode", "1", ini);
            IniCommands.Write("launcher", "shutdown", "1", ini);
            IniCommands.Write("proxy", "Port", "8080", ini);
            // Section and key match case-insensitively: the existing "[proxy]" header stays, and
            // the Mode line is replaced in place by the new "mode=2".
            IniCommands.Write("PROXY", "mode", "2", ini);
            // "Port" was added inside the proxy section, ahead of "[launcher]", while "[launcher]"
            // was appended as a new section.
            Assert.Equal(new[] { "[proxy]", "mode=2", "Port=8080", "[launcher]", "shutdown=1" }, File.ReadAllLines(ini));
            Assert.Equal("2", IniCommands.Read("Proxy", "MODE", "", ini));
        }
    }

    public class ProxyTests
    {
        [Fact]
        public void SetIni_FromIni_RoundTrip_WithThePasswordEncrypted()
        {
            string ini = Path.Combine(Path.GetTempPath(), "proxy-" + Guid.NewGuid().ToString("N") + ".ini");
            // The final true is what BypassProxyOnLocal reads back below.
            var p = new ts_proxy(ts_proxy_mode.manual, "http://proxy.example", 3129, ts_proxy_credentials.manual,
                new NetworkCredential("user", "secret"), true);
            p.set_ini(ini);

            // The password is not written as plain text, yet from_ini returns it below.
            Assert.DoesNotContain("secret", File.ReadAllText(ini));
            var back = ts_proxy.from_ini(ini);
            Assert.Equal(ts_proxy_mode.manual, back.mode);
            Assert.Equal("http://proxy.example", back.url);
            Assert.Equal(3129, back.port);
            Assert.Equal(ts_proxy_credentials.manual, back.credentials_mode);
            Assert.Equal("user", back.user);
            Assert.Equal("secret", back.pass);
            Assert.True(back.BypassProxyOnLocal);
            // Proxy.Address joins the stored url and port.
            Assert.Equal(new Uri("http://proxy.example:3129/"), back.Proxy.Address);
        }

        [Fact]
        public void TestHttp_TrueWhenTheServiceAnswers_FalseOnAnHttpFailureOrNoServer()
        {
            using (var server = new WebStandIn())
            {
                Assert.True(new ts_proxy().test_http(server.Url + "/services/testproxy.php"));
                // Both the parameterless ts_proxy and the ie mode reach the local server.
                Assert.True(new ts_proxy(ts_proxy_mode.ie).test_http(server.Url + "/services/testproxy.php"));
                // A path the server does not serve counts as a failure.
                Assert.False(new ts_proxy().test_http(server.Url + "/services/unknown.php"));
                // Nothing listens on port 1 of the loopback address, so the connection fails.
                Assert.False(new ts_proxy().test_http("http://127.0.0.1:1/services/testproxy.php"));
            }
        }
    }

    /// <summary>
    /// The web stand-in (stubs/WebServer) on a free port, with its state in a temporary folder.
    /// </summary>
    public sealed class WebStandIn : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "web-" + Guid.NewGuid().ToString("N"));
        readonly Process process;
        public readonly string Url;

        public WebStandIn()
        {
            // Port 0 lets the server choose a free port; output is redirected so its first line
            // can be read.
            process = Process.Start(new ProcessStartInfo("mono",
                $"\"{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebServer.exe")}\" --root \"{Root}\" --port 0")
            { UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the server prints its first line.
            string line = process.StandardOutput.ReadLine();
            // Keeps everything from the first "http" on and drops a trailing slash, so callers
            // append "/services/..." paths.
            Url = line.Substring(line.IndexOf("http")).TrimEnd('/');
        }

        public void Dispose()
        {
            process.Kill();
        }
    }
}
