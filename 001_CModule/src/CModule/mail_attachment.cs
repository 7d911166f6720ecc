/*
 * Holds one attachment as a file name plus its bytes encoded as Base64 text, built from a file on
 * disk, a byte array or a bitmap. Every constructor passes its bytes through convert_to_string,
 * which yields "" for empty input or on any exception. As a result, validate is false whenever
 * either the encoding or the name ended up empty.
 */
using telvetix;
using ToolKit;
using System;
using System.IO;
using System.Windows.Forms;

namespace CModule
{
    public class mail_attachment
    {
        public bool validate { get { return file_tobase64.Length > 0 && file_name.Length > 0; } }

        public string file_tobase64 = "";
        public string file_name = "";

        public mail_attachment(FileInfo file_info)
        {
            // A missing file leaves both fields at "", so validate returns false.
            if (file_info.Exists)
            {
                this.file_tobase64 = convert_to_string(File.ReadAllBytes(file_info.FullName));
                this.file_name = file_info.Name;
            }
        }

        public mail_attachment(byte[] file_bytes_, string file_name_)
        {
            this.file_name = file_name_;
            this.file_tobase64 = convert_to_string(file_bytes_);
        }

        public mail_attachment(System.Drawing.Bitmap file_image, string file_name_)
        {
            this.file_name = file_name_;
            MemoryStream ms = new MemoryStream();
            // RawFormat saves the image in the format it was loaded in, so the encoded bytes keep
            // that format.
            file_image.Save(ms, file_image.RawFormat);
            this.file_tobase64 = convert_to_string(ms.ToArray());
        }

        public string convert_to_string(byte[] file_bytes)
        {
            string file_base64_ = "";

            try
            {
                // A zero-length array returns "" without calling Convert; a null array throws on
                // Length, is logged and also yields "".
                if (file_bytes.Length > 0)
                {
                    file_base64_ = Convert.ToBase64String(file_bytes);
                }
            }
            catch (Exception ex)
            {
                file_base64_ = "";
                tsglobal.logger.WriteLine("[Ex]mail_attachment.convert_to_string(): " + ex.Message);
            }
            return file_base64_;
        }
    }
}
