/*
 * Tests each terminal driver against in-process simulators of its SDK, with a temporary database
 * for each test. Seed resets and fills the simulator that serves a device type. NewDevice saves a
 * ts_devices row and builds the driver back through TS_Device.FromID. The tests then call the
 * driver and compare what it returns, or what the simulator holds. The simulators and the
 * background workers are static and shared, so each test reseeds before use and Background
 * detaches its handlers afterwards; inside a test the order is Seed, NewDevice, then Connect,
 * before any read or write.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using CMITech.Client;
using CMITech.Client.Entities;
using CModule.Devices;
using CVIOACCESS_COM;
using telvetix;
using ToolKit;
using Xunit;
using zkemkeeper;

namespace CModule.Tests
{
    /// <summary>
    /// Every device driver through its SDK stand-in: each test seeds the simulated terminal of the
    /// driver with two users and three punches and builds the device from its ts_devices row.
    /// </summary>
    public class DeviceTests
    {
        /// <summary>
        /// The punches fall at T0, T0 plus one hour and T0 plus nine hours, which is the order the
        /// record tests expect them back in.
        /// </summary>
        static readonly DateTime T0 = new DateTime(2024, 3, 4, 8, 0, 5);
        // the three punches: user, time, in (0) or out (1), the terminal's log mode, work code
        static readonly (int user, DateTime time, int inout, int mode, int code)[] Punches =
            { (1, T0, 0, 1, 0), (2, T0.AddHours(1), 1, 2, 5), (1, T0.AddHours(9), 1, 15, 0) };

        /// <summary>
        /// Join blocks until the thZK thread started by init_devices_sockets ends, so its work is
        /// done before the first test touches a ZK device.
        /// </summary>
        static DeviceTests()
        {
            devices_shared.init_devices_sockets();
            devices_shared.thZK.Join();
        }

        /// <summary>
        /// Resets the simulated terminal of the type's driver and seeds it, off when online is false.
        /// </summary>
        static dynamic Seed(ts_devices type, bool online = true)
        {
            // The branch is picked by the first driver list that holds the type. A type in none of
            // them, such as QVisioPro, gets null, which the connect test uses as its case with no
            // terminal.
            if (devices_shared.devList_ZK.Contains(type))
            {
                // One static simulator serves every ZK type, so Reset must run before seeding or
                // the users and punches of the previous test stay.
                var t = CZKEM.Simulator;
                t.Reset();
                t.Online = online;
                t.Users.Add(new ZkUser { EnrollNumber = "1", Name = "Anna", Card = "1001" });
                t.Users.Add(new ZkUser { EnrollNumber = "2", Name = "Bruno", Password = "1234" });
                foreach (var p in Punches)
                    t.Records.Add(new ZkRecord { EnrollNumber = p.user.ToString(), Time = p.time, InOut = p.inout, VerifyMode = p.mode, WorkCode = p.code });
                return t;
            }
            else if (devices_shared.devList_AV.Contains(type))
            {
                // Old and new AV drivers each have their own simulator, so the seeded one must
                // match the old/new split the driver was built with.
                var t = devices_shared.devList_AV_old.Contains(type) ? CKT_AV_Old_interop.Simulator : CKT_AV_New_interop.Simulator;
                t.Reset();
                t.Online = online;
                t.Persons.Add(new CktPerson { PersonID = 1, Name = "Anna", CardNo = 1001 });
                t.Persons.Add(new CktPerson { PersonID = 2, Name = "Bruno", Password = "1234" });
                foreach (var p in Punches)
                    t.Records.Add(new CktRecord { PersonID = p.user, Time = p.time, Stat = p.inout, BackupCode = p.mode, WorkType = p.code });
                return t;
            }
            else if (devices_shared.devList_AVCom.Contains(type))
            {
                var t = AVCom.Simulator;
                t.Reset();
                t.Online = online;
                t.Persons.Add(new AVComPerson { EmployeeId = 1, Name = "Anna", CardId = 1001 });
                t.Persons.Add(new AVComPerson { EmployeeId = 2, Name = "Bruno", Password = 1234, PasswordLength = 4 });
                foreach (var p in Punches)
                    t.Records.Add(new AVComRecord { EmployeeId = p.user, Time = p.time, RecordType = (byte)(0x80 | p.inout), BackId = (byte)p.mode, WorkType = p.code });
                return t;
            }
            else if (devices_shared.devList_CV.Contains(type))
            {
                var t = TCVIOACCESS_COM.Simulator;
                t.Reset();
                t.Online = online;
                t.Users.Add(new CvUser { Slot = 1, CardID = "000003E9", WorkID = "000001", PersonalInfo = "Anna" });
                t.Users.Add(new CvUser { Slot = 2, CardID = "000007D2", WorkID = "000002", PersonalInfo = "Bruno" });
                // The CV terminal keys punches by card, so each punch names its user's card and
                // carries no mode or work code; in becomes TypeID 1 and out becomes TypeID 9. The
                // user test expects these card IDs read back as 1001 and 2002.
                foreach (var p in Punches)
                    t.Records.Add(new CvRecord { CardID = p.user == 1 ? "000003E9" : "000007D2", Time = p.time, TypeID = p.inout == 0 ? 1 : 9 });
                return t;
            }
            else if (devices_shared.devList_CMI.Contains(type))
            {
                var t = UMXClient.Simulator;
                t.Reset();
                t.Online = online;
                // CMI keeps card and PIN in UserInfo and the name in a Subject with the same UID,
                // so both lists are seeded.
                t.Users.Add(new UserInfo { UUID = "1", Card = "E9 03" });
                t.Users.Add(new UserInfo { UUID = "2", Pin = "1234" });
                t.Subjects.Add(new Subject { SubjectUID = "1", LastName = "Anna" });
                t.Subjects.Add(new Subject { SubjectUID = "2", LastName = "Bruno" });
                foreach (var p in Punches)
                    t.Logs.Add(new Log { SubjectUID = p.user.ToString(), Timestamp = p.time, EventType = "Recognition", Info = p.inout == 0 ? "In" : "Out", AdditionalData = "Success" });
                return t;
            }
            return null;
        }

        /// <summary>
        /// The punches left on the simulated terminal.
        /// </summary>
        static int Punches_left(dynamic sim)
        {
            // The CMI simulator keeps punches in Logs and every other one keeps them in Records,
            // so the CMI case is tested by type first.
            return sim is CmiSimulatedTerminal ? sim.Logs.Count : sim.Records.Count;
        }

        /// <summary>
        /// The worker that reports a background download of the type's driver.
        /// </summary>
        static BackgroundWorker Worker(IA_Device device)
        {
            // Any SDK name other than the four listed falls to the CMI worker, and old and new AV
            // each get their own worker, as in Seed.
            switch (devices_shared.SDK_Name(device))
            {
                case "ZK": return tsglobal.bgDownload_ZK;
                case "AV": return devices_shared.devList_AV_old.Contains(device.devType) ? tsglobal.bgDownload_AV_old : tsglobal.bgDownload_AV;
                case "AVCOM": return tsglobal.bgDownload_AVCom;
                case "CV": return tsglobal.bgDownload_CV;
                default: return tsglobal.bgDownload_CMI;
            }
        }

        /// <summary>
        /// GetRecords in the background, run by the driver's worker, with the progress it reports.
        /// </summary>
        static List<TS_Record> Background(IA_Device device, List<int> progress, bool cancel = false)
        {
            BackgroundWorker worker = Worker(device);
            List<TS_Record> result = null;
            var done = new System.Threading.ManualResetEventSlim();
            // CancelAsync runs inside DoWork before GetRecords, so CancellationPending is already
            // set when the driver starts reading.
            DoWorkEventHandler work = (s, e) => { if (cancel) worker.CancelAsync(); result = device.GetRecords("", true); };
            ProgressChangedEventHandler report = (s, e) => progress.Add(e.ProgressPercentage);
            RunWorkerCompletedEventHandler end = (s, e) => done.Set();
            worker.DoWork += work;
            worker.ProgressChanged += report;
            worker.RunWorkerCompleted += end;
            worker.RunWorkerAsync();
            // Waits at most 60 seconds for RunWorkerCompleted, so a hung download fails the test
            // here instead of blocking the run.
            Assert.True(done.Wait(60000));
            // The workers are static fields of tsglobal shared by every test. Without this
            // removal, the next run would also fire these lambdas and write into a finished test's
            // lists.
            worker.DoWork -= work;
            worker.ProgressChanged -= report;
            worker.RunWorkerCompleted -= end;
            return result;
        }

        /// <summary>
        /// A device of the type on 127.0.0.1, saved to ts_devices (port 1) and built back by the
        /// factory, then set to the type's default port.
        /// </summary>
        static IA_Device NewDevice(ts_devices type, device_direction direction = device_direction.manual)
        {
            // devNum 7 is the device number every downloaded record must carry. With
            // force_if_unset, work code 9 replaces a zero or absent code while the seeded 5 is
            // kept. LLKM types get offline connection mode and the rest get LAN.
            var d = new TS_Device { devNum = 7, devName = type.ToString(), devType = type, addr = "127.0.0.1", Port = 1, direction = direction,
                connType = devices_shared.devList_LLKM.Contains(type) ? ts_connection_mode.offline : ts_connection_mode.lan,
                workcode_mode = EDeviceWorkcodeMode.force_if_unset, workcode_value = 9 };
            // Reading the saved row back through FromID means the driver class comes from the
            // factory, not from the test.
            Assert.True(d.save());
            IA_Device device = TS_Device.FromID(d.idDevice);
            // The save test expects the type's default port back after this zero is saved and read
            // (4370 for i980, 0 for QVisio).
            device.Port = 0;
            return device;
        }

        /// <summary>
        /// Collects, in order, every status the driver reports; the handler stays attached for the
        /// device's life, which is one test.
        /// </summary>
        static List<DeviceStatusReport> Events(IA_Device device)
        {
            var events = new List<DeviceStatusReport>();
            // The status is the first element of e.data, and the tests join these values by name
            // to compare whole sequences.
            device.ReportStatus += (s, e) => events.Add((DeviceStatusReport)e.data[0]);
            return events;
        }

        /// <summary>
        /// The types the shared theories run on; M6 and i910 both build AVOld_Device.
        /// </summary>
        public static IEnumerable<object[]> Drivers = new[] { ts_devices.xFace103, ts_devices.M6, ts_devices.i910, ts_devices.M6XP, ts_devices.M3, ts_devices.iRIS170 }.Select(t => new object[] { t });

        /// <summary>
        /// Each type must build back as its driver class, keeping the edited name, the exit
        /// direction, the anti-passback flag and work code 9, and carrying the default port of its
        /// SDK.
        /// </summary>
        [Theory]
        [InlineData(ts_devices.i980, typeof(ZK_Device), 4370)]
        [InlineData(ts_devices.M6, typeof(AVOld_Device), 5010)]
        [InlineData(ts_devices.i910, typeof(AVOld_Device), 5010)]
        [InlineData(ts_devices.M4XP, typeof(AVCom_Device), 5010)]
        [InlineData(ts_devices.M3, typeof(CV_Device), 2000)]
        [InlineData(ts_devices.iRIS170, typeof(CMI_Device), 9980)]
        [InlineData(ts_devices.QVisio, typeof(LLKM_Device), 0)]
        public void Save_ThenBuildBack_GivesTheDriverOfTheType_WithItsSettings_AndTheDefaultPort(ts_devices type, Type driver, int port)
        {
            using (new TestDatabase())
            {
                IA_Device device = NewDevice(type, device_direction.exit);
                Assert.IsType(driver, device);
                device.devName = "Gate";
                device.direction_APB = true;
                Assert.True(((TS_Device)device).save());

                IA_Device back = TS_Device.FromID(device.idDevice);
                Assert.IsType(driver, back);
                Assert.Equal(("Gate", 7, "127.0.0.1", port, device_direction.exit, true, (int?)9),
                    (back.devName, back.devNum, back.addr, back.Port, back.direction, back.direction_APB, back.workcode_value));
            }
        }

        [Fact]
        public void NewDevice_SavedBeforeAnyIsRead_TakesTheDefaultPortOfItsType()
        {
            using (new TestDatabase())
            {
                // With the default-port table emptied, save must still give an i985 row port 4370,
                // not 0.
                devices_shared.devices_default_ports.Clear();
                Assert.True(new TS_Device { devName = "Gate", devType = ts_devices.i985 }.save());
                Assert.Equal(4370, mysql.Scalar<int>("SELECT port FROM ts_devices"));
            }
        }

        [Fact]
        public void Queue_ClaimsAFreeDevice_RefusesABusyOne_AStaleRowFreesIt_AndTheResourceLockIsPerSdk()
        {
            using (new TestDatabase())
            {
                // Two ZK devices, one new-AV and one old-AV device: the ZK pair tests a lock
                // shared within an SDK, and the AV pair tests that old and new AV are kept apart.
                IA_Device zk = NewDevice(ts_devices.i980), zk2 = NewDevice(ts_devices.xFace103), av = NewDevice(ts_devices.M6), av_old = NewDevice(ts_devices.i910);
                // Age backdates every queue row by two minutes, which the claims below treat as
                // stale.
                void Age() => mysql.Execute("UPDATE ts_devices_queue SET time = @t", DateTime.Now.AddMinutes(-2));

                // An admin claim is marked by the .ADMIN ending in the source column. A second
                // claim on the same busy device is refused, while zk2, another device, claims its
                // own.
                Assert.True(zk.CheckQueue(true));
                Assert.EndsWith(".ADMIN", mysql.Scalar<string>("SELECT source FROM ts_devices_queue WHERE idDevice = @id", zk.idDevice));
                Assert.False(zk.CheckQueue(true));
                Assert.True(zk2.CheckQueue());
                // UpdateQueue refreshes the aged row's time, so the device is busy again and the
                // claim fails; after a second Age the stale row no longer blocks it.
                Age();
                zk.UpdateQueue("Download");
                Assert.False(zk.CheckQueue());
                Age();
                Assert.True(zk.CheckQueue());
                // After this claim without the admin flag succeeds, the table holds no rows, zk2's
                // aged row included.
                Assert.Equal(0, mysql.Scalar<int>("SELECT COUNT(*) FROM ts_devices_queue"));
                // StartQueue and then DeleteQueue release the device, so it can be claimed once
                // more.
                Assert.True(zk.StartQueue());
                zk.DeleteQueue();
                Assert.True(zk.CheckQueue());

                // Occupying the ZK and new-AV resources blocks zk2 and av, but not the old-AV
                // device; freeing both releases them.
                zk.OccupyResource();
                av.OccupyResource();
                Assert.Equal((false, false, true), (zk2.IsResourceFree(), av.IsResourceFree(), av_old.IsResourceFree()));
                zk.FreeResource();
                av.FreeResource();
                Assert.True(zk2.IsResourceFree() && av.IsResourceFree());
            }
        }

        [Theory]
        [MemberData(nameof(Drivers))]
        [InlineData(ts_devices.QVisioPro)]
        public void Connect_SetsTheClock_ReadsInfoAndRecordCount_ThenDisconnect_WithStatusEvents(ts_devices type)
        {
            using (new TestDatabase())
            {
                dynamic sim = Seed(type);
                IA_Device device = NewDevice(type);
                List<DeviceStatusReport> events = Events(device);
                if (sim == null)
                {
                    // the offline QR controller has nothing to connect to
                    Assert.False(device.Connect());
                    Assert.Equal("ConnFailed", string.Join(" ", events));
                    return;
                }
                // The simulator clock starts one hour behind, and Connect with its default
                // argument must bring it within five seconds of the host clock.
                sim.ClockOffset = TimeSpan.FromHours(-1);

                Assert.True(device.Connect());
                Assert.InRange(((TimeSpan)sim.ClockOffset).TotalSeconds, -5, 5);
                Assert.True(device.GetInfo());
                // StrUtenti holds the user count as text and iRec the punch count, from the two
                // seeded users and three punches.
                Assert.Equal("2", device.info.StrUtenti);
                Assert.True(device.GetRecordsCount());
                Assert.Equal(3, device.info.iRec);
                device.Disconnect();
                Assert.Equal("Connecting Connected Disconnected", string.Join(" ", events));

                // With the terminal off, Connect reports Connecting and then ConnFailed, unlike
                // the case with no terminal, which reports ConnFailed alone.
                sim.Online = false;
                events.Clear();
                Assert.False(device.Connect());
                Assert.Equal("Connecting ConnFailed", string.Join(" ", events));
            }
        }

        /// <summary>
        /// Each case lists the expected logAction, logMode and logCode of the three punches in
        /// order. ZK verify modes 1, 2 and 15 come back as 3, 1 and 4. The CV and CMI seeds carry
        /// no mode or work code, so their modes are 0 and every code is the forced 9.
        /// </summary>
        [Theory]
        [InlineData(ts_devices.i980, "0 1 1", "3 1 4", "9 5 9")]
        [InlineData(ts_devices.M6, "4 4 4", "3 1 4", "9 5 9")]
        [InlineData(ts_devices.i910, "0 1 1", "3 1 4", "9 5 9")]
        [InlineData(ts_devices.M4XP, "0 1 1", "3 1 4", "9 5 9")]
        [InlineData(ts_devices.M3, "4 1 1", "0 0 0", "9 9 9")]
        [InlineData(ts_devices.iRIS170, "0 1 1", "0 0 0", "9 9 9")]
        public void GetRecords_InTheBackgroundAndNot_GivesThePunches_TheClearAfterCountWipesTheDevice_DelRecordsClearsIt(ts_devices type, string directions, string modes, string codes)
        {
            using (new TestDatabase())
            {
                // With ClearAfter at 3 and three punches on the terminal, the background download
                // leaves the terminal empty, while the plain GetRecords below leaves all three.
                TestDatabase.App.Services.SmartSync.ClearAfter = 3;
                dynamic sim = Seed(type);
                IA_Device device = NewDevice(type);
                // With exit as direction_slave, M3 is expected to give 4 for the in punch and 1
                // for the two out punches.
                if (type == ts_devices.M3) device.direction_slave = device_direction.exit;
                Assert.True(device.Connect(false));
                string Text(List<TS_Record> l, Func<TS_Record, int> f) => string.Join(" ", l.Select(f));
                void Check(List<TS_Record> l)
                {
                    // Every record must carry the seeded user, the seeded time and device number
                    // 7, in seeding order.
                    Assert.Equal(Punches.Select(p => (p.user, p.time, 7)), l.Select(r => (r.idUser, r.logTime, r.deviceNum)));
                    Assert.Equal((directions, modes, codes), (Text(l, r => (int)r.logAction), Text(l, r => r.logMode), Text(l, r => r.logCode)));
                }

                var progress = new List<int>();
                Check(Background(device, progress));
                // the iris terminal reports every 5 seconds, so not on a download this short; AVCom not at all
                Assert.True(type == ts_devices.iRIS170 || type == ts_devices.M4XP || System.Threading.SpinWait.SpinUntil(() => progress.Count > 0, 5000));
                Assert.Equal(0, Punches_left(sim));

                // The device stays connected; reseeding only refills the simulator it talks to.
                Seed(type);
                Check(device.GetRecords());
                Assert.Equal(3, Punches_left(sim));
                Assert.True(device.DelRecords());
                Assert.Equal(0, Punches_left(sim));
                // After the clear, the ZK terminal must be enabled again.
                if (sim is ZkSimulatedTerminal zk) Assert.True(zk.Enabled);

                // With the terminal off, Connect fails and GetRecords must give null or an empty
                // list.
                Seed(type, false);
                Assert.False(device.Connect(false));
                Assert.Empty(device.GetRecords() ?? new List<TS_Record>());
            }
        }

        [Fact]
        public void Download_OnADeviceWithAFixedDirection_AndAForcedWorkCode_TakesThem()
        {
            using (new TestDatabase())
            {
                Seed(ts_devices.i980);
                // The open direction fixes every logAction at 4, and force_always sets every work
                // code to 9, the second punch's 5 included.
                IA_Device device = NewDevice(ts_devices.i980, device_direction.open);
                device.workcode_mode = EDeviceWorkcodeMode.force_always;
                Assert.True(device.Connect(false));
                Assert.Equal("4:9 4:9 4:9", string.Join(" ", device.GetRecords().Select(r => $"{(int)r.logAction}:{r.logCode}")));
            }
        }

        [Theory]
        [MemberData(nameof(Drivers))]
        public void GetRecords_CancelledInTheBackground_GivesNull_AndDoesNotReportCompleted(ts_devices type)
        {
            using (new TestDatabase())
            {
                Seed(type);
                IA_Device device = NewDevice(type);
                Assert.True(device.Connect(false));
                List<DeviceStatusReport> events = Events(device);
                // Cancelling must make the download return null and end without a Completed
                // status.
                Assert.Null(Background(device, new List<int>(), cancel: true));
                Assert.DoesNotContain(DeviceStatusReport.Completed, events);
            }
        }

        /// <summary>
        /// A template of the kind the type's driver uploads, stored for user 3, or null.
        /// </summary>
        static bioInfo Template(ts_devices type)
        {
            bioInfo bio = null;
            // Types outside the ZK, AVCom and CMI lists get no template, and the user tests then
            // expect none on the terminal.
            if (devices_shared.devList_ZK.Contains(type))
                bio = new bioInfo { bioType = bioType.ZK_FP, bioIndex = 2, sData1 = "TPL3", nData1 = 4, nData2 = 1 };
            else if (devices_shared.devList_AVCom.Contains(type))
                bio = new bioInfo { bioType = bioType.AVCOM_FP, bioIndex = 1, sData1 = "998997996", nData1 = 3 };
            else if (devices_shared.devList_CMI.Contains(type))
                bio = new bioInfo { bioType = bioType.CMI_Iris, bioIndex = (int)CMIEye.Left, sData1 = "0A0B0C", sData2 = "FF00" };
            // Saving the template under user 3 lets CTS_User.GetBio find it when that user is
            // uploaded.
            if (bio != null)
            {
                bio.idUser = 3;
                using (var cn = mysql.NewCN())
                    bio.Save(cn);
            }
            return bio;
        }

        /// <summary>
        /// How many templates of user 3 the simulated terminal holds.
        /// </summary>
        static int Templates_of_3(dynamic sim)
        {
            if (sim is ZkSimulatedTerminal z) return z.Templates.Count(t => t.EnrollNumber == "3");
            if (sim is AVComSimulatedTerminal a) return a.Templates.Count(t => t.EmployeeId == 3);
            // A CMI subject counts once when its left-eye template has three bytes, the length of
            // the seeded 0A0B0C, and each stored file adds one more. The template plus the eye
            // image therefore gives 2.
            if (sim is CmiSimulatedTerminal c) return c.Subjects.Count(x => x.SubjectUID == "3" && x.EnrolTemplate.LeftEyeTemplate.Length == 3) + c.Files.Count;
            return 0;
        }

        [Theory]
        [MemberData(nameof(Drivers))]
        public void Users_Read_UploadWithTheirBiometrics_Delete_AndTheDoorOpens(ts_devices type)
        {
            using (new TestDatabase())
            {
                // With personal info on, users go up with their biometrics.
                TestDatabase.App.Advanced.PersonalInfo_use = true;
                dynamic sim = Seed(type);
                IA_Device device = NewDevice(type);
                Assert.True(device.Connect(false));
                Assert.True(device.GetInfo());
                bool cancel = false;
                List<CTS_User> users = null;
                string Users()
                {
                    // Users() also refreshes the users field in idUser order, so users[1] below is
                    // user 2.
                    users = device.GetUsers(ref cancel).OrderBy(u => u.idUser).ToList();
                    return string.Join(" ", users.Select(u => $"{u.idUser}:{u.Username}:{u.Card}"));
                }
                // Only M3 reads user 2 back with a card, taken from the CardID it was seeded with;
                // the other terminals give an empty card.
                Assert.Equal("1:Anna:1001 2:Bruno:" + (type == ts_devices.M3 ? "2002" : ""), Users());

                bioInfo bio = Template(type);
                var carla = new CTS_User { idUser = 3, Username = "Carla", Card = "3003", Pwd = "", tzGroup = 1 };
                carla.GetBio();
                Assert.True(device.SetUsers(new List<CTS_User> { carla }, ref cancel).Success);
                Assert.EndsWith(" 3:Carla:3003", Users());
                // User 3's expected templates: none where Template made none, two on the iris
                // terminal (template and image), and one elsewhere.
                Assert.Equal(bio == null ? 0 : type == ts_devices.iRIS170 ? 2 : 1, Templates_of_3(sim));
                if (bio != null)
                {
                    // without the personal-info setting the user goes up without them (the iris
                    // terminal still takes the template with the user, not the image)
                    TestDatabase.App.Advanced.PersonalInfo_use = false;
                    Assert.True(device.DelUsers(new List<CTS_User> { carla }, ref cancel).Success);
                    // Emptying the stored templates makes the next count reflect only the second
                    // upload.
                    if (sim is CmiSimulatedTerminal cmi) cmi.Files.Clear(); else sim.Templates.Clear();
                    Assert.True(device.SetUsers(new List<CTS_User> { carla }, ref cancel).Success);
                    Assert.Equal(type == ts_devices.iRIS170 ? 1 : 0, Templates_of_3(sim));
                }

                // Deleting user 2 must leave users 1 and 3 on the terminal.
                Assert.True(device.DelUsers(new List<CTS_User> { users[1] }, ref cancel).Success);
                Assert.Equal("1 3", string.Join(" ", device.GetUsers(ref cancel).Select(u => u.idUser).OrderBy(i => i)));

                // The card controller has no door command and throws. The iris terminal counts
                // relay activations and the others count door openings.
                if (type == ts_devices.M3)
                    Assert.Throws<NotSupportedException>(() => device.OpenDoor());
                else
                {
                    Assert.True(device.OpenDoor());
                    Assert.Equal(1, type == ts_devices.iRIS170 ? sim.RelayActivations : sim.DoorOpenings);
                }
            }
        }

        [Fact]
        public void CardController_SetUsers_WithoutCardOrPassword_OrWithTheCardOfAnother_UploadsNothing()
        {
            using (new TestDatabase())
            {
                Seed(ts_devices.M3);
                IA_Device device = NewDevice(ts_devices.M3);
                Assert.True(device.Connect(false));
                bool cancel = false;
                // The first user has neither card nor password, and the second reuses user 1's
                // card 1001. The rows report incomplete and uncompatible, and the terminal keeps
                // its two users.
                var result = device.SetUsers(new List<CTS_User> {
                    new CTS_User { idUser = 4, Username = "Dario", Card = "", Pwd = "" },
                    new CTS_User { idUser = 5, Username = "Elena", Card = "1001", Pwd = "" } }, ref cancel);
                Assert.Equal("incomplete uncompatible", string.Join(" ", result.rows.Select(r => r.result)));
                Assert.Equal(2, TCVIOACCESS_COM.Simulator.Users.Count);
                // a card number past the 32-bit signed range goes up whole
                Assert.True(device.SetUsers(new List<CTS_User> { new CTS_User { idUser = 6, Username = "Franco", Card = "3000000000", Pwd = "" } }, ref cancel).Success);
                Assert.Contains(TCVIOACCESS_COM.Simulator.Users, u => u.CardID == "B2D05E00");
            }
        }

        [Fact]
        public void CardController_APunchOfAPasswordCard_GoesToTheUserOfTheWholePassword()
        {
            using (new TestDatabase())
            {
                Seed(ts_devices.M3);
                // User 8's password 12345 is a prefix of user 9's 123456, and the punch's card
                // text starts with 123456. Requiring user 9 means a match on the shorter password
                // must not win.
                mysql.Execute("INSERT INTO ts_users (idUser, Username, Pwd) VALUES (8, 'Short', '12345'), (9, 'Whole', '123456')");
                // The seeded punches are removed so the download returns this one record only, as
                // Single requires.
                TCVIOACCESS_COM.Simulator.Records.Clear();
                TCVIOACCESS_COM.Simulator.Records.Add(new CvRecord { CardID = "12345600", Time = new DateTime(2024, 3, 4, 8, 0, 0), TypeID = 1 });
                IA_Device device = NewDevice(ts_devices.M3);
                Assert.True(device.Connect(false));
                Assert.Equal(9, device.GetRecords().Single().idUser);
            }
        }

        [Theory]
        [InlineData(ts_devices.xFace103)]
        [InlineData(ts_devices.M6XP)]
        public void Templates_SetOnTheDevice_AreReadBack(ts_devices type)
        {
            using (new TestDatabase())
            {
                dynamic sim = Seed(type);
                IA_Device device = NewDevice(type);
                Assert.True(device.Connect(false));
                bioInfo bio = Template(type);
                // Template saved the row under user 3, and only this in-memory copy moves to user
                // 1, a user already on the terminal.
                bio.idUser = 1;
                device.SetBiometricData(bio);

                bioInfo back = device.GetBiometricData(1).Single();
                Assert.Equal((bio.bioType, bio.bioIndex, bio.sData1, bio.nData1), (back.bioType, back.bioIndex, back.sData1, back.nData1));
                // Without a user, GetBiometricData reads every template, and the seeded terminal
                // had none, so this one is all.
                Assert.Single(device.GetBiometricData());
            }
        }

        [Fact]
        public void Alignment_QueuesInsertUpdateDelete_FromTsDevicesUsers_AndTheActionsAppliedThroughADriverLeaveNothingToDo()
        {
            using (new TestDatabase())
            using (var cn = mysql.NewCN())
            {
                // The terminal holds users 1, 2 and 4, while ts_users below holds 1, 2 and 3.
                Seed(ts_devices.i980).Users.Add(new ZkUser { EnrollNumber = "4", Name = "Dario" });
                IA_Device device = NewDevice(ts_devices.i980);
                var devices = new List<IA_Device> { device };
                foreach (var u in new[] { (1, "Anna", "1001"), (2, "Bruno", ""), (3, "Carla", "3003") })
                    mysql.Execute(cn, "INSERT INTO ts_users (idUser, Username, Card, Pwd) VALUES (@n, @name, @card, '')", u.Item1, u.Item2, u.Item3);
                Dictionary<int, CTS_User> expected = QueueAction.GetCTSUserListForQueue(cn);
                // The queue records what the device last got: user 1 as it is, user 2 under a name
                // that is then set back, and user 4, who has no ts_users row.
                QueueAction.Update(cn, expected[1], device.idDevice);
                expected[2].Username = "Bruna";
                QueueAction.Update(cn, expected[2], device.idDevice);
                expected[2].Username = "Bruno";
                QueueAction.Update(cn, new CTS_User { idUser = 4, Username = "Dario", Card = "", Pwd = "" }, device.idDevice);

                var plan = devices_shared.CreateQueueActions(ref devices, devices_shared.GetCurrentUsers(cn, ref devices), new Dictionary<int, Dictionary<int, CTS_User>> { { device.idDevice, expected } });
                // The plan compares these records with expected. User 2 differs and is updated,
                // user 4 has no row and is deleted, user 3 was never sent and is inserted, and
                // user 1 matches and needs nothing. The expected order is update, delete, insert.
                Assert.Equal($"2:{QueueActionType.UpdateUser} 4:{QueueActionType.DeleteUser} 3:{QueueActionType.InsertUser}", string.Join(" ", plan[device.idDevice].Select(a => $"{a.nUser}:{a.Action}")));

                Assert.True(device.Connect(false));
                bool cancel = false;
                foreach (QueueAction action in plan[device.idDevice])
                {
                    // A user to delete has no ts_users row, so a blank user carrying just its id
                    // is passed.
                    CTS_User u = expected.ContainsKey(action.nUser) ? expected[action.nUser] : new CTS_User { idUser = action.nUser, Card = "", Pwd = "" };
                    var one = new List<CTS_User> { u };
                    Assert.True((action.Action == QueueActionType.DeleteUser ? device.DelUsers(one, ref cancel) : device.SetUsers(one, ref cancel)).Success);
                    // Save records the applied action in the queue, which is why a second plan
                    // from the same data comes back empty.
                    action.Save(cn, u);
                }
                Assert.Equal("1 2 3", string.Join(" ", CZKEM.Simulator.Users.Select(u => u.EnrollNumber).OrderBy(n => n)));
                Assert.Empty(devices_shared.CreateQueueActions(ref devices, devices_shared.GetCurrentUsers(cn, ref devices), new Dictionary<int, Dictionary<int, CTS_User>> { { device.idDevice, expected } }));
            }
        }

        [Fact]
        public void JobPool_RunsAtMostItsMaximumAtOnce_AndStartsOneQueuedJobForEachThatEnds()
        {
            // Seven jobs go to a pool that runs five at once, so five start and block on the gate
            // while two wait in Queue.
            var pool = new Classes.Moduli.Data.ThreadPoolForDevices();
            var gate = new System.Threading.SemaphoreSlim(0);
            int running = 0, done = 0;
            for (int i = 0; i < 7; i++)
                pool.NewJob((d, node) =>
                {
                    System.Threading.Interlocked.Increment(ref running);
                    gate.Wait();
                    System.Threading.Interlocked.Decrement(ref running);
                    System.Threading.Interlocked.Increment(ref done);
                }, null, null);
            Assert.True(System.Threading.SpinWait.SpinUntil(() => running == 5, 5000));
            Assert.Equal(2, pool.Queue.Count);
            // Releasing one job must let exactly one queued job start, so five run and one stays
            // queued; the short sleep gives any extra start time to show.
            gate.Release();
            Assert.True(System.Threading.SpinWait.SpinUntil(() => done == 1 && running == 5, 5000));
            System.Threading.Thread.Sleep(100);
            Assert.Equal((5, 1), (running, pool.Queue.Count));
            // Six releases cover the five blocked jobs and the one still queued, so all seven
            // finish before Close.
            gate.Release(6);
            Assert.True(System.Threading.SpinWait.SpinUntil(() => done == 7, 5000));
            pool.Close();
        }

        /// <summary>
        /// AvzSimSetDevices sets the reader count the scanner library reports, and AvzSimSetFinger
        /// picks the finger id the captures below use.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("AvzScanner.dll")]
        static extern void AvzSimSetDevices(int count);

        [System.Runtime.InteropServices.DllImport("AvzScanner.dll")]
        static extern void AvzSimSetFinger(int id);

        [Fact]
        public void UsbReader_TwoCapturesOfAFinger_MakeTheEnrolmentTemplate_AndWithoutAReaderNothingStarts()
        {
            // One reader and finger 3 are set before find_ubio and start_ubio, which need a
            // reader.
            AvzSimSetDevices(1);
            AvzSimSetFinger(3);
            Assert.True(CKT_AV_Bio.find_ubio());
            Assert.True(CKT_AV_Bio.start_ubio());
            var bio = new CKT_AV_Bio.AV_scanner_bio();
            for (int i = 0; i < 2; i++)
            {
                // Each capture fills a 256-byte feature and a 256 by 296 preview, and two captures
                // are needed before CreateFP.
                byte[] feature = new byte[256];
                System.Drawing.Image preview = null, keymap = null;
                Assert.True(CKT_AV_Bio.get_bio_feature(ref feature, ref preview, ref keymap));
                Assert.Equal((256, 296), (preview.Width, preview.Height));
                bio.SetFeature(feature);
            }
            Assert.Equal(2, bio.FeatureAmount);
            Assert.True(bio.CreateFP());
            // The enrolment buffer must be the two features back to back.
            Assert.Equal(bio.gpFeature1.Concat(bio.gpFeature2), bio.gpFeatureBuf);

            // With no reader, find and start both fail; the count is then set back to 1 so later
            // tests in the process see a reader.
            AvzSimSetDevices(0);
            Assert.False(CKT_AV_Bio.find_ubio());
            Assert.False(CKT_AV_Bio.start_ubio());
            AvzSimSetDevices(1);
        }
    }
}
