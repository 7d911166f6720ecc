using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace ToolKit
{
    /// <summary>
    /// Interval of <see cref="common.DateDiff"/>; the values are those of Microsoft.VisualBasic.DateInterval.
    /// </summary>
    public enum DateInterval
    {
        Year = 0,
        Quarter = 1,
        Month = 2,
        DayOfYear = 3,
        Day = 4,
        WeekOfYear = 5,
        Weekday = 6,
        Hour = 7,
        Minute = 8,
        Second = 9
    }

    public static partial class common
    {
        private const string CryptKey = "ToolKit.cryptStr";

        /// <summary>
        /// The reversible encoding of the settings passwords (the INI [database] Psw): with
        /// <paramref name="decrypt"/> false the UTF-8 bytes of the text are mixed with a key stream
        /// that depends on the key and on the position, and written as base64; with it true the
        /// reverse. A text that is not such an encoding decrypts to "".
        /// </summary>
        public static string cryptStr(string text, bool decrypt)
        {
            if (string.IsNullOrEmpty(text))
                return "";
            byte[] data;
            if (decrypt)
            {
                try { data = Convert.FromBase64String(text); }
                catch (FormatException) { return ""; }
            }
            else
            {
                data = Encoding.UTF8.GetBytes(text);
            }
            byte[] key = Encoding.UTF8.GetBytes(CryptKey);
            for (int i = 0; i < data.Length; i++)
                data[i] ^= (byte)(key[i % key.Length] + i * 31);
            if (!decrypt)
                return Convert.ToBase64String(data);
            try
            {
                return new UTF8Encoding(false, true).GetString(data);
            }
            catch (ArgumentException)
            {
                return "";
            }
        }

        /// <summary>
        /// The numeric form in which a cryptStr text is stored in the database (ts_settings Cod 3
        /// Val2): each character as its three-digit code. Reads the numeric form back to the text;
        /// with <paramref name="toNumbers"/> writes it. Anything but whole groups of three digits
        /// reads as "".
        /// </summary>
        public static string cryptNum(string text, bool toNumbers = false)
        {
            if (string.IsNullOrEmpty(text))
                return "";
            var sb = new StringBuilder();
            if (toNumbers)
            {
                foreach (char c in text)
                {
                    if (c > 999)
                        throw new ArgumentException("cryptNum: character out of range", nameof(text));
                    sb.Append(((int)c).ToString("000", CultureInfo.InvariantCulture));
                }
                return sb.ToString();
            }
            if (text.Length % 3 != 0)
                return "";
            for (int i = 0; i < text.Length; i += 3)
            {
                if (!int.TryParse(text.Substring(i, 3), NumberStyles.None, CultureInfo.InvariantCulture, out int code))
                    return "";
                sb.Append((char)code);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The lowest <paramref name="count"/> bits of a number, item 0 being bit 0 (with
        /// <paramref name="reverse"/>, item 0 is the highest of them). Settings pack several
        /// flags in one column this way; no value reads as 0.
        /// </summary>
        public static List<bool> ManyBinFromInt(object value, int count, bool reverse)
        {
            int number = value.ToInt();
            var bits = new List<bool>(count);
            for (int i = 0; i < count; i++)
                bits.Add((number & (1 << i)) != 0);
            if (reverse)
                bits.Reverse();
            return bits;
        }

        /// <summary>
        /// The reverse of <see cref="ManyBinFromInt"/>: the first flag is bit 0, the second bit 1...
        /// </summary>
        public static int ManyBinToInt(params bool[] bits)
        {
            int number = 0;
            for (int i = 0; i < bits.Length; i++)
                if (bits[i])
                    number |= 1 << i;
            return number;
        }

        /// <summary>
        /// The number of intervals from <paramref name="date1"/> to <paramref name="date2"/>, as
        /// Visual Basic's DateDiff counts them (negative when date2 is earlier); with
        /// <paramref name="absolute"/>, its absolute value.
        /// </summary>
        public static long DateDiff(DateInterval interval, DateTime date1, DateTime date2, bool absolute)
        {
            long diff = Microsoft.VisualBasic.DateAndTime.DateDiff((Microsoft.VisualBasic.DateInterval)(int)interval, date1, date2);
            return absolute ? Math.Abs(diff) : diff;
        }

        /// <summary>
        /// <see cref="EmailAddressCheck(string)"/>, where an empty address passes when
        /// <paramref name="allowEmpty"/>.
        /// </summary>
        public static bool EmailAddressCheck(string address, bool allowEmpty)
        {
            if (string.IsNullOrWhiteSpace(address))
                return allowEmpty;
            return EmailAddressCheck(address);
        }
    }
}
