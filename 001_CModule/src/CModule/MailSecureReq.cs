/*
 * Sends a JSON body as an HTTPS POST through the secure-request logic inherited from WebCommBase
 * and keeps the reply text in content. The three-argument constructor sets the inherited crypt IV,
 * key and remote URI that Receive depends on.
 */
using System;
using System.Collections.Generic;
using ToolKit;

namespace CModule
{
    public class MailSecureReq : WebCommBase
    {
        public string content;

        public MailSecureReq()
        {
        }

        public MailSecureReq(string CryptIV, string CryptKey, string URI)
        {
            this.Crypt_iv = CryptIV;
            this.Crypt_key = CryptKey;
            this.URI_FileRemote = URI;
        }

        /// <summary>
        /// Adds a single query parameter, go=1, to the request.
        /// </summary>
        public void Receive(string JsonToSend)
        {
            try
            {
                content =
                    GetSecureRequest(HtmlMethods.https_post,
                        new List<GetParameter>()
                        {
                            new GetParameter("go", "1")
                        }, JsonToSend);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"JEx: {ex.Message}");
                // Any failure leaves content empty, so callers cannot tell an error from an empty
                // reply.
                content = "";
            }
        }
    }
}
