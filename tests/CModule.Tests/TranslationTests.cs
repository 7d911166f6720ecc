using System;
using System.IO;
using System.Threading;
using Xunit;

namespace CModule.Tests
{
    public class TranslationTests
    {
        public TranslationTests()
        {
            AppMultilanguage.init("en-US");
        }

        [Fact]
        public void Lookup_IgnoresCase_AndGivesQuestionMarksForUnknownKeys()
        {
            Assert.Equal("Set Proxy", tsglobal.GLS("launcher", "BTN_PROXY"));
            Assert.Equal("???", tsglobal.GLS("Launcher", "no_such_key"));
            Assert.Equal("???", tsglobal.GLS("no_such_section", "btn_proxy"));
        }

        [Fact]
        public void Parametrized_FillsThePlaceholdersInOrder()
        {
            Assert.Equal("Not enough free space on drive C:", tsglobal.GPS("Launcher", "msgbx_diskspace", "C:"));
        }

        [Fact]
        public void Init_ALanguageWithoutItsFile_FallsBackToEnglish_InItsCulture()
        {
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
            writer.WriteLine("one\u0007");
            writer.Write("two");
            SpinWait.SpinUntil(() => lines.Count == 2, 5000);
            writer.Close();
            Assert.Equal(new[] { "one" + Environment.NewLine, "two" }, lines.ToArray());
        }
    }
}
