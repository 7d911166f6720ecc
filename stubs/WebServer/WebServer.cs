// Stand-in for the product's web side: the update server (hash list, installation and utility files),
// the proxy test URL, the licence service (it always refuses), the mail service, the SmartAccess cloud
// (account, session, what the client pushes, the punches and absences made on the cloud, the cloud
// profiles; a test seeds the cloud's side in sa/*.json), and also an HTTP proxy
// for the clients' proxy settings. One small HTTP server on 127.0.0.1 that speaks the encrypted POST of
// the project's SecureReq (ToolKit.WebCommBase) with the code's placeholder keys. Its state lives in the
// folder given by --root; every request is logged there.
//
//   mono WebServer.exe --root DIR --port N [--stdin-exit]
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace WebServer
{
    class Call
    {
        public Stream Stream;
        public string Method;
        public string Path;
        public NameValueCollection Query;
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public string Text;     // decrypted request text of a secure POST, else null
        public bool Proxied;    // the request line held an absolute URL (sent to us as a proxy)
        public int Status;
    }

    static class Program
    {
        static string Root;
        static readonly object LogLock = new object();

        // The placeholder key pairs in the code (Crypt_key, Crypt_iv); a null IV means a random IV
        // travels in front of the ciphertext.
        static readonly string[][] KeyPairs =
        {
            new[] { "CRYPT_KEY_PLACEHOLDER", "CRYPT_IV_PLACEHOLDER" },  // ts_proxy.test_http (Launcher, proxy dialog)
            new[] { "YOUR_CRYPT_KEY_HERE", null },                       // mdlCloud sa_request.go
            new[] { "YOUR_CRYPT_KEY", "YOUR_CRYPT_IV" },                 // TS_User UpdateLog.Send
            new[] { "", null },                                          // mdlCloud ts_web_send_mail.Send (no key set)
        };

        // Encrypted POST endpoints: request text in, reply text out.
        static readonly Dictionary<string, Func<Call, string>> SecurePosts =
            new Dictionary<string, Func<Call, string>>(StringComparer.OrdinalIgnoreCase)
            {
                ["/services/testproxy.php"] = c => "1",
                ["/TimeStudio/files/hashlist.php"] = HashList,
                ["/services/sa_sync.php"] = SaSync,
                ["/services/send_email.php"] = SendEmail,
            };

        // Commands of services/sa_sync.php by the "cmd" of the request (sr_generic_request: {cmd, params}).
        static readonly Dictionary<string, Func<Call, JObject, string>> SaSyncCommands =
            new Dictionary<string, Func<Call, JObject, string>>(StringComparer.OrdinalIgnoreCase)
            {
                // The licence service always refuses: no list of licences (ModuleValidationController),
                ["check_modules"] = (c, req) => "0",
                // no activation ("1" accepts a key),
                ["activate_key"] = (c, req) => "0",
                // and no database is the account's main one (OnlineCheckResponseCode.DbInvalid).
                ["check_db_sign"] = (c, req) => "2",

                // The SmartAccess cloud (TS_SmartAccess, TS_Account, mdlCloud), kept in sa/*.json.
                ["check_account_state"] = (c, req) => Account(req)?.ToString(Formatting.None) ?? "",
                ["start_ts_connection"] = StartSession,
                ["refresh_ts_connection"] = (c, req) => new JObject { ["session_valid"] = ValidSession(req), ["session_token"] = (string)req["params"]["session_key"] }.ToString(Formatting.None),
                ["stop_ts_connection"] = (c, req) => ValidSession(req) && Delete("session") ? "1" : "0",
                ["set_workcodes"] = (c, req) => Keep(req, "workcodes"),
                ["push_dept_tree"] = (c, req) => Keep(req, "dept_tree"),
                ["set_ts_access_profiles"] = (c, req) => Keep(req, "access_profiles"),
                ["get_environment_hashs"] = (c, req) => new JObject(new[] { "workcodes", "dept_tree", "access_profiles" }
                    .Where(n => State(n) != null).Select(n => new JProperty(n + "_hash", State(n)[n + "_hash"]))).ToString(Formatting.None),
                // the punches made on the cloud, until the client clears them
                ["get_records"] = (c, req) => (State("records") ?? new JArray()).ToString(Formatting.None),
                ["clear_records"] = (c, req) => Delete("records") ? "1" : "0",
                // the absences asked for on the cloud that the client has not synced back yet
                ["get_absences"] = (c, req) => new JArray(((JArray)State("absences") ?? new JArray()).Where(a => a["synced"] == null)).ToString(Formatting.None),
                ["sync_absence"] = SyncAbsence,
                ["set_profile"] = (c, req) => SetProfiles(req["params"]["profile"]),
                ["set_profiles"] = (c, req) => SetProfiles(req["params"]["profiles"]),
            };

        // GET endpoints by path prefix.
        static readonly Dictionary<string, Action<Call>> Gets =
            new Dictionary<string, Action<Call>>(StringComparer.OrdinalIgnoreCase)
            {
                ["/TimeStudio/files/"] = ServeFile,
            };

        static int Main(string[] args)
        {
            int port = 0;
            bool stdinExit = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--root": Root = Path.GetFullPath(args[++i]); break;
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--stdin-exit": stdinExit = true; break;
                    default: Console.Error.WriteLine("unknown argument " + args[i]); return 2;
                }
            }
            if (Root == null) { Console.Error.WriteLine("--root DIR is required"); return 2; }
            Directory.CreateDirectory(Root);

            // A plain socket rather than HttpListener: HttpListener refuses a request whose host is not the
            // prefix's host, and a proxied request names the host it wants (never a loopback one, which
            // WebProxy does not send through a proxy).
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            port = ((IPEndPoint)listener.LocalEndpoint).Port;

            File.WriteAllText(Path.Combine(Root, "port"), port.ToString());
            Console.WriteLine("listening http://127.0.0.1:" + port + "/");
            Console.Out.Flush();

            if (stdinExit)
            {
                new Thread(() => { while (Console.In.ReadLine() != null) { } Environment.Exit(0); }) { IsBackground = true }.Start();
            }

            while (true)
            {
                var client = listener.AcceptTcpClient();
                ThreadPool.QueueUserWorkItem(_ => { using (client) Handle(client.GetStream()); });
            }
        }

        // One request a connection (the reply says Connection: close).
        static void Handle(Stream stream)
        {
            var call = new Call { Stream = stream };
            try
            {
                var line = ReadLine(stream);
                if (string.IsNullOrEmpty(line)) return;
                var parts = line.Split(' ');
                call.Method = parts[0];
                string target = parts[1];
                for (var h = ReadLine(stream); !string.IsNullOrEmpty(h); h = ReadLine(stream))
                {
                    int colon = h.IndexOf(':');
                    if (colon > 0) call.Headers[h.Substring(0, colon).Trim()] = h.Substring(colon + 1).Trim();
                }
                call.Proxied = target.StartsWith("http://", StringComparison.OrdinalIgnoreCase);
                var url = new Uri(call.Proxied ? target : "http://127.0.0.1" + target);
                call.Path = Uri.UnescapeDataString(url.AbsolutePath);
                call.Query = ParseForm(url.Query.TrimStart('?'));

                if (call.Headers.TryGetValue("Expect", out var expect) && expect.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
                    Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                call.Headers.TryGetValue("Content-Length", out var length);
                var body = new byte[length == null ? 0 : int.Parse(length)];
                for (int n = 0, r; n < body.Length; n += r)
                    if ((r = stream.Read(body, n, body.Length - n)) == 0) throw new EndOfStreamException();

                if (call.Method == "POST" && SecurePosts.TryGetValue(call.Path, out var secure))
                {
                    var form = ParseForm(Encoding.UTF8.GetString(body));
                    // base64 has no spaces: a '+' sent unescaped comes back as a space
                    var data = Convert.FromBase64String((form["data"] ?? "").Replace(' ', '+'));
                    string[] pair = null;
                    foreach (var p in KeyPairs)
                    {
                        call.Text = Decrypt(data, p[0], p[1]);
                        if (call.Text != null) { pair = p; break; }
                    }
                    if (pair == null)
                        Reply(call, 400, "no key decrypts the request");
                    else
                        Reply(call, 200, Encrypt(secure(call), pair[0], pair[1]));
                }
                else if (call.Method == "GET" && Gets.Keys.FirstOrDefault(k => call.Path.StartsWith(k, StringComparison.OrdinalIgnoreCase)) is string prefix)
                {
                    Gets[prefix](call);
                }
                else
                {
                    Reply(call, 404, "not found");
                }
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(call.Path + ": " + ex);
                try { Reply(call, 500, ex.Message); } catch { }
            }
            if (call.Path != null) Log(call);
        }

        static string ReadLine(Stream stream)
        {
            var sb = new StringBuilder();
            for (int b = stream.ReadByte(); b >= 0 && b != '\n'; b = stream.ReadByte())
                if (b != '\r') sb.Append((char)b);
            return sb.ToString();
        }

        static void Write(Stream stream, string text)
        {
            var bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        static void Head(Call call, int status, long length, string contentType, string extraHeaders = "")
        {
            call.Status = status;
            string reason = status == 200 ? "OK" : status == 400 ? "Bad Request" : status == 404 ? "Not Found" : "Internal Server Error";
            Write(call.Stream, "HTTP/1.1 " + status + " " + reason + "\r\nContent-Type: " + contentType +
                "\r\nContent-Length: " + length + "\r\nConnection: close\r\n" + extraHeaders + "\r\n");
        }

        static void Reply(Call call, int status, string text, string extraHeaders = "")
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            Head(call, status, bytes.Length, "text/plain; charset=utf-8", extraHeaders);
            call.Stream.Write(bytes, 0, bytes.Length);
        }

        static void Log(Call call)
        {
            var query = new JObject();
            foreach (string k in call.Query.AllKeys)
                query[k ?? ""] = call.Query[k];
            lock (LogLock)
            {
                var line = new JObject
                {
                    ["time"] = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fff"),
                    ["method"] = call.Method,
                    ["path"] = call.Path,
                    ["proxied"] = call.Proxied,
                    ["query"] = query,
                    ["text"] = call.Text,
                    ["status"] = call.Status,
                }.ToString(Formatting.None);
                File.AppendAllText(Path.Combine(Root, "requests.log"), line + "\n");
            }
        }

        static NameValueCollection ParseForm(string body)
        {
            var form = new NameValueCollection();
            foreach (var part in body.Split('&'))
            {
                if (part.Length == 0) continue;
                int eq = part.IndexOf('=');
                string name = eq < 0 ? part : part.Substring(0, eq);
                string value = eq < 0 ? "" : part.Substring(eq + 1);
                form.Add(WebUtility.UrlDecode(name), WebUtility.UrlDecode(value));
            }
            return form;
        }

        // SecureReq's scheme: AES-256-CBC, PKCS7; key = SHA256(key); IV = MD5(iv), or random and sent first.
        static Aes MakeAes(string key)
        {
            var aes = Aes.Create();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            using (var sha = SHA256.Create())
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
            return aes;
        }

        static byte[] FixedIv(string iv)
        {
            using (var md5 = MD5.Create())
                return md5.ComputeHash(Encoding.UTF8.GetBytes(iv));
        }

        // The request text, or null when this key pair does not give valid padding and UTF-8.
        static string Decrypt(byte[] data, string key, string iv)
        {
            int skip = string.IsNullOrEmpty(iv) ? 16 : 0;
            if (data.Length - skip < 16 || (data.Length - skip) % 16 != 0) return null;
            using (var aes = MakeAes(key))
            {
                aes.IV = skip > 0 ? data.Take(16).ToArray() : FixedIv(iv);
                try
                {
                    using (var dec = aes.CreateDecryptor())
                    {
                        var plain = dec.TransformFinalBlock(data, skip, data.Length - skip);
                        return new UTF8Encoding(false, true).GetString(plain);
                    }
                }
                catch (CryptographicException) { return null; }
                catch (ArgumentException) { return null; }
            }
        }

        static string Encrypt(string text, string key, string iv)
        {
            using (var aes = MakeAes(key))
            {
                if (string.IsNullOrEmpty(iv)) aes.GenerateIV(); else aes.IV = FixedIv(iv);
                var plain = Encoding.UTF8.GetBytes(text);
                byte[] cipher;
                using (var enc = aes.CreateEncryptor())
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length);
                return Convert.ToBase64String(string.IsNullOrEmpty(iv) ? aes.IV.Concat(cipher).ToArray() : cipher);
            }
        }

        static string Md5File(string path)
        {
            using (var md5 = MD5.Create())
            using (var f = File.OpenRead(path))
                return string.Concat(md5.ComputeHash(f).Select(b => b.ToString("x2")));
        }

        static string HashList(Call call)
        {
            var dir = Path.Combine(Root, "TimeStudio", "files");
            // A published list (hashlist.json) is served as it is; otherwise it is made from the files.
            var published = Path.Combine(dir, "hashlist.json");
            if (File.Exists(published))
                return File.ReadAllText(published);
            var launcher = Path.Combine(dir, "launcher", "Launcher.exe");
            var install = Path.Combine(dir, "installation");
            var files = new JObject();
            if (Directory.Exists(install))
            {
                foreach (var f in Directory.GetFiles(install, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
                    files[f.Substring(install.Length + 1).Replace('\\', '/')] = Md5File(f);
            }
            return new JObject
            {
                ["launcher"] = File.Exists(launcher) ? Md5File(launcher) : "",
                ["files"] = files,
            }.ToString(Formatting.None);
        }

        static string SaSync(Call call)
        {
            var req = JObject.Parse(call.Text);
            string cmd = (string)req["cmd"] ?? "";
            if (!SaSyncCommands.TryGetValue(cmd, out var command))
                throw new InvalidOperationException("unknown command " + cmd);
            return command(call, req);
        }

        // Held across a read and the write that follows it.
        static readonly object StateLock = new object();

        // sa/<name>.json, or null when there is none.
        static JToken State(string name)
        {
            var file = Path.Combine(Root, "sa", name + ".json");
            lock (StateLock)
                return File.Exists(file) ? JToken.Parse(File.ReadAllText(file)) : null;
        }

        static void Store(string name, JToken value)
        {
            lock (StateLock)
            {
                Directory.CreateDirectory(Path.Combine(Root, "sa"));
                File.WriteAllText(Path.Combine(Root, "sa", name + ".json"), value.ToString(Formatting.Indented));
            }
        }

        static bool Delete(string name)
        {
            var file = Path.Combine(Root, "sa", name + ".json");
            lock (StateLock)
            {
                if (!File.Exists(file)) return false;
                File.Delete(file);
                return true;
            }
        }

        // The account (sa/account.json: id, email, cod, max_profiles) the request's acc_email names, with
        // the number of its cloud profiles; null for another address.
        static JObject Account(JObject req)
        {
            var account = (JObject)State("account");
            if (account == null || !string.Equals((string)account["email"], (string)req["params"]["acc_email"], StringComparison.OrdinalIgnoreCase))
                return null;
            account["current_profiles"] = ((JArray)State("profiles") ?? new JArray()).Count;
            return account;
        }

        // A session opens only for the account's own id and code.
        static string StartSession(Call call, JObject req)
        {
            var account = (JObject)State("account");
            bool valid = account != null && (int)account["id"] == (int)req["params"]["acc_id"] && (string)account["cod"] == (string)req["params"]["acc_cod"];
            var session = new JObject { ["session_valid"] = valid, ["session_token"] = valid ? Guid.NewGuid().ToString("N") : null };
            if (valid) Store("session", session);
            return session.ToString(Formatting.None);
        }

        static bool ValidSession(JObject req)
        {
            var session = State("session");
            return session != null && (string)session["session_token"] == (string)req["params"]["session_key"];
        }

        // A push (sa/<name>.json): what was sent under <name> and <name>_hash.
        static string Keep(JObject req, string name)
        {
            Store(name, new JObject { [name] = req["params"][name], [name + "_hash"] = req["params"][name + "_hash"] });
            return "1";
        }

        static string SyncAbsence(Call call, JObject req)
        {
            lock (StateLock)
            {
                var absences = (JArray)State("absences") ?? new JArray();
                var absence = absences.FirstOrDefault(a => (int)a["ada_id"] == (int)req["params"]["ada_id"]);
                if (absence == null) return "0";
                absence["synced"] = DateTime.Now;
                Store("absences", absences);
                return "1";
            }
        }

        // Profiles by number (ts_web_profile.EWebProfileUpdateResult): 1 stored, 3 when a new one would
        // pass the account's max_profiles.
        static string SetProfiles(JToken sent)
        {
            lock (StateLock)
            {
                var profiles = (JArray)State("profiles") ?? new JArray();
                int max = (int?)State("account")?["max_profiles"] ?? 0;
                foreach (var profile in sent is JArray list ? list : new JArray(sent))
                {
                    var old = profiles.FirstOrDefault(p => (int)p["pro_usernumber"] == (int)profile["pro_usernumber"]);
                    if (old != null) old.Replace(profile);
                    else if (profiles.Count >= max) return "3";
                    else profiles.Add(profile);
                }
                Store("profiles", profiles);
                return "1";
            }
        }

        static readonly object MailLock = new object();

        // The mail service: each message (WebMail's JSON) is kept as mail/<n>.json, n counting from 1;
        // the answer "1" says it was stored.
        static string SendEmail(Call call)
        {
            var dir = Path.Combine(Root, "mail");
            lock (MailLock)
            {
                Directory.CreateDirectory(dir);
                File.WriteAllText(Path.Combine(dir, (Directory.GetFiles(dir, "*.json").Length + 1) + ".json"), call.Text);
            }
            return "1";
        }

        static void ServeFile(Call call)
        {
            var file = Path.Combine(Root, call.Path.TrimStart('/'));
            if (!File.Exists(file)) { Reply(call, 404, "not found"); return; }
            using (var f = File.OpenRead(file))
            {
                Head(call, 200, f.Length, "application/octet-stream");
                f.CopyTo(call.Stream);
            }
        }
    }
}
