/*
 * Exercises three helpers on their own: a PeriodicTask that repeats an action until its kill
 * condition holds and then reports through ProcessFinished, ExportingOptions saved to and loaded
 * back from a named ini section, and the content hashes of a CloudStructure department tree and
 * access profile. The facts share no state except tsglobal.Iapp, which the hash fact sets from
 * TestDatabase.App first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using telvetix;
using telvetix.report;
using Xunit;
using static CModule.CloudStructure;

namespace CModule.Tests
{
    /// <summary>
    /// PeriodicTask, ExportingOptions and the SmartSync hashes of CloudStructure.
    /// </summary>
    public class HelperClassTests
    {
        [Fact]
        public void PeriodicTask_RepeatsUntilItsKillCondition_ThenReportsKilled_AndDisposed()
        {
            int runs = 0;
            var events = new List<PeriodicTask.PTaskEvent>();
            var killed = new ManualResetEventSlim();
            // The kill condition reads the counter the action raises: false after runs 1 and 2,
            // true after run 3, so exactly three runs are expected.
            var task = new PeriodicTask(() => runs++, () => runs >= 3, 10, 50);
            // Only the Killed event releases the wait handle, so the test does not have to poll.
            task.ProcessFinished += (s, e) => { events.Add(e.TaskState); if (e.TaskState == PeriodicTask.PTaskEvent.Killed) killed.Set(); };

            Assert.True(killed.Wait(5000));
            // The pause gives a late fourth run or an extra event time to show up before the
            // counts are checked.
            Thread.Sleep(50);
            Assert.Equal(3, runs);
            Assert.True(task.IsDisposed);
            task.Dispose();
            // The test's own Dispose must add no second Disposed event; the list is exactly
            // Killed, then Disposed.
            Assert.Equal(new[] { PeriodicTask.PTaskEvent.Killed, PeriodicTask.PTaskEvent.Disposed }, events.ToArray());
        }

        [Fact]
        public void ExportingOptions_SavedToAnIniSection_LoadBack_AndAMissingFileKeepsTheDefaults()
        {
            string ini = Path.Combine(Path.GetTempPath(), "export-" + Guid.NewGuid().ToString("N") + ".ini");
            try
            {
                // pageHeight is left unset here, so the 11.7 read back below is the value a fresh
                // ExportingOptions carries.
                new ExportingOptions { orientation = ExportingOptions.EOrientaion.Vertical, pageSize = ExportingOptions.EPageSize.Custom, pageWidth = 5.5, marginLeft = 0.75, lockedProportion = false }
                    .SaveToIni(ini, "Report");
                var back = new ExportingOptions(ini, "Report");
                Assert.Equal(new object[] { ExportingOptions.EOrientaion.Vertical, ExportingOptions.EPageSize.Custom, 5.5, 0.75, 11.7, false },
                    new object[] { back.orientation, back.pageSize, back.pageWidth, back.marginLeft, back.pageHeight, back.lockedProportion });
                // A section that was never written yields the A4 default.
                Assert.Equal(ExportingOptions.EPageSize.A4, new ExportingOptions(ini, "Other").pageSize);
                Assert.Equal(ExportingOptions.EOrientaion.Horizontal, new ExportingOptions(ini + ".missing", "Report").orientation);
            }
            finally
            {
                // Runs even when an assertion fails; File.Delete does nothing if the file was
                // never made.
                File.Delete(ini);
            }
        }

        [Fact]
        public void CloudHashes_FollowTheWholeDepartmentTree_AndTheProfileFields()
        {
            tsglobal.Iapp = TestDatabase.App;
            // Builds a new tree on each call: "General" (1) holding "Production" (2, parent 1)
            // with user 10 named by the argument, so equal arguments give equal content in
            // distinct objects.
            sa_dept Tree(string userName) => new sa_dept
            {
                did = 1, dn = "General",
                du = new Dictionary<int, sa_user_in_dept>(),
                sd = new Dictionary<int, sa_dept> { [2] = new sa_dept { did = 2, pd = 1, dn = "Production", sd = new Dictionary<int, sa_dept>(),
                    du = new Dictionary<int, sa_user_in_dept> { [10] = new sa_user_in_dept { u_num = 10, d_id = 2, u_n = userName } } } }
            };

            Assert.Equal(Tree("Anna").GetHash(), Tree("Anna").GetHash());
            Assert.Equal(Tree("Anna").GetHashCode(), Tree("Anna").GetHashCode());
            Assert.Equal(32, Tree("Anna").GetHash().Length);
            // One letter of the nested user's name changes the hash, so hashing reaches
            // sub-departments and their users.
            Assert.NotEqual(Tree("Anna").GetHash(), Tree("Anne").GetHash());

            var profile = new sa_access_profile { linkUser = 10, idDept = 2, level = sa_profile_level.user };
            string hash = profile.Hash();
            profile.level = sa_profile_level.Supervisor;
            // Changing only the level changes the profile hash.
            Assert.NotEqual(hash, profile.Hash());
        }
    }
}
