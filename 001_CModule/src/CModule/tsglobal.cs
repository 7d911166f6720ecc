using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using CModule.Classes.Moduli;
using telvetix;

namespace CModule
{
    /// <summary>
    /// Process-wide state shared by the product's programs: the running application, folders, proxy,
    /// log writer and the translation shortcuts. Marked as a VB standard module so that the VB library
    /// reaches its members unqualified, as its files do.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class tsglobal
    {
        /// <summary>
        /// The running application (the launcher or the main program).
        /// </summary>
        public static ITS_Application Iapp;

        public static bool system_online = false;

        public static ts_proxy tsProxy = new ts_proxy();

        /// <summary>
        /// Writer of the application log; null until the application starts it.
        /// </summary>
        public static LogWriter logger;

        /// <summary>
        /// Folders of the product, each ending with a separator.
        /// </summary>
        public static class Folder
        {
            private static readonly string S = Path.DirectorySeparatorChar.ToString();
            private const string Product = "iAccess";
            private const string Program = "TimeStudio";

            private static string Under(Environment.SpecialFolder root, params string[] parts)
            {
                return Path.Combine(Environment.GetFolderPath(root), Path.Combine(parts)) + S;
            }

            /// <summary>Machine-wide data: settings.ini, licence files, users.json.</summary>
            public static string App = Under(Environment.SpecialFolder.CommonApplicationData, Product, Program);
            /// <summary>Roaming data of the OS user: mysettings.ini.</summary>
            public static string User = Under(Environment.SpecialFolder.ApplicationData, Product, Program);
            /// <summary>Local data of the OS user: the installation, tools and logs.</summary>
            public static string UserLocal = Under(Environment.SpecialFolder.LocalApplicationData, Product, Program);
            public static string UserLocalLog = UserLocal + "Logs" + S;
            public static string Tmp = App + "tmp" + S;
            public static string UserDocs = Under(Environment.SpecialFolder.MyDocuments, Product, Program);
            public static string UserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + S;
            public static string ProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + S;
            public static string SE_Templates = App + "SE_Templates" + S;
        }

        /// <summary>
        /// Translation of <paramref name="key"/> in <paramref name="section"/>.
        /// </summary>
        public static string GLS(string section, string key)
        {
            return AppMultilanguage.GetLocalizedString(section, key);
        }

        /// <summary>
        /// Translation with its {placeholders} filled in order from <paramref name="args"/>.
        /// </summary>
        public static string GPS(string section, string key, params object[] args)
        {
            return AppMultilanguage.GetLocalizedAndParametrizedString(section, key, args);
        }

        /// <summary>
        /// Translation from the generic section.
        /// </summary>
        public static string GFG(string key)
        {
            return AppMultilanguage.GetFromGeneric(key);
        }

        /// <summary>
        /// Queues a line for the application log; with <paramref name="console"/> it is also written
        /// on the console. Before the log is started the line only goes to the console.
        /// </summary>
        public static void WriteLog(string text, bool console = false)
        {
            if (console || logger == null)
                Console.WriteLine(text);
            logger?.WriteLine(text);
        }

        public static void WriteException(string where, Exception ex)
        {
            WriteLog($"[Ex] {where}: {ex?.GetType().Name}: {ex?.Message}{ToolKit.common.NL}{ex?.StackTrace}");
        }

        /// <summary>
        /// Asks every running job to stop (the same flag as Comune.STOP_ALL).
        /// </summary>
        public static bool STOP_ALL
        {
            get => Comune.STOP_ALL;
            set => Comune.STOP_ALL = value;
        }

        public static bool DEBUG => Iapp != null && Iapp.Debug;

        /// <summary>
        /// The PC token of the running application.
        /// </summary>
        public static string token => Iapp?.PCTOKEN;

        /// <summary>
        /// Password of the web requests: the web token of the session.
        /// </summary>
        public static string WebPW() => Comune.WEBTOKEN;

        /// <summary>
        /// Profile of the operator logged in, written with what the operator creates.
        /// </summary>
        public static int app_profile_id = 0;

        /// <summary>
        /// Workers that report the progress of the background downloads, one a device family.
        /// </summary>
        public static BackgroundWorker bgDownload_ZK = NewWorker(), bgDownload_AV = NewWorker(), bgDownload_AV_old = NewWorker(),
            bgDownload_AVCom = NewWorker(), bgDownload_CV = NewWorker(), bgDownload_CMI = NewWorker();

        private static BackgroundWorker NewWorker() => new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };

        /// <summary>
        /// The waits the background jobs made, with where and how long.
        /// </summary>
        public static ConcurrentBag<AsyncOperationLog> async_logs = new ConcurrentBag<AsyncOperationLog>();

        private static void LogAsync(Stopwatch sw, string operation, string module, string stack, string note, bool log)
        {
            if (log)
                async_logs?.Add(new AsyncOperationLog { Operation = operation, Module = module, StackTrace = stack, Note = note, Waited = sw.Elapsed });
        }

        /// <summary>
        /// Waits for the task to end (a null task is not waited for).
        /// </summary>
        public static void LogWait(ref Task task, string operation, string module, string stack, string note, bool log)
        {
            var sw = Stopwatch.StartNew();
            task?.Wait();
            LogAsync(sw, operation, module, stack, note, log);
        }

        public static void LogSleep(int milliseconds, string operation, string module, string stack, string note, bool log)
        {
            var sw = Stopwatch.StartNew();
            Thread.Sleep(milliseconds);
            LogAsync(sw, operation, module, stack, note, log);
        }

        /// <summary>
        /// Pauses a polling loop for <paramref name="milliseconds"/>, or less when STOP_ALL is raised.
        /// </summary>
        public static void LogSpinUntil(int milliseconds, string operation, string module, string stack)
        {
            var sw = Stopwatch.StartNew();
            SpinWait.SpinUntil(() => STOP_ALL, milliseconds);
            LogAsync(sw, operation, module, stack, "", true);
        }

        /// <summary>
        /// A text read from a device without its NUL padding and surrounding blanks.
        /// </summary>
        public static string Pulisci(string text)
        {
            return (text ?? "").Replace("\0", "").Trim();
        }

        #region QR visitor cards

        /// <summary>
        /// Where the QR cards (image and PDF) are made.
        /// </summary>
        public static string qr_tmpFolder => Folder.Tmp + "QR" + Path.DirectorySeparatorChar;

        /// <summary>
        /// The logo printed on the cards and the picture of a hand holding a card.
        /// </summary>
        public static System.Drawing.Bitmap ia_logo => Properties.Resources.ia_logo;
        public static System.Drawing.Bitmap ia_hand_qr => Properties.Resources.ia_hand_qr;

        /// <summary>
        /// The TrueType font embedded in the card PDF.
        /// </summary>
        public static byte[] qrcard_font => Properties.Resources.qrcard_font;

        /// <summary>
        /// The HTML body of the card e-mail; [$INFO] and [$NOTE] take the card's text.
        /// </summary>
        public static string qrcard_email_text => Properties.Resources.qrcard_email_text;

        /// <summary>
        /// Sends a document to the default printer.
        /// </summary>
        public static void direct_print(string path)
        {
            Process.Start(new ProcessStartInfo(path) { Verb = "print", UseShellExecute = true, CreateNoWindow = true });
        }

        /// <summary>
        /// The image drawn at <paramref name="size"/>; with <paramref name="keepAspect"/> it keeps its
        /// proportions and fits inside that size.
        /// </summary>
        public static System.Drawing.Image ResizeImage(System.Drawing.Image image, System.Drawing.Size size, bool keepAspect)
        {
            int width = size.Width, height = size.Height;
            if (keepAspect)
            {
                double scale = Math.Min((double)size.Width / image.Width, (double)size.Height / image.Height);
                width = Math.Max(1, (int)(image.Width * scale));
                height = Math.Max(1, (int)(image.Height * scale));
            }
            var result = new System.Drawing.Bitmap(width, height);
            using (var g = System.Drawing.Graphics.FromImage(result))
            {
                g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                g.DrawImage(image, 0, 0, width, height);
            }
            return result;
        }

        /// <summary>
        /// The image encoded again as JPEG at <paramref name="quality"/> (0-100).
        /// </summary>
        public static System.Drawing.Image CompressImage(ref System.Drawing.Image image, int quality)
        {
            var jpeg = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                .First(c => c.FormatID == System.Drawing.Imaging.ImageFormat.Jpeg.Guid);
            var parameters = new System.Drawing.Imaging.EncoderParameters(1);
            parameters.Param[0] = new System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, (long)quality);
            var ms = new MemoryStream();
            image.Save(ms, jpeg, parameters);
            return System.Drawing.Image.FromStream(ms);
        }

        #endregion

        /// <summary>
        /// Integer value of a text as VB's CInt reads it (0 for no number).
        /// </summary>
        public static int CInt(string text)
        {
            return ToolKit.extensions.ToInt(Pulisci(text));
        }
    }
}
