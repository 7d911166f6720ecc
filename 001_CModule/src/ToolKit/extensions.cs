using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;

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

        public static decimal ToDecimal(this object value)
        {
            switch (value)
            {
                case null:
                case DBNull _:
                    return 0;
                case string s:
                    return decimal.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out decimal d) ? d : 0;
                default:
                    try { return Convert.ToDecimal(value, CultureInfo.InvariantCulture); }
                    catch { return 0; }
            }
        }

        public static float ToFloat(this object value)
        {
            return (float)value.ToDecimal();
        }

        public static bool IsDBNullOrNothing(this object value)
        {
            return common.IsDBNullOrNothing(value);
        }

        /// <summary>
        /// True for a text that reads as a number.
        /// </summary>
        public static bool IsNumeric(this string text)
        {
            return double.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, out _);
        }

        /// <summary>
        /// The text cut into pieces of <paramref name="length"/> characters (the last may be shorter).
        /// </summary>
        public static IEnumerable<string> SplitInSegmentsOf(this string text, int length)
        {
            var segments = new List<string>();
            for (int i = 0; i < text.Length; i += length)
                segments.Add(text.Substring(i, Math.Min(length, text.Length - i)));
            return segments;
        }

        public static IEnumerable<string> explode(string text, int length)
        {
            return text.SplitInSegmentsOf(length);
        }

        /// <summary>
        /// True for a dotted IPv4 address.
        /// </summary>
        public static bool IsValidIP(this string text)
        {
            string[] parts = (text ?? "").Split('.');
            return parts.Length == 4 && parts.All(p => byte.TryParse(p, NumberStyles.None, CultureInfo.InvariantCulture, out _));
        }

        public static int CountCharacter(this string text, char c)
        {
            return text.Count(x => x == c);
        }

        /// <summary>
        /// True while the task runs; false for no task.
        /// </summary>
        public static bool IsBusy(this Task task)
        {
            return task != null && !task.IsCompleted;
        }

        /// <summary>
        /// True for no buffer or one holding only zeros.
        /// </summary>
        public static bool empty(this byte[] buffer)
        {
            return buffer == null || buffer.All(b => b == 0);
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
