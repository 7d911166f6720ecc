using System;
using System.IO;
using ToolKit;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace CModule.Tests
{
    /// <summary>
    /// A database of its own on the MariaDB of db/mariadb.sh (127.0.0.1:3344, user iaccess), made as an
    /// installation makes it: db/schema.sql, then the application's schema upgrade
    /// (TS_Database.dbUpdate). ToolKit.mysql points at it while the test runs.
    /// </summary>
    public sealed class TestDatabase : IDisposable
    {
        public const string Server = "host=127.0.0.1;port=3344;user id=iaccess;password=<db-password>;";
        public readonly string Name = "test_" + Guid.NewGuid().ToString("N").Substring(0, 12);

        /// <summary>
        /// The main program's application object, as its start makes it.
        /// </summary>
        public static telvetix.TS_Application App
        {
            get
            {
                if (telvetix.mdlComune.APP == null)
                {
                    telvetix.mdlComune.APP = new telvetix.TS_Application("001");
                    tsglobal.Iapp = telvetix.mdlComune.APP;
                    Classes.Moduli.Comune.APP = telvetix.mdlComune.APP;
                    AppMultilanguage.init("en-US");
                }
                return telvetix.mdlComune.APP;
            }
        }

        /// <param name="schema">null: an empty database; "base": db/schema.sql only; otherwise upgraded.</param>
        public TestDatabase(string schema = "upgraded")
        {
            mysql.ConnectionString = Server;
            mysql.Execute("CREATE DATABASE " + Name + " CHARACTER SET utf8");
            App.Database.Addr = "127.0.0.1";
            App.Database.Name = Name;
            App.Database.GetConnectionString();
            if (schema == null)
                return;
            Assert.True(mysql.Execute(File.ReadAllText(Path.Combine(Root, "db", "schema.sql"))), "db/schema.sql loads");
            if (schema != "base")
                Assert.True(App.Database.dbUpdate(), "the schema upgrade runs");
        }

        public static string Root
        {
            get
            {
                string dir = AppDomain.CurrentDomain.BaseDirectory;
                while (!File.Exists(Path.Combine(dir, "Attendance.sln")))
                    dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
                return dir;
            }
        }

        public void Dispose()
        {
            mysql.Execute("DROP DATABASE " + Name);
            // the idle pooled connections to the dropped database would hold the server's connection limit
            MySqlConnector.MySqlConnection.ClearAllPools();
        }

        static class Assert
        {
            public static void True(bool value, string what)
            {
                if (!value) throw new InvalidOperationException(what + " failed");
            }
        }
    }
}
