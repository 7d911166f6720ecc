/*
 * Builds QR visitor cards with QR_Card as the program does and checks each product: the QR image,
 * the PDF and its ts_qrcards row, and the mail sent through the local web server. WebCard makes a
 * card for two door controllers taken from a qr_from_web request; QrFields reads a card's QR image
 * back and decrypts its text with the native LLV3 library into '|'-separated fields.
 * CloseMessageBox runs an action that opens a window and closes that window from a WinForms timer,
 * returning its caption. Each fact gets its own tsglobal.Folder.Tmp, set in the constructor and
 * removed with the old value restored in Dispose. The card's times all derive from start, tomorrow
 * at 08:00.
 */
using System;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using ToolKit;
using Xunit;
using ZXing;

namespace CModule.Tests
{
    /// <summary>
    /// QR visitor cards (QR_Card) as the program makes them: devices from a web request, the QR code
    /// through the LLV3 stand-in, the PDF with its ts_qrcards row, and the mail through the web stand-in.
    /// </summary>
    public class QrCardTests : IDisposable
    {
        /// <summary>
        /// Kept so Dispose can restore the folder the program had before this fact.
        /// </summary>
        readonly string oldTmp = tsglobal.Folder.Tmp;
        /// <summary>
        /// Tomorrow at 08:00, so the validity window lies wholly in the future.
        /// </summary>
        readonly DateTime start = DateTime.Today.AddDays(1).AddHours(8);

        public QrCardTests()
        {
            // A new folder per fact, since xUnit runs the constructor before each fact and Dispose
            // after it.
            tsglobal.Folder.Tmp = Path.Combine(Path.GetTempPath(), "qr-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            // Reading App creates the application object and initialises the language texts on
            // first use.
            _ = TestDatabase.App;
        }

        public void Dispose()
        {
            // Deleted recursively before the old path is restored.
            if (Directory.Exists(tsglobal.Folder.Tmp)) Directory.Delete(tsglobal.Folder.Tmp, true);
            tsglobal.Folder.Tmp = oldTmp;
        }

        /// <summary>
        /// Native cdecl export of the 32-bit LLV3 library; it returns a pointer to an ANSI string.
        /// </summary>
        [DllImport("LLV3QRCodeSdk32.dll", CallingConvention = CallingConvention.Cdecl)]
        static extern IntPtr LLV3QRCodeDecryStr(string enc, string secKey);

        /// <summary>The fields the stand-in encrypted into the card's QR code, read back from the image.</summary>
        static string[] QrFields(Bitmap qr)
        {
            // Reads the QR code off the bitmap to get the encrypted text.
            string enc = new BarcodeReader().Decode(qr).Text;
            return Marshal.PtrToStringAnsi(LLV3QRCodeDecryStr(enc, "<secret-key>")).Split('|');
        }

        /// <summary>A card from 08:00 to 09:59 with 3 uses for the two door controllers of a web request.</summary>
        QR_Card WebCard()
        {
            var request = new qr_from_web { devices = "13.ABCDEFGHIJKLMN,14.ABCDEFGHIJKLMNOP" };
            // The end is start plus 1 hour 59 minutes, 09:59, which the card treats as 2 hours of
            // validity.
            var card = new QR_Card(start, start.AddHours(2).AddMinutes(-1), 3) { note = "Meeting room 2" };
            // Every device from the request must be accepted, or the card would lack it.
            foreach (qr_device dev in request.ldevices)
                Assert.True(card.add_device(dev));
            return card;
        }

        /// <summary>Runs <paramref name="show"/>, closing the message box it opens; returns the box's caption.</summary>
        static string CloseMessageBox(Action show)
        {
            string caption = null;
            // A WinForms timer ticks on the calling thread's message loop, which the open window
            // keeps pumping while show() waits.
            using (var timer = new System.Windows.Forms.Timer { Interval = 100 })
            {
                timer.Tick += (s, e) =>
                {
                    // Takes the first open form; until the window appears the tick just returns
                    // and tries again 100 ms later.
                    Form box = Application.OpenForms.Cast<Form>().FirstOrDefault();
                    if (box == null) return;
                    // Stopped before closing, so no later tick touches another form.
                    timer.Stop();
                    caption = box.Text;
                    // Closing the window lets show() return.
                    box.Close();
                };
                // Started before show(), because show() does not return while the window is open.
                timer.Start();
                show();
            }
            // Stays null if no form ever opened.
            return caption;
        }

        [Fact]
        public void CreateQr_ForTwoDevices_GivesAReadableCodeOfWhatTheSdkEncrypted()
        {
            QR_Card card = WebCard();
            Bitmap qr = card.create_qr();

            // The QR image is 160 by 160 pixels.
            Assert.Equal(new Size(160, 160), qr.Size);
            string[] f = QrFields(qr);
            // door controller, visitor, conditional net control; 2 hours in minutes; 3 uses; normal user; auto floor
            Assert.Equal(new[] { "0", "1", "1" }, f.Take(3));
            Assert.Equal(new[] { "120", "3", "0" }, f.Skip(4).Take(3));
            Assert.Equal("1", f[8]);
            // start in minutes and creation in milliseconds on the same time base
            Assert.InRange(ulong.Parse(f[7]) / 60000.0 - uint.Parse(f[3]) - (DateTime.Now - start).TotalMinutes, -1, 1);
            Assert.Matches("^00[0-9A-F]{8}$", f[10]);
            // The device list carries both controllers in the stored form the ts_qrcards row
            // repeats below.
            Assert.Equal("CDEFGHIJKLMN1,DEFGHIJKLMNOP", f[11]);
            // create_qr already sets where the PDF will go.
            Assert.StartsWith(tsglobal.qr_tmpFolder + "qrcard_", card.qr_pdf_location);
        }

        [Fact]
        public void CreatePdf_WritesOneCardSizedPage_AndItsRow_ButNoRowForADemo()
        {
            // The default upgraded schema supplies the ts_qrcards table.
            using (new TestDatabase())
            {
                // The id that create_pdf records as created_by.
                tsglobal.app_profile_id = 7;
                QR_Card card = WebCard();
                card.create_qr();
                Assert.True(card.create_pdf());

                var pdf = new iTextSharp.text.pdf.PdfReader(card.qr_pdf_location);
                Assert.Equal(1, pdf.NumberOfPages);
                iTextSharp.text.Rectangle page = pdf.GetPageSize(1);
                // The page is 10 cm by 13.75 cm in points, compared to one decimal place.
                Assert.Equal(common.CMtoP(10), page.Width, 1);
                Assert.Equal(common.CMtoP(13.75), page.Height, 1);

                // After one card there is a single row, so the first row is this card's.
                DataRow row = mysql.FillDR("SELECT * FROM ts_qrcards", mysql.NewCN());
                // The PDF's file name is "qrcard_" plus the row's qrcard_name.
                Assert.Equal("qrcard_" + row["qrcard_name"] + ".pdf", Path.GetFileName(card.qr_pdf_location));
                Assert.Equal(start, row["date_validation_start"]);
                Assert.Equal(start.AddMinutes(119), row["date_validation_end"]);
                // The 08:00 to 09:59 window is stored as a length of 2 with 3 uses.
                Assert.Equal(2, row["validation_length"]);
                Assert.Equal(3, row["validation_times"]);
                Assert.Equal("CDEFGHIJKLMN1,DEFGHIJKLMNOP", row["devices"]);
                Assert.Equal("Meeting room 2", row["note"]);
                Assert.Equal(7, row["created_by"]);

                QR_Card demo = WebCard();
                demo.is_demo = true;
                demo.create_qr();
                Assert.True(demo.create_pdf());
                Assert.True(File.Exists(demo.qr_pdf_location));
                // The demo card still wrote its PDF but added no row; the count stays 1.
                Assert.Equal(1, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_qrcards"));
            }
        }

        [Fact]
        public void SendMail_DeliversTheCardPdf_ToTheMailService()
        {
            // Disposed in reverse order: the database first, then the server process.
            using (var web = new WebStandIn())
            using (new TestDatabase())
            {
                // Sends the mail to the local server instead of the usual service.
                WebMail.ServiceUrl = web.Url + "/services/send_email.php";
                QR_Card card = WebCard();
                // The angle brackets must arrive escaped in the HTML body.
                card.email_note = "Bring <ID>";
                card.mailTo.Add(new mail_address("visitor@example.com", "Visitor"));
                card.create_qr();
                card.create_pdf();

                bool sent = false;
                // The success window's caption is the text GFG gives for the "Done" key;
                // send_mail's result is captured by the closure.
                Assert.Equal(tsglobal.GFG("msgbox_caption_Done1"), CloseMessageBox(() => sent = card.send_mail()));
                Assert.True(sent);

                // The server stores the first mail it receives as mail/1.json under its root.
                string stored = Path.Combine(web.Root, "mail", "1.json");
                // Polls up to 100 times 100 ms, about 10 seconds, for the file to appear.
                for (int i = 0; i < 100 && !File.Exists(stored); i++) Thread.Sleep(100);
                JObject mail = JObject.Parse(File.ReadAllText(stored));
                Assert.Equal("visitor@example.com", (string)mail["MailTo"][0]["address"]);
                Assert.Equal(Path.GetFileName(card.qr_pdf_location), (string)mail["MailAttachments"][0]["file_name"]);
                // The attachment, decoded from base64, equals the PDF byte for byte.
                Assert.Equal(File.ReadAllBytes(card.qr_pdf_location), Convert.FromBase64String((string)mail["MailAttachments"][0]["file_tobase64"]));
                string body = (string)mail["MailBody"];
                Assert.Contains("Bring &lt;ID&gt;", body);
                // The body shows the end time, 09:59, followed by a line break.
                Assert.Contains(start.AddMinutes(119).ToString("HH:mm") + "<br>", body);
                // No "[$" marker is left unfilled in the body.
                Assert.DoesNotContain("[$", body);
            }
        }

        [Fact]
        public void NoCardWithoutDevices_NoMailWithoutPdf_AndAFailedSendIsReported()
        {
            var card = new QR_Card();
            card.mailTo.Add(new mail_address("visitor@example.com"));
            // An empty serial is refused.
            Assert.False(card.add_device("", (int)devType.R4));
            // Without a device there is no QR code.
            Assert.Null(card.create_qr());
            Assert.False(card.create_pdf());
            // With no PDF made, the location stays empty.
            Assert.Equal("", card.qr_pdf_location);
            bool sent = true;
            // Mailing without a PDF shows the error window and returns false.
            Assert.Equal(tsglobal.GFG("msgobx_caption_Oops1"), CloseMessageBox(() => sent = card.send_mail()));
            Assert.False(sent);

            using (new TestDatabase())
            {
                // Nothing listens on port 1, so the send fails.
                WebMail.ServiceUrl = "http://127.0.0.1:1/services/send_email.php";
                card = WebCard();
                card.mailTo.Add(new mail_address("visitor@example.com"));
                card.create_qr();
                card.create_pdf();
                // With false the failed send still opens a window, here with an empty caption, and
                // returns false.
                Assert.Equal("", CloseMessageBox(() => sent = card.send_mail(false)));
                Assert.False(sent);
            }
        }

        [Fact]
        public void ValidityHours_AReversedRangeIsZero_AndTheCodeTakesAtMost4095()
        {
            // An end 3 hours before the start gives a length of 0, and the end is stored one
            // minute before the start.
            var card = new QR_Card(start, start.AddHours(-3), 1);
            Assert.Equal(0, card.validation_length);
            Assert.Equal(start.AddMinutes(-1), card.date_validation_end);
            card.add_device("SN", (int)devType.R5);
            // Field 4 of the QR code is 0 for the zero length.
            Assert.Equal("0", QrFields(card.create_qr())[4]);

            card.validation_length = 5000;
            // A length of 5000 is written as 4095, the largest value the field takes.
            Assert.Equal("4095", QrFields(card.create_qr())[4]);
        }

        [Fact]
        public void DrawQrLogo_CentresASmallLogoOnAWhiteBannerOfTheLogoSize()
        {
            // A wide all-black logo makes drawn and empty areas easy to tell apart by pixel
            // colour.
            var logo = new Bitmap(1000, 300);
            using (Graphics g = Graphics.FromImage(logo)) g.Clear(Color.Black);

            var banner = (Bitmap)QR_Card.draw_qrlogo(logo);
            Assert.Equal(QR_Card.logo_size, banner.Size);
            // The corners stay white, while the two inner points inside the logo's area are black.
            Assert.True(banner.GetPixel(10, 10).R > 240);
            Assert.True(banner.GetPixel(310, 60).R < 15);
            Assert.True(banner.GetPixel(1285, 340).R < 15);
            Assert.True(banner.GetPixel(1310, 360).R > 240);
            // A null logo still yields a blank banner of the same size.
            Assert.Equal(QR_Card.logo_size, QR_Card.draw_qrlogo(null).Size);
        }
    }
}
