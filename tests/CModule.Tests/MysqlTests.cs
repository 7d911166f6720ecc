/*
 * Checks how ToolKit.mysql binds values and reports errors, each fact in a new empty database from
 * TestDatabase(null) that is dropped when the using block ends. Parameters are matched to values
 * by their first appearance in the SQL, enums and bools become numbers and a single list is spread
 * over the parameters. Execute swallows errors as false or 0 while the readers throw, and a
 * command given a connection runs inside that connection's open transaction.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Devart.Data.MySql;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// The binding and error rules of ToolKit.mysql against MariaDB.
    /// </summary>
    public class MysqlTests
    {
        /// <summary>
        /// The explicit value 2 is what the insert below stores for Kind.two, and the update then
        /// finds the row by a = 2.
        /// </summary>
        enum Kind { none, two = 2 }

        [Fact]
        public void Values_BindByFirstAppearance_RepeatedNamesOnce_EnumsAsNumbers_ListExpanded()
        {
            using (new TestDatabase(null))
            {
                Assert.True(mysql.Execute("CREATE TABLE t (id INT AUTO_INCREMENT PRIMARY KEY, a INT, b VARCHAR(20), c BLOB, d TINYINT(1))"));
                // Values go to @a, @b, @c, @d in order: Kind.two as 2, "x", the two bytes, true as
                // 1; the returned auto-increment id is 1 in a new table.
                int id = mysql.Execute_ReturnInsert("INSERT INTO t (a, b, c, d) VALUES (@a, @b, @c, @d)", Kind.two, "x", new byte[] { 1, 2 }, true);
                Assert.Equal(1, id);
                // @a appears twice but takes one value, so the two arguments fill @b = "y" and @a
                // = 2.
                Assert.True(mysql.Execute("UPDATE t SET b = @b WHERE a = @a OR a = @a", "y", 2));
                // The list is spread over the parameters: @a = 5 and @b = null, stored as NULL.
                Assert.True(mysql.Execute("INSERT INTO t (a, b) VALUES (@a, @b)", new List<object> { 5, null }));

                DataRow row = mysql.FillDR("SELECT * FROM t WHERE id = @id", mysql.NewCN(), id);
                Assert.Equal("y", row["b"]);
                Assert.Equal(new byte[] { 1, 2 }, (byte[])row["c"]);
                // TINYINT(1) reads back as a bool.
                Assert.True(row.Field<bool>("d"));
                Assert.Equal(DBNull.Value, mysql.FillDR("SELECT b FROM t WHERE a = @a", mysql.NewCN(), 5)["b"]);
                // A query with no row gives null, not an exception.
                Assert.Null(mysql.FillDR("SELECT * FROM t WHERE id = @id", mysql.NewCN(), 99));
                // Two rows: the first insert and the list insert; the update added none.
                Assert.Equal(2, mysql.Scalar<int>("SELECT COUNT(*) FROM t"));
            }
        }

        [Fact]
        public void Execute_ReturnsFalseOnAnError_WhileTheReadersThrow()
        {
            using (new TestDatabase(null))
            {
                // The missing table makes Execute return false instead of throwing.
                Assert.False(mysql.Execute("INSERT INTO missing (a) VALUES (@a)", 1));
                Assert.Equal(0, mysql.Execute_ReturnInsert("INSERT INTO missing (a) VALUES (@a)", 1));
                // Unlike the two calls above, FillDT lets the error through.
                Assert.ThrowsAny<Exception>(() => mysql.FillDT("SELECT * FROM missing"));
            }
        }

        [Fact]
        public void Commands_OnAConnection_JoinItsOpenTransaction()
        {
            using (new TestDatabase(null))
            {
                mysql.Execute("CREATE TABLE t (a INT)");
                using (MySqlConnection cn = mysql.NewCN())
                {
                    MySqlTransaction tr = cn.BeginTransaction();
                    // Passing cn runs the insert inside the transaction begun on it.
                    mysql.Execute("INSERT INTO t (a) VALUES (@a)", cn, 1);
                    Assert.Equal(1, mysql.Scalar<int>(cn, "SELECT COUNT(*) FROM t"));
                    // The overload without a connection opens another one and cannot see the
                    // uncommitted row.
                    Assert.Equal(0, mysql.Scalar<int>("SELECT COUNT(*) FROM t"));
                    tr.Rollback();
                }
                // After the rollback no connection sees the row.
                Assert.Equal(0, mysql.Scalar<int>("SELECT COUNT(*) FROM t"));
            }
        }

        [Fact]
        public void AlterTable_SkipsAnAddedColumnThatExists_AndADropOfOneThatDoesNot()
        {
            using (new TestDatabase(null))
            {
                mysql.Execute("CREATE TABLE t (a INT)");
                using (MySqlConnection cn = mysql.NewCN())
                {
                    var add = new[] { new TableField("b", ESQLAlterAction.ADD, "INT NULL") };
                    mysql.AlterTable(cn, "t", add);
                    // Adding a column that already exists is skipped without an error.
                    mysql.AlterTable(cn, "t", add);
                    // The upper-case names still find the lower-case table and column, so the
                    // lookup ignores case.
                    Assert.True(mysql.ColumnExists(cn, "T", "B"));
                    var drop = new[] { new TableField("b", ESQLAlterAction.DROP, null) };
                    mysql.AlterTable(cn, "t", drop);
                    // Dropping a column that is already gone is skipped as well.
                    mysql.AlterTable(cn, "t", drop);
                    Assert.False(mysql.ColumnExists(cn, "t", "b"));
                }
            }
        }
    }
}
