using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;

namespace ToolKit
{
    public enum HtmlMethods
    {
        https_get,
        https_post
    }

    public class GetParameter
    {
        public string name;
        public string value;

        public GetParameter(string name, string value)
        {
            this.name = name;
            this.value = value;
        }
    }

    /// <summary>
    /// Encrypted request to the product's web services. The text goes as the form field "data":
    /// AES-256-CBC with key SHA256(Crypt_key); the IV is MD5(Crypt_iv), or, with no Crypt_iv, a random
    /// one prefixed to the cipher text; base64. The reply comes back encrypted the same way. An HTTP
    /// failure throws.
    /// </summary>
    public class WebCommBase
    {
        public string Crypt_iv;
        public string Crypt_key;
        public string URI_FileRemote;
        public string EncryptionType = "0";
        public WebProxy Proxy;
        public Encoding Encoding = Encoding.UTF8;

        public string GetSecureRequest(HtmlMethods method, List<GetParameter> parameters, string text)
        {
            string url = URI_FileRemote;
            if (parameters != null && parameters.Count > 0)
                url += (url.Contains("?") ? "&" : "?")
                    + string.Join("&", parameters.Select(p => Uri.EscapeDataString(p.name) + "=" + Uri.EscapeDataString(p.value ?? "")));

            using (var client = new WebClient())
            {
                client.SetProxy(Proxy);
                client.Encoding = Encoding;
                string payload = Convert.ToBase64String(common.AES_Encrypt(Encoding.GetBytes(text ?? ""), Crypt_key, Crypt_iv));
                string reply;
                if (method == HtmlMethods.https_post)
                {
                    client.Headers[HttpRequestHeader.ContentType] = "application/x-www-form-urlencoded";
                    reply = client.UploadString(url, "enc=" + Uri.EscapeDataString(EncryptionType ?? "0")
                        + "&data=" + WebUtility.UrlEncode(payload));
                }
                else
                {
                    reply = client.DownloadString(url + (url.Contains("?") ? "&" : "?") + "data=" + Uri.EscapeDataString(payload));
                }
                if (string.IsNullOrWhiteSpace(reply))
                    return "";
                return Encoding.GetString(common.AES_Decrypt(Convert.FromBase64String(reply.Trim()), Crypt_key, Crypt_iv));
            }
        }
    }
}
