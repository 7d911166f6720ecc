using System.IO;
using System.Text;

namespace ToolKit
{
    public static partial class common
    {
        /// <summary>
        /// The text of a file; "" when the file does not exist or cannot be read.
        /// </summary>
        public static string FileRead(string path)
        {
            try
            {
                return File.Exists(path) ? File.ReadAllText(path, Encoding.UTF8) : "";
            }
            catch (IOException)
            {
                return "";
            }
            catch (System.UnauthorizedAccessException)
            {
                return "";
            }
        }

        /// <summary>
        /// Writes <paramref name="text"/> to a file, creating its folder when missing: appended with
        /// <paramref name="append"/>, replacing the file otherwise. Without <paramref name="raw"/> the
        /// text is written as a line (a line break follows it unless it ends with one already; an empty
        /// text only creates the file, as the application log does); with it, exactly as given. UTF-8 without
        /// a byte order mark, so option and batch files stay readable by the tools that run them.
        /// False when the file cannot be written.
        /// </summary>
        public static bool FileWrite(string path, string text, bool append, bool raw)
        {
            try
            {
                string folder = Path.GetDirectoryName(Path.GetFullPath(path));
                if (!string.IsNullOrEmpty(folder))
                    Directory.CreateDirectory(folder);
                string content = text ?? "";
                if (!raw && content.Length > 0 && !content.EndsWith(NL))
                    content += NL;
                var utf8 = new UTF8Encoding(false);
                if (append)
                    File.AppendAllText(path, content, utf8);
                else
                    File.WriteAllText(path, content, utf8);
                return true;
            }
            catch (IOException)
            {
                return false;
            }
            catch (System.UnauthorizedAccessException)
            {
                return false;
            }
        }
    }
}
