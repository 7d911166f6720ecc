/*
 * Exercises two parts of the area and device-sync code against the database from TestDatabase: an
 * area's four association lists, and the table that records what each device was sent. The first
 * test builds a two-level area tree with a device under the lower area. It writes one entry to
 * each list and reads them back through a second tree. The second test saves users and a
 * fingerprint, pushes them to two devices through QueueAction, and then deletes and clears those
 * rows.
 */
using System.Data;
using System.Linq;
using telvetix;
using ToolKit;
using Xunit;

namespace CModule.Tests
{
    /// <summary>
    /// Permissions of the areas (ts_areas, ts_areadev_associations) and the device-sync queue
    /// (ts_devices_users).
    /// </summary>
    public class AreaAndQueueTests
    {
        [Fact]
        public void AreaAssociations_Updated_ReadBackIntoTheirFourLists()
        {
            using (new TestDatabase())
            {
                mysql.Execute("INSERT INTO ts_areas (tsa_id, tsa_name, tsa_parent_id) VALUES (1, 'Building', NULL), (2, 'Floor', 1)");
                new CModule.Devices.TS_Device { devName = "Gate", idArea = 2, Port = 4370 }.save();
                var tree = new AreaTree();
                tree.FillTree();
                AreaTreeObject floor = tree.Find(a => a.id == 2);
                // The device saved with idArea 2 appears as the floor's only subnode, and the
                // floor's parent is the Building area.
                Assert.Equal(("Building", "Gate"), (floor.Parent.name, floor.SubNodes.Single().name));

                floor.GetAssociations();
                Assert.Empty(floor.AuthItems);
                floor.AuthUsers.Add(10);
                floor.AuthDepartments.Add(3);
                floor.ExclUsers.Add(11);
                floor.ExclDepartments.Add(4);
                // Adding to any of the four lists marks the area as changed, and
                // UpdateAssociations clears that mark.
                Assert.True(floor.IsAssociationsChanged);
                floor.UpdateAssociations();
                Assert.False(floor.IsAssociationsChanged);

                // A second tree reads the rows back from the database, so the checks below do not
                // rest on the first tree's objects.
                var again = new AreaTree();
                again.FillTree();
                AreaTreeObject back = again.Find(a => a.id == 2);
                back.GetAssociations();
                Assert.False(back.RequiresSave);
                Assert.Equal(new[] { 10, 3, 11, 4 }, new[] { back.AuthUsers.Single(), back.AuthDepartments.Single(), back.ExclUsers.Single(), back.ExclDepartments.Single() });
                Assert.Equal(new[] { AssociationType.User, AssociationType.Department, AssociationType.ExclUser, AssociationType.ExclDepartment }, back.AuthItems.Select(i => i.assoc).ToArray());
                // Saving the unchanged lists again must still leave exactly four rows for area 2,
                // not duplicates.
                back.UpdateAssociations();
                Assert.Equal(4, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_areadev_associations WHERE ada_areadev_id = 2"));
                Assert.Empty(again.Find(a => a.id == 1).AuthItems);
            }
        }

        [Fact]
        public void Queue_SendsTheEnabledUsers_AndKeepsWhatEachDeviceWasSent()
        {
            using (new TestDatabase())
            {
                var anna = new CTS_User { idUser = 10, Username = "anna", Card = "123" };
                anna.Save(out UserSaveResult _);
                new CTS_User { idUser = 11, enabled = false }.Save(out UserSaveResult _);
                var cn = mysql.NewCN();
                new bioInfo { idUser = 10, bioType = bioType.ZK_FP, sData1 = "T" }.Save(cn);

                // Only user 10 comes back, and user 11, saved with enabled false, is left out. The
                // returned user carries the fingerprint saved above and the hash it had when
                // saved.
                CTS_User u = QueueAction.GetCTSUserListForQueue(cn).Values.Single();
                Assert.Equal(new object[] { 10, "T", anna.UserHash }, new object[] { u.idUser, u.Bio.Single().sData1, u.UserHash });

                // The flag is switched back in finally, so a failing save cannot leave it on for
                // the rest of the test.
                TestDatabase.App.Advanced.PersonalInfo_use = true;
                try
                {
                    // Device 5 gets an add, then an edit after the card change, and device 6 gets
                    // its row through Update.
                    new QueueAction(5, 10, QueueActionType.AddUser).Save(cn, u);
                    u.Card = "456";
                    new QueueAction(5, 10, QueueActionType.EditUser).Save(cn, u);
                    QueueAction.Update(cn, u, 6, true);
                }
                finally
                {
                    TestDatabase.App.Advanced.PersonalInfo_use = false;
                }
                var sent = mysql.FillDT("SELECT * FROM ts_devices_users ORDER BY idDevice").Rows.Cast<DataRow>().Select(r => new UserForQueue(r)).ToArray();
                // Rows are sorted by device. Device 5's row holds u's hash taken after the card
                // change, so the edit replaced the add's hash, along with u's bio hash. Device 6's
                // row has no bio hash.
                Assert.Equal(new object[] { 5, 10, u.UserHash, u.BioHash }, new object[] { sent[0].idDevice, sent[0].nUser, sent[0].data_hash, sent[0].bio_hash });
                Assert.NotEqual(anna.UserHash, u.UserHash);
                Assert.Null(sent[1].bio_hash);

                // Deleting user 10 from device 5 removes only that row and leaves device 6's.
                new QueueAction(5, 10, QueueActionType.DeleteUser).Save(cn, u);
                Assert.Equal(1, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_devices_users"));
                // Clear returns false with no user or with -1, and true when it removes user 10's
                // remaining row.
                Assert.False(QueueAction.Clear(cn));
                Assert.False(QueueAction.Clear(cn, -1));
                Assert.True(QueueAction.Clear(cn, 10));
                Assert.Equal(0, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_devices_users"));
            }
        }
    }
}
