/*
 * Loads the en-US texts before each test and checks lookups through tsglobal.GLS and GPS: a key or
 * section that is not found gives "???", and placeholders are filled. One test reads the .cs and
 * .vb sources of three project folders, finds every lookup with a fixed section and key using
 * regular expressions, and requires each one to have a text. Another switches to it-IT, which has
 * no file of its own. LogWriterTests checks that LogWriter hands its lines to a callback in order.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace CModule.Tests
{
    public class TranslationTests
    {
        public TranslationTests()
        {
            // xUnit makes a new instance for each test, so every test starts from en-US, including
            // after the it-IT switch below.
            AppMultilanguage.init("en-US");
        }

        [Fact]
        public void Lookup_IgnoresCase_AndGivesQuestionMarksForUnknownKeys()
        {
            Assert.Equal("Set Proxy", tsglobal.GLS("launcher", "BTN_PROXY"));
            Assert.Equal("???", tsglobal.GLS("Launcher", "no_such_key"));
            Assert.Equal("???", tsglobal.GLS("no_such_section", "btn_proxy"));
        }

        /// <summary>
        /// Each lookup of the code with a fixed key (a literal or nameof) in a fixed section (a literal,
        /// or a field set to one in its file or in the main file of its class: Name.vb for Name.2.vb,
        /// Program.cs for Program.X), and the loop names of the template tree, find their text.
        /// </summary>
        [Fact]
        public void EveryFixedLookupOfTheCode_FindsItsText()
        {
            // Every source file is read once into a dictionary keyed by its path; Section also
            // uses the keys to test whether a main file exists.
            var files = new[] { "001_CModule", "002_Launcher", "003_telvetix" }
                .SelectMany(d => Directory.GetFiles(Path.Combine(TestDatabase.Root, d), "*.*", SearchOption.AllDirectories))
                .Where(f => f.EndsWith(".cs") || f.EndsWith(".vb")).ToDictionary(f => f, File.ReadAllText);
            string Section(string file, string owner, string field)
            {
                // If the owner is empty or Me, the main file is the file's name up to its first
                // dot, so Name.2.vb gives Name.vb; otherwise the owner names it, so Program.X
                // gives Program.cs in the same folder.
                string main = Path.Combine(Path.GetDirectoryName(file), (owner == "" || owner == "Me" ? Path.GetFileName(file).Split('.')[0] : owner) + Path.GetExtension(file));
                // The pattern matches both field = "Word" and the VB field As String = "Word"; the
                // value is taken from the file first, then the main file, and is null when neither
                // has one.
                return new[] { file, main }.Where(files.ContainsKey).Select(f => Regex.Match(files[f], $@"\b{field}(\s+As\s+\w+)?\s*=\s*""(\w+)""").Groups[2].Value).FirstOrDefault(v => v != "");
            }
            // GFG( always reads the Globals section; GLS( and GPS( take a literal section or an
            // owner.field; the key is a literal or a nameof argument.
            var lookups = files.SelectMany(f => Regex.Matches(f.Value, @"\b(?:(?<generic>GFG)\(|(?:GLS|GPS)\(\s*(?:""(?<section>\w+)""|(?:(?<owner>\w+)\.)?(?<field>\w+))\s*,)\s*(?:""(?<key>\w+)""|nameof\((?<key>\w+)\))")
                .Cast<Match>().Select(m => (file: Path.GetFileName(f.Key), key: m.Groups["key"].Value,
                    section: m.Groups["generic"].Success ? "Globals" : m.Groups["section"].Success ? m.Groups["section"].Value : Section(f.Key, m.Groups["owner"].Value, m.Groups["field"].Value)))).ToList();
            // The range keeps the regular expression honest: a count far below or above it means
            // the pattern matches too little or too much.
            Assert.InRange(lookups.Count, 200, 1000);
            // A section that could not be resolved counts as a failure, just as a lookup that
            // returns "???" does.
            Assert.Empty(lookups.Where(l => l.section == null || tsglobal.GLS(l.section, l.key) == "???"));
            Assert.DoesNotContain("???", telvetix.mdlComune.LoopTypeToString(telvetix.LoopType.Custom) + telvetix.mdlComune.LoopTypeToString((telvetix.LoopType)511));
        }

        [Fact]
        public void Parametrized_FillsThePlaceholdersInOrder()
        {
            // The "C:" argument fills the text's placeholder.
            Assert.Equal("Not enough free space on drive C:", tsglobal.GPS("Launcher", "msgbx_diskspace", "C:"));
        }

        [Fact]
        public void Init_ALanguageWithoutItsFile_FallsBackToEnglish_InItsCulture()
        {
            // it-IT has no language file, so texts fall back to English while the day names follow
            // the Italian culture.
            AppMultilanguage.init("it-IT");
            Assert.Equal("it-IT", AppMultilanguage.LanguageCode);
            Assert.Equal("Start", tsglobal.GLS("Launcher", "startApp"));
            Assert.Equal("Lunedì", AppMultilanguage.WriteDay(DayOfWeek.Monday));
        }
    }

    public class LogWriterTests
    {
        [Fact]
        public void Lines_ReachTheWriter_InOrder_Cleaned()
        {
            var lines = new System.Collections.Concurrent.ConcurrentQueue<string>();
            var writer = new LogWriter();
            writer.Start(lines.Enqueue);
            // WriteLine appends Environment.NewLine, and the bell character is removed before the
            // line reaches the callback.
            writer.WriteLine("one\u0007");
            writer.Write("two");
            // Delivery is awaited, for up to five seconds, before Close, and the order is checked
            // afterwards.
            SpinWait.SpinUntil(() => lines.Count == 2, 5000);
            writer.Close();
            Assert.Equal(new[] { "one" + Environment.NewLine, "two" }, lines.ToArray());
        }
    }
}
