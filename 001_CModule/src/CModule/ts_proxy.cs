/*
 * Holds proxy settings (mode, address, port, credential policy and local bypass), turns them into
 * a WebProxy on demand, and saves them to or loads them from the "proxy" section of an ini file.
 * Proxy calls Build on its first read and caches the result, so field changes made later only take
 * effect after an explicit Build call. from_ini decrypts the stored password and set_ini encrypts
 * it, so the two round-trip. test_http sends a probe through the proxy and reports only whether
 * the request threw.
 */
using System;
using System.Net;
using ToolKit;
using telvetix;

namespace CModule
{
    public class ts_proxy
    {
        public ts_proxy_mode mode;
        public string url;
        public int port;
        public ts_proxy_credentials credentials_mode;
        public bool UseDefaultCredentials;
        /// <summary>
        /// Both properties read through credentials, so they return "" whenever no
        /// NetworkCredential is stored.
        /// </summary>
        public string user { get { return credentials == null ? "" : credentials.UserName; } }
        public string pass { get { return credentials == null ? "" : credentials.Password; } }
        public NetworkCredential credentials;
        public bool BypassProxyOnLocal;

        public ts_proxy(ts_proxy_mode mode, string url = "", int port = 3128, ts_proxy_credentials credentials_mode = ts_proxy_credentials.load_default,
            NetworkCredential credentials = null, bool BypassProxyOnLocal = false)
        {
            this.mode = mode;

            if(common.IsValidUri(url))
            {
                this.url = url;
            }
            else
            {
                this.url = "";
            }
            
            this.port = port;
            this.credentials_mode = credentials_mode;

            // In load_default mode any supplied credentials are dropped and the default ones are
            // used instead; only manual mode keeps the passed NetworkCredential; other modes set
            // neither.
            switch(this.credentials_mode)
            {
                case ts_proxy_credentials.load_default:
                    UseDefaultCredentials = true;
                    break;
                case ts_proxy_credentials.manual:
                    this.credentials = credentials;
                    break;
            }

            this.BypassProxyOnLocal = BypassProxyOnLocal;
        }

        /// <summary>
        /// Returns a ts_proxy set to off.
        /// </summary>
        public ts_proxy()
        {
            mode = ts_proxy_mode.off;
            url = "";
            port = 3128;
            credentials_mode = ts_proxy_credentials.off;
            _proxy_set = false;
        }
        /// <summary>
        /// _proxy can legitimately be null once built (ie or off mode), so the separate _proxy_set
        /// flag records that Build has already run.
        /// </summary>
        private WebProxy _proxy = null;
        private bool _proxy_set = false;
        public WebProxy Proxy
        {
            get
            {
                if (!_proxy_set)
                {
                    Build();
                }
                return _proxy;
            }
        }
        public void Build()
        {
            WebProxy proxy = null;

            switch (mode)
            {
                case ts_proxy_mode.ie:
                    // no proxy of its own: the clients keep the system (IE) proxy
                    break;
                case ts_proxy_mode.manual:
                    proxy = new WebProxy(new UriBuilder(url) { Port = port }.Uri);
                    proxy.BypassProxyOnLocal = BypassProxyOnLocal;
                    switch (credentials_mode)
                    {
                        case ts_proxy_credentials.load_default:
                            proxy.UseDefaultCredentials = true;
                            break;
                        case ts_proxy_credentials.manual:
                            proxy.Credentials = credentials;
                            break;
                        default:
                            //off
                            break;
                    }
                    break;
            }
            _proxy_set = true;
            _proxy = proxy;
        }

        /// <summary>
        /// Create a proxy instance from the contents of the ini file.
        /// </summary>
        public static ts_proxy from_ini(string iniPath="")
        {
            // Missing keys fall back to mode 0, port 3128 and credentials mode 1, and the integers
            // are cast directly to the enums.
            int mode = IniCommands.Read("proxy", "Mode", 0, iniPath).ToInt();
            string url = IniCommands.Read("proxy", "Addr", "", iniPath).ToString();
            int port = IniCommands.Read("proxy", "Port", 3128, iniPath).ToInt();
            ts_proxy_credentials credentials_mode = (ts_proxy_credentials)(IniCommands.Read("proxy", "Credentials", 1, iniPath).ToInt());
            string user = IniCommands.Read("proxy", "User", "", iniPath).ToString();
            string pass = IniCommands.Read("proxy", "Psw", "", iniPath).ToString();
            // Psw is stored encrypted; only a non-empty value is decrypted, so an empty entry
            // stays "".
            if (pass.Length > 0) { pass = common.AES_Decrypt(pass, "PROXY_AES_KEY_PLACEHOLDER"); }
            bool BypassOnLocal = IniCommands.Read("proxy", "BypassOnLocal", false, iniPath).ToBool();
            NetworkCredential credentials = null;

            // Credentials are created only when both user and password are non-empty.
            if (user.Length > 0 && pass.Length > 0)
            {
                credentials = new NetworkCredential(user, pass);
            }
            return new ts_proxy((ts_proxy_mode)mode, url, port, credentials_mode, credentials, BypassOnLocal);
        }

        public void set_ini(string iniPath = "")
        {
            IniCommands.Write("proxy", "Mode", ((int)mode).ToString(), iniPath);
            IniCommands.Write("proxy", "Addr", url, iniPath);
            IniCommands.Write("proxy", "Port", port.ToString(), iniPath);
            IniCommands.Write("proxy", "Credentials", ((int)credentials_mode).ToString(), iniPath);
            IniCommands.Write("proxy", "User", user, iniPath);
            // When no credentials are set, pass is "", and that empty string is what gets
            // encrypted and written.
            IniCommands.Write("proxy", "Psw", common.AES_Encrypt(pass, "PROXY_AES_KEY_PLACEHOLDER"), iniPath);
            IniCommands.Write("proxy", "BypassOnLocal", BypassProxyOnLocal.ToString(), iniPath);
        }

        public bool test_http(string url = null)
        {
            // A null, empty or whitespace url falls back to the built-in test endpoint.
            if (string.IsNullOrWhiteSpace(url))
            {
                url = "https://service.example/services/testproxy.php";
            }

            try
            {
                telvetix.SecureReq req = new telvetix.SecureReq(url, Proxy, null, null)
                {
                    Crypt_iv = "CRYPT_IV_PLACEHOLDER",
                    Crypt_key = "CRYPT_KEY_PLACEHOLDER"
                };
                // Success means only that no exception was thrown; the response itself is not
                // inspected.
                req.Receive("1", true);
                return true;
            }catch { return false; }
        }
    }
}
