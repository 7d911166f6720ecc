/*
 * Saves CTS_User objects inside a TestDatabase and loads them back, either by database id
 * (idUser_db) or by user number with false as the second argument, checking names, rules, card
 * formats and the picture. Save is checked for refusing a number out of range or already in use,
 * and for keeping stored fields on a partial save. Biometric rows written through bioInfo are read
 * back through GetBio in type and index order, and BioHash is compared before and after a change.
 */
using System.Linq;
using telvetix;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// CTS_User on ts_users, ts_users_rules and ts_users_bio.
    /// </summary>
    public class UserTests
    {
        [Fact]
        public void NewUser_Saved_LoadsByDatabaseIdAndByNumber_WithItsRulesPictureAndCards()
        {
            using (new TestDatabase())
            {
                var u = new CTS_User { idUser = 42, Cognome = "Rossi", Nome = "Anna", Card = "305419896", Pict = new byte[] { 1, 2, 3 } };
                u.Rules.use_dept_abs = false;
                Assert.True(u.Save(out UserSaveResult result));
                Assert.Equal(UserSaveResult.success_created, result);

                var byId = new CTS_User(u.idUser_db);
                // The second argument false makes 42 a user number, not a database id; both loads
                // find the same row.
                var byNumber = new CTS_User(42, false);
                Assert.Equal(u.idUser_db, byNumber.idUser_db);
                // The full name is Cognome, then Nome, then the number in brackets.
                Assert.Equal("Rossi Anna [42]", byId.GetFullNameWithID);
                Assert.Equal("Rossi Anna", byNumber.Username);
                Assert.False(byNumber.Rules.use_dept_abs);
                // use_dept_plan was never set and comes back true, while use_dept_abs keeps the
                // false that was saved.
                Assert.True(byNumber.Rules.use_dept_plan);
                Assert.Equal("78 56 34 12", byId.CardIRIS);
                Assert.Equal("", byId.GetCard(8));

                byId.Pict = null;
                // Pict was cleared, so the bytes seen afterwards must have been read back from the
                // database on the new connection.
                byId.GetPict(mysql.NewCN());
                Assert.Equal(new byte[] { 1, 2, 3 }, byId.Pict);
                // A number with no row leaves the user uninitialized.
                Assert.False(new CTS_User(43, false).IsInitialized);
            }
        }

        [Fact]
        public void Save_RefusesANumberOutOfRangeOrHeldByAnother_AndAPartialSaveKeepsTheStoredFields()
        {
            using (new TestDatabase())
            {
                // 1000000 is refused as an invalid number before anything is written.
                Assert.False(new CTS_User { idUser = 1000000 }.Save(out UserSaveResult result));
                Assert.Equal(UserSaveResult.invalid_user_number, result);

                var first = new CTS_User { idUser = 1, Username = "lbianchi", Cognome = "Bianchi", email = "b@example.com", enabled = false };
                first.Save(out result);
                var second = new CTS_User { idUser = 2 };
                second.Save(out result);
                second.idUser = 1;
                // Changing the second user's number to one held by the first is refused, and
                // neither row changes.
                Assert.False(second.Save(out result));
                Assert.Equal(UserSaveResult.creation_failed_alredy_exist, result);

                var merged = new CTS_User { idUser = 1, Nome = "Luca" };
                // true makes this a partial save: the fields this object leaves unset keep their
                // stored values, and only Nome is added.
                Assert.True(merged.Save(out result, true));
                Assert.Equal(UserSaveResult.success_edited, result);
                var back = new CTS_User(1, false);
                Assert.Equal(new[] { "lbianchi", "Bianchi", "Luca", "b@example.com" }, new[] { back.Username, back.Cognome, back.Nome, back.email });
                Assert.False(back.enabled);
                // The merge edits the existing row and adds no second row for number 1.
                Assert.Equal(1, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_users WHERE idUser = 1"));
            }
        }

        [Fact]
        public void Biometrics_SavedAndReadByUserNumber_InTypeAndIndexOrder_WithAHashThatFollowsThem()
        {
            using (new TestDatabase())
            {
                var u = new CTS_User { idUser = 7 };
                // BioHash is null until biometrics have been read.
                Assert.Null(u.BioHash);
                // Index 2 is saved before index 1, so the order that GetBio returns shows that it
                // sorts.
                foreach (var b in new[] { new bioInfo { idUser = 7, bioType = bioType.ZK_FP, bioIndex = 2, sData1 = "B" },
                                          new bioInfo { idUser = 7, bioType = bioType.ZK_FP, bioIndex = 1, sData1 = "A" } })
                    b.Save(mysql.NewCN());

                Assert.Equal(new[] { "A", "B" }, u.GetBio().Select(b => b.sData1));
                string hash = u.BioHash;
                u.Bio[0].sData1 = "changed";
                u.SaveBio();
                var again = new CTS_User { idUser = 7 };
                again.GetBio();
                Assert.Equal("changed", again.Bio[0].sData1);
                // A fresh object reads the changed data written by SaveBio, and its hash differs
                // from the hash taken before.
                Assert.NotEqual(hash, again.BioHash);
            }
        }
    }
}
