/*
 * Builds a time-limited QR access card. A list of device serials, a validity window and a use
 * count are turned into a bitmap by LLKM.create_qrcard, laid out on a small PDF page, recorded as
 * a database row, and then opened, printed or mailed as an attachment. The expected order is
 * add_device for each device, then create_qr, then create_pdf, then send_mail. create_qr sets
 * qrimage and the random name that the PDF path, the fileInfo check and the database row all
 * derive from. The window end is never stored; it is computed from the start plus
 * validation_length hours.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;
using ToolKit;
using iTextSharp;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Font = iTextSharp.text.Font;
using Image = System.Drawing.Image;

namespace CModule
{
    public class QR_Card
    {

        /// <summary>
        /// Section key passed to every localized string lookup (GLS/GPS) in this class.
        /// </summary>
        private const string languageSection = "QR_Card";
        public DateTime date_creation;
        public DateTime date_validation_start;
        /// <summary>
        /// Derived, not stored: for example, start 08:00 with length 24 gives 07:59 the next day.
        /// The minus one minute undoes the plus one minute in the three-argument constructor, so an
        /// end of 17:59 passed in is reported back as 17:59.
        /// </summary>
        public DateTime date_validation_end
        {
            get { return this.date_validation_start.AddHours(this.validation_length).AddMinutes(-1); }
        }
        /// <summary>
        /// Length of the window in hours; fractions are allowed and negative values are clamped to
        /// 0 by the constructor.
        /// </summary>
        public double validation_length;
        /// <summary>
        /// Zero or less is shown as unlimited by allinfo; create_qr casts this to byte, keeping
        /// only the low eight bits.
        /// </summary>
        public int validation_times;
        /// <summary>
        /// Serials as normalized by add_device; dbSave joins them with commas.
        /// </summary>
        public List<String> devices = new List<string>();
        public int id;
        public Bitmap qrimage;
        private Bitmap _logo;
        public Bitmap logo
        {
            // Falls back to the application-wide logo when none has been assigned.
            get { if (_logo != null) { return _logo; } else { return tsglobal.ia_logo; } }
            set { this._logo = value; }
        }
        /// <summary>
        /// Full path stem without extension (temp folder + "qrcard_" + random part); while it is
        /// empty, both location properties return "".
        /// </summary>
        public string qrcard_name = "";
        /// <summary>
        /// Only the 16-character random part; dbSave stores it as the row's qrcard_name.
        /// </summary>
        private string qrcard_uniquename = "";
        public string note;
        public String note_pdf
        {
            // A whitespace or empty note becomes a single newline, so the note cell in create_pdf
            // still gets text.
            get { if (!String.IsNullOrWhiteSpace(this.note)) { return this.note; } else { return "\n"; } }
        }
        public String qr_img_location
        {
            get
            {
                if (qrcard_name.Length == 0) { return ""; }
                return qrcard_name + ".bmp";
            }
        }
        public String qr_pdf_location
        {
            get
            {
                if (qrcard_name.Length == 0) { return ""; }
                return qrcard_name + ".pdf";
            }
        }

        /// <summary>
        /// Recipients for send_mail, which refuses to send when the list is empty.
        /// </summary>
        public List<mail_address> mailTo;
        public string email_note;
        public String write_email_note
        {
            get
            {
                if (String.IsNullOrWhiteSpace(email_note)) { return ""; }
                // HTML fragment for the mail body; only the user's note is HTML-encoded, and the
                // NL separators are turned into <br> by send_mail.
                StringBuilder _emailnote = new StringBuilder("<strong>" + tsglobal.GLS(languageSection, "emailNote") + "</strong>" + QR_Card.NL);
                _emailnote.Append(System.Web.HttpUtility.HtmlEncode(email_note) + QR_Card.NL);
                _emailnote.Append(QR_Card.NL);
                return _emailnote.ToString();
            }
        }
        public List<String> get_addresses
        {
            get
            {
                List<String> _ret = new List<String>();
                // Address strings only, in recipient order, for the email_to column.
                foreach (mail_address item in this.mailTo) { _ret.Add(item.address); }
                return _ret;
            }
        }

        public string allinfo
        {
            get
            {
                // Fills a localized template with start and end in the current culture's short
                // date plus 24-hour time. The use count, or the localized "unlimited" text, is
                // then appended directly with no separator added here.
                string _ret = tsglobal.GPS(languageSection, "allInfo", this.date_validation_start.ToString(AppMultilanguage.CurrentCultureShortDate + " HH:mm"), this.date_validation_end.ToString(AppMultilanguage.CurrentCultureShortDate + " HH:mm"));
               
                if(this.validation_times > 0)
                {
                    _ret += this.validation_times.ToString();
                } else
                {
                    _ret += tsglobal.GLS(languageSection, "allInfo_unlimited"); 
                }
                return _ret;
            }
        }

        public System.IO.FileInfo fileInfo
        {
            get
            {
                // Null unless a QR image exists and its PDF is already on disk; send_mail relies
                // on this to refuse mailing before create_pdf has succeeded.
                if (this.qrimage == null) { return null; }
                if (!File.Exists(this.qr_pdf_location)) { return null; } //PDF File not exists
                return new FileInfo(this.qr_pdf_location);
            }
        }

        /// <summary>
        /// Pixel size of the canvas that draw_qrlogo pads smaller logos onto.
        /// </summary>
        public static Size logo_size = new Size(1597, 400);
        /// <summary>
        /// Line separator inside allinfo and write_email_note; create_pdf splits on it and
        /// send_mail replaces it with &lt;br&gt;.
        /// </summary>
        private static string NL = ToolKit.common.NL;

        /// <summary>
        /// Defaults to a window starting now, one hour long, valid for one use.
        /// </summary>
        public QR_Card()
        {
            this.date_creation = DateTime.Now;
            this.date_validation_start = DateTime.Now;
            this.validation_length = 1;
            this.validation_times = 1;
            this.mailTo = new List<mail_address>();
        }
        /// <summary>
        /// The end is treated as inclusive, so one minute is added before subtracting: 08:00 to
        /// 09:59 gives exactly 2 hours. An end before the start yields a length of 0.
        /// </summary>
        public QR_Card(DateTime _date_start, DateTime _date_end, int _valid_times)
        {
            this.date_creation = DateTime.Now;
            this.validation_length = (_date_end.AddMinutes(1) - _date_start).TotalHours;
            if (this.validation_length < 0) { this.validation_length = 0; }
            this.validation_times = _valid_times;
            this.date_validation_start = _date_start;
            this.mailTo = new List<mail_address>();
        }
        public bool is_demo;

        /// <summary>
        /// Returns null without calling the generator when no devices were added. qrimage is
        /// cleared first, so a failed call never leaves an older image behind.
        /// </summary>
        public Bitmap create_qr()
        {
            this.qrimage = null;
            try
            {
                if (this.devices.Count() == 0) { return null; }
                // validation_times goes through a byte cast here, so for example 300 becomes 44.
                this.qrimage = LLKM.create_qrcard((byte)this.validation_times, this.date_validation_start, this.validation_length, this.devices.ToArray());
                date_creation = DateTime.Now;
                // Each successful call picks a new random name, so regenerating a card yields a
                // new PDF path and a new database row.
                this.qrcard_uniquename = ToolKit.common.RandomString(16, true);
                this.qrcard_name = tsglobal.qr_tmpFolder + "qrcard_" + this.qrcard_uniquename;
                return this.qrimage;
            } catch (Exception ex)
            {
                this.qrimage = null;
                this.qrcard_name = this.qrcard_uniquename = "";
                tsglobal.logger.WriteLine("[WebQR] Error creating QR-Card:");
                tsglobal.logger.WriteLine(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Needs create_qr to have produced an image first. On success it inserts a database row
        /// without mail fields, then optionally opens and/or prints the file. Any exception is
        /// logged and returns false, with no row written.
        /// </summary>
        public bool create_pdf(bool open_file = false, bool direct_print = false)
        {
            if (this.qrimage == null) { return false; }
            if (!Directory.Exists(tsglobal.qr_tmpFolder)) { Directory.CreateDirectory(tsglobal.qr_tmpFolder); }
            bool _ret = false;
            try
            {
                // The PDF library leaves the stream open when the document closes.
                using FileStream fs = new FileStream(this.qr_pdf_location, FileMode.Create, FileAccess.Write, FileShare.None);
                // Page is 10 × 13.75 cm converted to points; the margins are left, right, top and
                // bottom in points.
                Document doc = new Document(new iTextSharp.text.Rectangle(common.CMtoP(10), common.CMtoP(13.75)), 18, 18, 13, 5);
                PdfWriter pdfwriter = PdfWriter.GetInstance(doc, fs);
                Chunk br = new Chunk(System.Environment.NewLine);

                // The font is built from the bytes in tsglobal.qrcard_font under the given name,
                // with CP1252 encoding and embedded in the PDF.
                BaseFont font_hybrid = BaseFont.CreateFont("ARLRDBD.TTF", BaseFont.CP1252, BaseFont.EMBEDDED, true, tsglobal.qrcard_font, null);
                Font font = new Font(font_hybrid, 8);
                Font font_CardInfo = new Font(font_hybrid, 10);
                Font font_CardTitle = new Font(font_hybrid, 15);
                // Small 5-point line used as extra spacing between the info lines.
                Phrase ph_newline = new Phrase(QR_Card.NL, new Font(font_hybrid, 5));

                doc.Open();

                // Four columns: every row spans all four except the last, which splits 3 + 1
                // between the info text and the hand icon.
                PdfPTable table_page = new PdfPTable(4);
                table_page.WidthPercentage = 100f;
                table_page.SpacingBefore = 10f;
                table_page.SpacingAfter = 0f;
                table_page.HorizontalAlignment = Element.ALIGN_CENTER;
  
                //logo image
                iTextSharp.text.Image logo_image = iTextSharp.text.Image.GetInstance(ImageBytes(this.logo, ImageFormat.Jpeg));
                // ScaleToFit keeps the aspect ratio within an 8.11 × 2.10 cm box.
                logo_image.ScaleToFit(ToolKit.common.CMtoP(8.11), ToolKit.common.CMtoP(2.10));

                PdfPCell logo_cell = new PdfPCell(logo_image);
                logo_cell.HorizontalAlignment = Element.ALIGN_CENTER;
                logo_cell.Border = 0;
                logo_cell.Colspan = 4;
                logo_cell.PaddingBottom = 6;
                table_page.AddCell(logo_cell);

                Paragraph pp_title = new Paragraph("lanneVex QR-Card", font_CardTitle);
                pp_title.Alignment = Element.ALIGN_CENTER;
                logo_cell = new PdfPCell(pp_title);
                logo_cell.HorizontalAlignment = Element.ALIGN_CENTER;
                logo_cell.Border = 0;
                logo_cell.Colspan = 4;
                logo_cell.PaddingBottom = 8;
                table_page.AddCell(logo_cell);

                pp_title = new Paragraph(this.note_pdf, font_CardInfo);
                pp_title.Alignment = Element.ALIGN_CENTER;
                logo_cell = new PdfPCell(pp_title);
                logo_cell.HorizontalAlignment = Element.ALIGN_CENTER;
                logo_cell.Border = 0;
                logo_cell.Colspan = 4;
                logo_cell.PaddingBottom = 2;
                table_page.AddCell(logo_cell);               

                // The QR image is encoded as BMP, which is lossless, unlike the JPEG used for the
                // logo.
                iTextSharp.text.Image qrcode_image = iTextSharp.text.Image.GetInstance(ImageBytes(this.qrimage, ImageFormat.Bmp));
                qrcode_image.ScaleToFit(ToolKit.common.CMtoP(5.93), ToolKit.common.CMtoP(5.93));

                PdfPCell qrcode_cell = new PdfPCell(qrcode_image);
                qrcode_cell.HorizontalAlignment = Element.ALIGN_CENTER;
                qrcode_cell.Border = 0;
                qrcode_cell.Colspan = 4;
                qrcode_cell.PaddingBottom = 2;
                table_page.AddCell(qrcode_cell);

                pp_title = new Paragraph(tsglobal.GLS(languageSection, "createQr_aproachCard"), font);
                pp_title.Alignment = Element.ALIGN_CENTER;
                logo_cell = new PdfPCell(pp_title);
                logo_cell.HorizontalAlignment = Element.ALIGN_CENTER;
                logo_cell.Border = 0;
                logo_cell.Colspan = 4;
                logo_cell.PaddingBottom = 10;
                table_page.AddCell(logo_cell);

                Paragraph ph_info = new Paragraph();
                ph_info.Font = font_CardInfo;
                // allinfo is normalized to "\n" so a single character split works whatever NL
                // contains.
                string[] infoLines = this.allinfo.Replace(QR_Card.NL, "\n").Split(Convert.ToChar("\n"));
                foreach (string ss in infoLines)
                {
                    // The separator goes only between lines: the chunk count is still zero while
                    // the first line is being added.
                    if (ph_info.Chunks.Count > 0)
                    {
                        ph_info.Add(new Chunk(QR_Card.NL));
                        ph_info.Add(ph_newline);
                    }
                    ph_info.Add(new Phrase(ss));
                }
                ph_info.Alignment = Element.ALIGN_LEFT;

                PdfPCell info_cell = new PdfPCell(ph_info);
                info_cell.HorizontalAlignment = Element.ALIGN_LEFT;
                info_cell.VerticalAlignment = Element.ALIGN_CENTER;
                info_cell.Border = 0;
                // Three of the four columns; the hand icon added next takes the remaining one.
                info_cell.Colspan = 3;
                table_page.AddCell(info_cell);

                iTextSharp.text.Image hand_qr_image = iTextSharp.text.Image.GetInstance(ImageBytes(tsglobal.ia_hand_qr, ImageFormat.Bmp));
                hand_qr_image.ScaleToFit(common.CMtoP(2.05), common.CMtoP(2.05));
                PdfPCell hqr_image_cell = new PdfPCell(hand_qr_image);
                hqr_image_cell.HorizontalAlignment = Element.ALIGN_RIGHT;
                hqr_image_cell.Border = 0;
                table_page.AddCell(hqr_image_cell);

                doc.Add(table_page);

                // Close finishes writing the document; the using declaration disposes the stream
                // when the try block ends.
                doc.Close();
                _ret = true;
            } catch (Exception ex)
            {
                tsglobal.logger.WriteLine("[Ex QR-Card]create_pdf: " + ex.Message);
            }
            if (_ret)
            {
                // Passing false writes the row without mail fields; send_mail itself never calls
                // dbSave.
                dbSave(false);
                if (open_file) { System.Diagnostics.Process.Start(this.qr_pdf_location); }
                if (direct_print) { tsglobal.direct_print(this.qr_pdf_location); }
            }
            return _ret;
        }

        /// <summary>
        /// The image encoded in <paramref name="format"/>, for the PDF library.
        /// </summary>
        private static byte[] ImageBytes(System.Drawing.Image image, ImageFormat format)
        {
            // Re-encodes in the requested format regardless of the image's original format.
            using (MemoryStream ms = new MemoryStream())
            {
                image.Save(ms, format);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// Unlike ImageBytes, this keeps the image's own RawFormat.
        /// </summary>
        public byte[] ImageToByteArray(System.Drawing.Image imageIn)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                imageIn.Save(ms, imageIn.RawFormat);
                return ms.ToArray();
            }
        }


        /// <summary>
        /// Writes the image only when no file exists at that path, and returns true either way.
        /// </summary>
        private bool checkLogo(string filename, Bitmap image)
        {
            if (!File.Exists(filename) == true) { image.Save(filename); }
            return true;
        }

        /// <summary>
        /// A null logo is replaced by the default logo resized to logo_size. A logo smaller in
        /// either dimension is centered on a white canvas of that size: 800×200 is drawn at (398,
        /// 100). A wider logo gets a negative offset and is clipped at the edges. The result is
        /// passed through CompressImage with 60.
        /// </summary>
        public static Image draw_qrlogo(Image logo)
        {
            Size size = QR_Card.logo_size;
            if (logo == null) { logo = tsglobal.ResizeImage(new Bitmap(tsglobal.ia_logo), size, true); }
            Image ret = new Bitmap(logo);
            if (logo.Width < size.Width || logo.Height < size.Height)
            {
                Image img = new Bitmap(size.Width, size.Height);
                using (Graphics g = Graphics.FromImage(img))
                {
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                    g.FillRectangle(System.Drawing.Brushes.White, 0, 0, size.Width, size.Height);
                    Point point = new Point((size.Width - logo.Width) / 2, (size.Height - logo.Height) / 2);
                    g.DrawImage(logo, point);
                }
                ret = img;
            }
            return tsglobal.CompressImage(ref ret, 60);
        }

        public bool add_device(qr_device dev)
        {
            return add_device(dev.sn, dev.type);
        }
        /// <summary>
        /// Rejects an empty serial. R4 serials keep their last 12 characters plus an appended "1",
        /// so "AB123456789012" becomes "1234567890121". R5 serials keep their last 13 characters;
        /// other types are stored unchanged. Duplicates are not checked.
        /// </summary>
        public bool add_device(string dev_sn, int dev_type)
        {
            if (dev_sn.Length == 0) { return false; }
            // The int is cast with no range check; values matching no case fall through the switch
            // unchanged.
            ToolKit.devType _devtype = (ToolKit.devType)dev_type;
            switch (_devtype)
            {
                case devType.R4:
                    {
                        if(dev_sn.Length > 12)
                        {
                            dev_sn = dev_sn.Substring(dev_sn.Length - 12, 12);
                        }
                        dev_sn = dev_sn + "1";
                        break;
                    }
                case devType.R5:
                    {
                        if (dev_sn.Length > 13)
                        {
                            dev_sn = dev_sn.Substring(dev_sn.Length - 13, 13);
                        }
                        break;
                    }
            }
            this.devices.Add(dev_sn);
            return true;
        }

        
        /// <summary>
        /// Returns a new array one longer, with newValue in the last slot.
        /// </summary>
        private String[] AddToArray(String[] array, String newValue)
        {
            int length = array.Length + 1;
            String[] tempArr = new String[length];
            for (int i = 0; i < array.Length; i++) { tempArr[i] = array[i]; }
            tempArr[length - 1] = newValue;
            return tempArr;
        }

        /// <summary>
        /// Requires recipients and an existing PDF. Fills the [$INFO] and [$NOTE] placeholders of
        /// the global mail template, attaches the PDF, and reports the outcome in a message box, so
        /// it must run where Windows Forms dialogs can be shown.
        /// </summary>
        public bool send_mail(bool async = true)
        {
            if (this.mailTo.Count == 0) { return false; }
            FileInfo file = this.fileInfo;
            if (file == null) { System.Windows.Forms.MessageBox.Show(tsglobal.GLS(languageSection, "sendEmail_qrPDFnull_msgbox"), tsglobal.GFG("msgobx_caption_Oops1"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error); return false; }
            WebMail obj = new WebMail();
            obj.MailTo = this.mailTo;
            obj.MailFrom = new mail_address("activator@qrcards.example", "QR-Cards");
            obj.MailSubject = tsglobal.GLS(languageSection, "sendEmail_mailSubject");
            obj.MailBody = tsglobal.qrcard_email_text;
            // allinfo is inserted without HTML encoding, while the note part was encoded in
            // write_email_note.
            obj.MailBody = obj.MailBody.Replace("[$INFO]", this.allinfo.Replace(QR_Card.NL, "<br>"));
            obj.MailBody = obj.MailBody.Replace("[$NOTE]", this.write_email_note.Replace(QR_Card.NL, "<br>"));
            obj.MailAttachments.Add(new mail_attachment(file));
            if (obj.Send(async))
            {
                System.Windows.Forms.MessageBox.Show(tsglobal.GPS(languageSection, "sendEmail_success_msgbox", obj.MailTo.Count), tsglobal.GFG("msgbox_caption_Done1"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                return true;
            } else
            {
                System.Windows.Forms.MessageBox.Show(tsglobal.GLS(languageSection, "sendEmail_fail_msgbox"), "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation);
                return false;
            }
        }

        /// <summary>
        /// Skipped entirely for demo cards. Both branches insert a new row, so every call records
        /// another card.
        /// </summary>
        private void dbSave(bool save_send_info = true)
        {
            if (this.is_demo) { return; }
            using (Devart.Data.MySql.MySqlConnection mycon = ToolKit.mysql.NewCN())
            {
                StringBuilder _sql = new StringBuilder();
                // Empty notes are stored as NULL rather than as empty strings.
                string note = !String.IsNullOrEmpty(this.note) ? this.note : null;
                string email_note = !String.IsNullOrEmpty(this.email_note) ? this.email_note : null;
                if (save_send_info)
                {
                    _sql.Append("INSERT INTO ts_qrcards (qrcard_name, date_creation, date_validation_start, date_validation_end, validation_length, validation_times, devices, `note`, email_note, email_to, email_send_date, created_by)");
                    _sql.Append(" VALUES (@name, @dcreation, @dvalid_s, @dvalid_e, @valid_l, @valid_t, @devices, @note, @e_note, @e_to, @e_send_d, @operator);");
                    // The values are passed positionally and must stay in the same order as the @
                    // placeholders in the SQL above.
                    mysql.Execute(_sql.ToString(), mycon, this.qrcard_uniquename, this.date_creation, this.date_validation_start, this.date_validation_end, this.validation_length, this.validation_times, String.Join(",", this.devices), note, email_note, this.get_addresses.ToArray(), DateTime.Now, tsglobal.app_profile_id);
                }
                else
                {
                    _sql.Append("INSERT INTO ts_qrcards (qrcard_name, date_creation, date_validation_start, date_validation_end, validation_length, validation_times, devices, `note`, created_by)");
                    _sql.Append(" VALUES (@name, @dcreation, @dvalid_s, @dvalid_e, @valid_l, @valid_t, @devices, @note, @operator);");
                    mysql.Execute(_sql.ToString(), mycon, this.qrcard_uniquename, this.date_creation, this.date_validation_start, this.date_validation_end, this.validation_length, this.validation_times, String.Join(",", this.devices), note, tsglobal.app_profile_id);
                }
            }          
        }


    }
}
