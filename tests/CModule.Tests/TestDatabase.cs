using System;
using System.IO;
using ToolKit;

namespace CModule.Tests
{
    /// <summary>
    /// A database of its own on the MariaDB of db/mariadb.sh (127.0.0.1:3344, user iaccess), made from
    /// db/schema.sql; ToolKit.mysql points at it while the test runs.
    /// </summary>
    public sealed class TestDatabase : IDisposable
    {
        public const string Server = "host=127.0.0.1;port=3344;user id=iaccess;password=<db-password>;";
        public readonly string Name = "test_" + Guid.NewGuid().ToString("N").Substring(0, 12);

        public TestDatabase(bool baseSchema = true)
        {
            mysql.ConnectionString = Server;
            mysql.Execute("CREATE DATABASE " + Name + " CHARACTER SET utf8");
            mysql.ConnectionString = Server + "database=" + Name + ";";
            if (baseSchema)
                Assert.True(mysql.Execute(File.ReadAllText(Path.Combine(Root, "db", "schema.sql"))), "db/schema.sql loads");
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
