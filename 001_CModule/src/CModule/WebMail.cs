using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ToolKit;

namespace CModule
{
    public class mail_address
    {
        public string address;
        public string name;

        public mail_address(string address, string name = "")
        {
            this.address = address;
            this.name = name;
        }
    }

    /// <summary>
    /// An e-mail sent through the product's mail service (send_email.php) as an encrypted request.
    /// </summary>
    public class WebMail
    {
        /// <summary>
        /// Address of the mail service; the application's start (Inizializza) points it at its cloud host.
        /// </summary>
        public static string ServiceUrl = "https://service.example/services/send_email.php";

        public List<mail_address> MailTo = new List<mail_address>();
        public List<mail_attachment> MailAttachments = new List<mail_attachment>();
        public mail_address MailFrom;
        public string MailSubject = "";
        public string MailBody = "";

        /// <summary>
        /// Sends the mail when every recipient address is valid. With <paramref name="async"/> it is
        /// sent on a background thread and the result is true once it has started; otherwise the result
        /// tells whether the service answered.
        /// </summary>
        public bool Send(bool async)
        {
            if (MailTo.Count == 0 || !MailTo.All(m => common.EmailAddressCheck(m.address)))
                return false;

            var req = new MailSecureReq("CRYPT_IV_PLACEHOLDER", "CRYPT_KEY_PLACEHOLDER", ServiceUrl);
            string json = common.ToJson(this);
            if (async)
            {
                new Thread(() => req.Receive(json)) { IsBackground = true }.Start();
                return true;
            }
            req.Receive(json);
            return req.content.Length > 0;
        }
    }
}
