using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Text;

namespace ToolKit
{
    /// <summary>
    /// Extension methods of the product. Marked as a VB standard module so that the VB library reaches
    /// them unqualified or as ToolKit.Member, as its files do.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class extensions
    {
        /// <summary>
        /// Integer value of numbers, numeric text, bools and enums; 0 for null, DBNull and text that is
        /// no number.
        /// </summary>
        public static int ToInt(this object value)
        {
            switch (value)
            {
                case null:
                case DBNull _:
                    return 0;
                case Enum e:
                    return Convert.ToInt32(e);
                case bool b:
                    return b ? 1 : 0;
                case string s:
                    if (int.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out int i))
                        return i;
                    if (double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out double d))
                        return (int)Math.Round(d);
                    if (bool.TryParse(s.Trim(), out bool sb))
                        return sb ? 1 : 0;
                    return 0;
                default:
                    try { return Convert.ToInt32(value, CultureInfo.InvariantCulture); }
                    catch { return 0; }
            }
        }

        /// <summary>
        /// True for true, "true"/"True", "1" and any non-zero number.
        /// </summary>
        public static bool ToBool(this object value)
        {
            switch (value)
            {
                case null:
                case DBNull _:
                    return false;
                case bool b:
                    return b;
                case string s:
                    if (bool.TryParse(s.Trim(), out bool r))
                        return r;
                    return s.ToInt() != 0;
                default:
                    return value.ToInt() != 0;
            }
        }

        public static string ToJson(this object obj)
        {
            return common.ToJson(obj);
        }

        public static T FromJson<T>(this string json)
        {
            return common.FromJson<T>(json);
        }

        public static void SetProxy(this WebClient client, WebProxy proxy)
        {
            if (proxy != null)
                client.Proxy = proxy;
        }

        public static void SetProxy(this WebRequest request, WebProxy proxy)
        {
            if (proxy != null)
                request.Proxy = proxy;
        }

        /// <summary>
        /// Drops control characters; line breaks and tabs are kept unless <paramref name="removeNewLines"/>.
        /// </summary>
        public static string CleanString(this string text, bool removeNewLines)
        {
            if (text == null)
                return "";
            var sb = new StringBuilder(text.Length);
            foreach (char c in text)
            {
                if (char.IsControl(c) && (removeNewLines || (c != '\r' && c != '\n' && c != '\t')))
                    continue;
                sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Free bytes available on the drive.
        /// </summary>
        public static long GetTotalFreeSpace(this DriveInfo drive)
        {
            return drive.AvailableFreeSpace;
        }

        /// <summary>
        /// The text with its first character in upper case.
        /// </summary>
        public static string FirstCharToUpper(this string text)
        {
            if (string.IsNullOrEmpty(text))
                return text ?? "";
            return char.ToUpper(text[0]) + text.Substring(1);
        }

        public static string UppercaseFirst(this string text)
        {
            return text.FirstCharToUpper();
        }
    }
}
