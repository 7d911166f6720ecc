using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using ToolKit;

namespace telvetix
{
    /// <summary>
    /// Encrypted POST of a text (usually JSON) to one of the product's services; the decrypted reply
    /// is left in <see cref="content"/>.
    /// </summary>
    public class SecureReq : WebCommBase
    {
        public string content = "";

        public SecureReq(string url, WebProxy proxy = null, object state = null, Encoding encoding = null)
        {
            URI_FileRemote = url;
            Proxy = proxy;
            if (encoding != null)
                Encoding = encoding;
        }

        /// <summary>
        /// Sends <paramref name="text"/>. With <paramref name="throwErrors"/> a failure throws; without,
        /// it leaves an empty content.
        /// </summary>
        public void Receive(string text, bool throwErrors)
        {
            try
            {
                content = GetSecureRequest(HtmlMethods.https_post, new List<GetParameter>(), text);
            }
            catch (Exception)
            {
                content = "";
                if (throwErrors)
                    throw;
            }
        }
    }
}
