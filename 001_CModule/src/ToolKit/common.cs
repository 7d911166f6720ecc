using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;

namespace ToolKit
{
    /// <summary>
    /// General helpers of the product. Marked as a VB standard module so that the VB library reaches
    /// its members unqualified, as its files do.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class common
    {
        /// <summary>
        /// The newline sequence used by the log writer and the mail texts.
        /// </summary>
        public static string NL => Environment.NewLine;

        /// <summary>
        /// True for an absolute http or https address.
        /// </summary>
        public static bool IsValidUri(string uri)
        {
            return Uri.TryCreate(uri, UriKind.Absolute, out Uri result)
                && (result.Scheme == Uri.UriSchemeHttp || result.Scheme == Uri.UriSchemeHttps);
        }

        /// <summary>
        /// AES-256-CBC of the UTF-8 text with a key derived from <paramref name="key"/>; a random IV is
        /// prefixed to the cipher text and the whole is returned as base64.
        /// </summary>
        public static string AES_Encrypt(string text, string key)
        {
            return Convert.ToBase64String(AES_Encrypt(Encoding.UTF8.GetBytes(text ?? ""), key, null));
        }

        /// <summary>
        /// Reverse of <see cref="AES_Encrypt(string, string)"/>.
        /// </summary>
        public static string AES_Decrypt(string text, string key)
        {
            return Encoding.UTF8.GetString(AES_Decrypt(Convert.FromBase64String(text), key, null));
        }

        /// <summary>
        /// AES-256-CBC, PKCS7. Key = SHA256(key). With an IV text the IV is MD5(iv) and the output is
        /// the bare cipher text; without one a random IV is generated and prefixed to the output.
        /// </summary>
        public static byte[] AES_Encrypt(byte[] data, string key, string iv)
        {
            using (Aes aes = NewAes(key, iv))
            {
                if (string.IsNullOrEmpty(iv))
                    aes.GenerateIV();
                using (var ms = new MemoryStream())
                {
                    if (string.IsNullOrEmpty(iv))
                        ms.Write(aes.IV, 0, aes.IV.Length);
                    using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                        cs.Write(data, 0, data.Length);
                    return ms.ToArray();
                }
            }
        }

        public static byte[] AES_Decrypt(byte[] data, string key, string iv)
        {
            using (Aes aes = NewAes(key, iv))
            {
                int offset = 0;
                if (string.IsNullOrEmpty(iv))
                {
                    byte[] prefix = new byte[16];
                    Array.Copy(data, prefix, 16);
                    aes.IV = prefix;
                    offset = 16;
                }
                using (ICryptoTransform dec = aes.CreateDecryptor())
                    return dec.TransformFinalBlock(data, offset, data.Length - offset);
            }
        }

        private static Aes NewAes(string key, string iv)
        {
            Aes aes = Aes.Create();
            aes.Mode = CipherMode.CBC;
            aes.Padding = PaddingMode.PKCS7;
            using (var sha = SHA256.Create())
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? ""));
            if (!string.IsNullOrEmpty(iv))
                using (var md5 = MD5.Create())
                    aes.IV = md5.ComputeHash(Encoding.UTF8.GetBytes(iv));
            return aes;
        }

        public static bool IsDBNullOrNothing(object value)
        {
            return value == null || value is DBNull;
        }

        /// <summary>
        /// MD5 of the UTF-8 text as 32 lower-case hex digits.
        /// </summary>
        public static string SimpleMD5(string text)
        {
            using (var md5 = MD5.Create())
            {
                var sb = new StringBuilder(32);
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes(text ?? "")))
                    sb.Append(b.ToString("x2"));
                return sb.ToString();
            }
        }

        private static readonly Random random = new Random();

        /// <summary>
        /// Random letters and digits, in lower case when <paramref name="lowerCase"/>.
        /// </summary>
        public static string RandomString(int length, bool lowerCase)
        {
            const string chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";
            var sb = new StringBuilder(length);
            lock (random)
                for (int i = 0; i < length; i++)
                    sb.Append(chars[random.Next(chars.Length)]);
            return lowerCase ? sb.ToString().ToLowerInvariant() : sb.ToString();
        }

        /// <summary>
        /// Centimetres in typographic points (1/72 inch).
        /// </summary>
        public static float CMtoP(double centimetres)
        {
            return (float)(centimetres / 2.54 * 72);
        }

        /// <summary>
        /// True for an address of the form name@domain.tld.
        /// </summary>
        public static bool EmailAddressCheck(string address)
        {
            return !string.IsNullOrWhiteSpace(address)
                && System.Text.RegularExpressions.Regex.IsMatch(address.Trim(), @"^[^@\s]+@[^@\s]+\.[^@\s]+$");
        }

        public static string ToJson(object obj, JsonSerializerSettings settings = null)
        {
            return JsonConvert.SerializeObject(obj, settings);
        }

        public static string ToJson<T>(T obj, JsonSerializerSettings settings)
        {
            return JsonConvert.SerializeObject(obj, typeof(T), settings);
        }

        public static T FromJson<T>(string json, JsonSerializerSettings settings = null)
        {
            return JsonConvert.DeserializeObject<T>(json, settings);
        }
    }
}
