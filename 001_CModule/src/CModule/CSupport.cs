/*
 * Loads a per-language translation table from an embedded zip of JSONC files, sets the process and
 * thread cultures, and answers text lookups by section and tag. init must run first: it sets the
 * culture, PreapareLanguagesData extracts and reads the dictionary text, LoadDictionary parses it
 * with keys normalized by FormatKey, LoadSEJson fills SeElements, and only then is CanTranslate
 * set. Lookups normalize their inputs the same way, return "???" for anything blank or absent, and
 * throw if init has not completed. While Apprendimento is on, each successful lookup is counted in
 * UsedTags, which UnusedTag later compares against the loaded dictionary.
 */
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using ToolKit;

namespace CModule
{
    public static class AppMultilanguage
    {
        /// <summary>
        /// The values of English, Italiano and Americano (0, 1, 2) equal the indices GetLanguagesId
        /// returns for en-GB, it-IT and en-US; it is an alias sharing Italiano's value 1.
        /// </summary>
        public enum MultilanguageLangs { @default = -2, undefined = -1, English = 0, Italiano, Americano, it = Italiano }

        /// <summary>
        /// When true, each successful lookup is recorded through MarkTag so UnusedTag can report
        /// tags that were never read.
        /// </summary>
        public static bool Apprendimento { get; set; } = false;

        /// <summary>
        /// Maps section name to (tag to text), with both keys normalized by FormatKey; it is null
        /// before init and is set to null by init if LoadDictionary fails to parse.
        /// </summary>
        private static ConcurrentDictionary<string, ConcurrentDictionary<string, string>> AppDictionary = null;
        /// <summary>
        /// Maps section to (tag to hit count), keyed with the same normalized names as
        /// AppDictionary; init replaces it with an empty map each time it runs.
        /// </summary>
        private static ConcurrentDictionary<string, ConcurrentDictionary<string, int>> UsedTags = null;

        private static CultureInfo _AppCultureInfo = null;
        /// <summary>
        /// Set only as the last step of init, so lookups keep throwing until both the dictionary
        /// and SeElements have loaded.
        /// </summary>
        private static bool AppTranslationsReady = false;

        /// <summary>
        /// One shared exception instance, thrown by init when no dictionary text came back.
        /// </summary>
        private static Exception _dicionaryLoadError = new Exception("File Dizionario non trovato");

        public static Exception DicionaryLoadError { get => _dicionaryLoadError; }

        private static ConcurrentDictionary<string, string> _seElements = null;
        /// <summary>
        /// Order matters: GetLanguagesId returns positions in this array.
        /// </summary>
        private static string[] _supportedLanguages = new string[] { "en-GB", "it-IT", "en-US" };

        private const string Generici = "Globals";

        public static ConcurrentDictionary<string, string> SeElements => _seElements;

        public static bool CanTranslate { get => AppTranslationsReady; }

        public static string[] SupportedLanguages => _supportedLanguages;

        /// <summary>
        /// This and the other culture properties read _AppCultureInfo, so they throw
        /// NullReferenceException before init has run.
        /// </summary>
        public static string LanguageCode { get => _AppCultureInfo.Name; }

        public static string CurrentCultureShortTime { get => _AppCultureInfo.DateTimeFormat.ShortTimePattern; }
        public static string CurrentCultureShortDate { get => _AppCultureInfo.DateTimeFormat.ShortDatePattern; }

        public static string CurrentCultureLongTime { get => _AppCultureInfo.DateTimeFormat.LongTimePattern; }
        public static string CurrentCultureLongDate { get => _AppCultureInfo.DateTimeFormat.LongDatePattern; }

        public static CultureInfo AppCultureInfo => _AppCultureInfo;

        /// <summary>
        /// The culture is set before the text is loaded, so if loading throws, the current and
        /// default thread cultures have already switched while CanTranslate keeps its previous
        /// value. An unknown code makes GetCultureInfo throw CultureNotFoundException before
        /// anything changes.
        /// </summary>
        public static void init(string language_code)
        {
            try
            {
                _AppCultureInfo = CultureInfo.GetCultureInfo(language_code);

                Thread.CurrentThread.CurrentCulture = _AppCultureInfo;
                Thread.CurrentThread.CurrentUICulture = _AppCultureInfo;

                // These defaults apply to threads created afterwards; the two lines above cover
                // only the calling thread.
                CultureInfo.DefaultThreadCurrentCulture = _AppCultureInfo;
                CultureInfo.DefaultThreadCurrentUICulture = _AppCultureInfo;

                string outStr = null;
                PreapareLanguagesData(language_code, out outStr);

                if (outStr == null)
                    throw DicionaryLoadError;

                AppDictionary = LoadDictionary(outStr);
                _seElements = LoadSEJson();

                // A fresh usage map for each init, so counts gathered under a previous language
                // are discarded.
                UsedTags = new ConcurrentDictionary<string, ConcurrentDictionary<string, int>>();
                AppTranslationsReady = true;
            }
            catch (TsDictionaryNotFoundException x)
            {
                throw x;
            }
            catch (Exception x)
            {
                throw x;
            }
        }

        /// <summary>
        /// Decodes the embedded SE resource as UTF-8 text and expects a flat JSON object of string
        /// to string. Keys are normalized by FormatKey; if two keys normalize to the same value,
        /// TryAdd keeps the one added first and drops the other.
        /// </summary>
        private static ConcurrentDictionary<string, string> LoadSEJson()
        {
            ConcurrentDictionary<string, string> elements = new ConcurrentDictionary<string, string>();
            string jsonString = new System.Text.UTF8Encoding(true).GetString(Properties.Resources.SE, 0, Properties.Resources.SE.Length);

            Dictionary<string, string> deserialized_jsonString = JsonConvert.DeserializeObject<Dictionary<string, string>>(jsonString);

            foreach (KeyValuePair<string, string> item in deserialized_jsonString)
            {
                string formattedKey = FormatKey(item.Key);
                elements.TryAdd(formattedKey, item.Value);
            }

            return elements;
        }

        /// <summary>
        /// Returns the tags not yet looked up, per section: a section absent from UsedTags
        /// contributes all its tags, and every other section contributes its tags minus the counted
        /// ones. For example, a section holding a, b and c where only b was read yields a and c. If
        /// Apprendimento was off, UsedTags stays empty and every tag is reported.
        /// </summary>
        public static ConcurrentDictionary<string, List<string>> UnusedTag()
        {
            List<string> sections = AppDictionary.Keys.Except(UsedTags.Keys).ToList();
            ConcurrentDictionary<string, List<string>> unused = new ConcurrentDictionary<string, List<string>>();

            foreach (string section in sections)
            {
                List<string> unusedTags = new List<string>();
                foreach (string tag in AppDictionary[section].Keys)
                {
                    unusedTags.Add(tag);
                }

                unused.TryAdd(section, unusedTags);
            }

            foreach (KeyValuePair<string, System.Collections.Concurrent.ConcurrentDictionary<string, int>> section_translation_usage in UsedTags)
            {
                string section = section_translation_usage.Key;
                // Indexing AppDictionary here works because MarkTag only records sections that a
                // lookup has already found in AppDictionary.
                List<string> unusedTags = AppDictionary[section].Keys.Except(section_translation_usage.Value.Keys).ToList();
                unused.TryAdd(section, unusedTags);
            }

            return unused;
        }

        /// <summary>
        /// Exact, case-sensitive match against _supportedLanguages: "it-IT" gives 1, while "it-it"
        /// or any unlisted code gives -1.
        /// </summary>
        public static int GetLanguagesId(string language_code)
        {
            for (int i = 0; i < _supportedLanguages.Length; i++)
            {
                if (_supportedLanguages[i] == language_code)
                    return i;
            }

            return -1;
        }

        /// <summary>
        /// Deserializes the nested JSON and rewrites every section and tag key into its FormatKey
        /// form. Any exception, including JSON that deserializes to null, is written to the console
        /// and results in a null return.
        /// </summary>
        private static ConcurrentDictionary<string, ConcurrentDictionary<string, string>> LoadDictionary(string json)
        {
            try
            {
                ConcurrentDictionary<string, ConcurrentDictionary<string, string>> dictionary = new ConcurrentDictionary<string, ConcurrentDictionary<string, string>>();

                dictionary = JsonConvert.DeserializeObject<ConcurrentDictionary<string, ConcurrentDictionary<string, string>>>(json);

                // Iterating over a ToArray snapshot lets the loop add and remove keys of the same
                // dictionary without breaking the enumeration.
                foreach (string section in dictionary.Keys.ToArray())
                {
                    string formattedKey = FormatKey(section);
                    ConcurrentDictionary<string, string> body = dictionary[section];

                    foreach (string key in dictionary[section].Keys.ToArray())
                    {
                        string formattedSubKey = FormatKey(key);

                        // A tag moves only when it is not already normalized and its normalized
                        // form is free; if both "Title" and "title" exist, "Title" stays under its
                        // original key and lookups, which normalize to "title", reach the other
                        // entry.
                        if (!body.Keys.Contains(formattedSubKey) && key != formattedSubKey)
                        {
                            body.TryAdd(formattedSubKey, body[key]);
                            body.TryRemove(key, out string badKey);
                        }
                    }

                    if (section == formattedKey)
                        dictionary[section] = body;
                    else
                    {
                        // If another section already normalizes to formattedKey, TryAdd fails
                        // while the following TryRemove still drops this section, so its tags are
                        // lost.
                        dictionary.TryAdd(formattedKey, body);
                        dictionary.TryRemove(section, out ConcurrentDictionary<string, string> bad_body);
                        bad_body = null;
                    }
                }

                return dictionary;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"[LoadDictionary Ex]: {ex}");
                return null;
            }
        }

        /// <summary>
        /// Performs the same lookup as GetLocalizedString, then fills placeholders by position, not
        /// by name: each {…} in the text, in order of appearance, takes the next argument, and only
        /// its first occurrence is replaced. For example, "{name} has {n} rows" with ("t1", 5)
        /// gives "t1 has 5 rows". Extra arguments are ignored, extra placeholders stay as they are,
        /// and a null argument makes ToString throw.
        /// </summary>
        public static string GetLocalizedAndParametrizedString(string section, string string_tag, params object[] args)
        {
            if (!CanTranslate || AppDictionary == null)
                throw new Exception($"[GetLocalizedString Ex]: MultilanguageManager Not Ready!");

            if (string.IsNullOrWhiteSpace(string_tag) || string.IsNullOrWhiteSpace(section))
                return "???";

            section = FormatKey(section);
            if (!AppDictionary.ContainsKey(section))
                return "???";

            string_tag = FormatKey(string_tag);

            if (!AppDictionary[section].ContainsKey(string_tag))
                return "???";

            if (Apprendimento)
                MarkTag(section, string_tag);

            // Line-break markers are expanded before placeholder matching, so {NL} and {vbCrLf}
            // are never treated as placeholders.
            string toRet = AppDictionary[section][string_tag].Replace("{NL}", Environment.NewLine);
            toRet = toRet.Replace("{vbCrLf}", "\r\n");

            if (args.Length == 0)
                return toRet;

            // The lazy .*? keeps each match to a single pair of braces: "{a} and {b}" yields {a}
            // and {b}, not one span from the first brace to the last.
            List<string> matchPattern = Regex.Matches(toRet, "(\\{.*?\\})").Cast<Match>().Select(x => x.Groups[1].Value).ToList();

            if (matchPattern.Count() > 0)
            {
                int minCount = Math.Min(matchPattern.Count, args.Length);

                for (int i = 0; i < minCount; i++)
                {
                    string pattern = matchPattern[i];
                    string value = args[i].ToString();

                    // Escaping makes the braces literal, and the count of 1 replaces only the
                    // leftmost remaining occurrence, so "{0} {0}" with the single argument 7
                    // becomes "7 {0}".
                    Regex r = new Regex(Regex.Escape(pattern));
                    toRet = r.Replace(toRet, value, 1);
                }
            }

            return toRet;
        }

        /// <summary>
        /// Normalizes section and tag with FormatKey, so "  Menu " and "menu" reach the same entry,
        /// then expands line-break markers. Blank input, an unknown section or an unknown tag all
        /// return "???"; the method throws only when init has not completed.
        /// </summary>
        public static string GetLocalizedString(string section, string string_tag)
        {
            if (!CanTranslate || AppDictionary == null)
                throw new Exception($"[GetLocalizedString Ex]: MultilanguageManager Not Ready!");

            if (string.IsNullOrWhiteSpace(string_tag) || string.IsNullOrWhiteSpace(section))
                return "???";

            section = FormatKey(section);
            if (!AppDictionary.ContainsKey(section))
                return "???";

            string_tag = FormatKey(string_tag);

            if (!AppDictionary[section].ContainsKey(string_tag))
                return "???";

            if (Apprendimento)
                MarkTag(section, string_tag);

            return AppDictionary[section][string_tag].Replace("{NL}", Environment.NewLine).Replace("{vbCrLf}", "\r\n"); ;
        }

        /// <summary>
        /// Behaves like GetLocalizedString with the section fixed to Generici, which normalizes to
        /// "globals".
        /// </summary>
        public static string GetFromGeneric(string string_tag)
        {
            if (!CanTranslate || AppDictionary == null)
                throw new Exception($"[GetLocalizedString Ex]: MultilanguageManager Not Ready!");

            if (string.IsNullOrWhiteSpace(string_tag))
                return "???";

            string section = FormatKey(Generici);
            if (!AppDictionary.ContainsKey(section))
                return "???";

            string_tag = FormatKey(string_tag);

            if (!AppDictionary[section].ContainsKey(string_tag))
                return "???";

            if (Apprendimento)
                MarkTag(section, string_tag);

            return AppDictionary[section][string_tag].Replace("{NL}", Environment.NewLine).Replace("{vbCrLf}", "\r\n");
        }

        /// <summary>
        /// Creates a counter at 1 on a tag's first use and increments it afterwards; it is called
        /// only after a lookup succeeded, so every recorded section and tag exists in
        /// AppDictionary.
        /// </summary>
        private static void MarkTag(string section, string string_tag)
        {
            if (!UsedTags.ContainsKey(section))
            {
                ConcurrentDictionary<string, int> section_key_counters = new ConcurrentDictionary<string, int>();
                section_key_counters.TryAdd(string_tag, 1);
                UsedTags.TryAdd(section, section_key_counters);
                return;
            }

            if (!UsedTags[section].Keys.Contains(string_tag))
            {
                UsedTags[section].TryAdd(string_tag, 1);
                return;
            }

            UsedTags[section][string_tag]++;
        }

        public static string WriteDay(DayOfWeek iDay)
        {
            return _AppCultureInfo.DateTimeFormat.GetDayName(iDay).FirstCharToUpper();
        }

        public static string WriteDayShort(DayOfWeek iDay)
        {
            return _AppCultureInfo.DateTimeFormat.GetAbbreviatedDayName(iDay).FirstCharToUpper();
        }

        /// <summary>
        /// GetMonthName accepts 1 to 13; any other value throws ArgumentOutOfRangeException.
        /// </summary>
        public static string WriteMonth(int Month)
        {
            return _AppCultureInfo.DateTimeFormat.GetMonthName(Month).UppercaseFirst();
        }

        public static string WriteMonthShort(int Month)
        {
            return _AppCultureInfo.DateTimeFormat.GetAbbreviatedMonthName(Month).UppercaseFirst();
        }

        /// <summary>
        /// Lower-cases with the current culture, which init sets, then trims; null, empty and
        /// whitespace-only input all become "". Example: "  Globals " becomes "globals".
        /// </summary>
        private static string FormatKey(this string key)
        {
            if (string.IsNullOrWhiteSpace(key))
                return "";

            key = key.ToLower();
            key = key.Trim();

            return key;
        }


        /// <summary>
        /// Writes the embedded languages zip to a temporary .zip file, extracts it into a languages
        /// folder under the temp path, and reads &lt;code&gt;.jsonc, falling back to en-US.jsonc
        /// when the requested file is absent. The zip and the extracted folder are deleted after a
        /// successful read. Any exception is logged and rethrown, with outString left null.
        /// </summary>
        private static void PreapareLanguagesData(string language_code, out string outString)
        {
            outString = null;
            string toSearch = language_code + ".jsonc";

            try
            {
                string path = Path.GetTempFileName() + ".zip";
                File.Create(path).Close();
                // WriteAllBytes overwrites the empty file created on the line above.
                File.WriteAllBytes(path, Properties.Resources.languages);

                new FastZip().ExtractZip(path, Path.GetTempPath() + "languages\\" , "");
                string wantedPath = Path.GetTempPath() + "languages\\" + toSearch;

                if (!File.Exists(wantedPath))
                {
                    wantedPath = Path.GetTempPath() + "languages\\" + "en-US.jsonc";

                    if (!File.Exists(wantedPath))
                        throw new Exception("Dictionary File Not Found");
                }

                outString = File.ReadAllText(wantedPath);

                if (File.Exists(path))
                    File.Delete(path);

                if (Directory.Exists(Path.GetTempPath() + "languages\\"))
                    Directory.Delete(Path.GetTempPath() + "languages\\", true);

            }
            catch (Exception ex)
            {
                Console.WriteLine($"[PreapareLanguagesData Ex]: {ex.Message}");
                outString = null;
                throw ex;
            }
        }
    }

    /// <summary>
    /// An exception that carries only a message; init rethrows it unchanged.
    /// </summary>
    public class TsDictionaryNotFoundException : Exception
    {
        public TsDictionaryNotFoundException(string message) : base(message)
        {
        }
    }
}
