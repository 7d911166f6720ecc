/*
 * Drives an iris and face reader through the CMITech UMXClient: connecting over LAN, setting its
 * clock, downloading attendance logs as TS_Record items, reading, writing and deleting users,
 * wiping logs and pulsing a relay. The client object is kept in devices_shared, as is the
 * occupato_CMI busy flag, so both are shared with any other code reading that place; most methods
 * call into that client, so a connected client must be in place before they run. Long operations
 * report a start event, step events and a final Completed, Canceling or Error through
 * EReportStatus. SetUsers reads each user's iris and face data from the MySQL table ts_users_bio,
 * where bytes are stored as hex text, decodes it with the CMIGetEyeTemplate and CMIGetUserFaces
 * helpers and pushes it to the device with the user record. GetAttendanceLogs filters the device
 * logs for both the download and the record count.
 */
using CMITech.Client;
using CMITech.Client.Entities;
using CMITech.Client.Enums;
using Devart.Data.MySql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using telvetix;
using ToolKit;
using System.Numerics;
using System.Globalization;

namespace CModule.Devices
{
    public class CMI_Device : TS_Device, IA_Device
    {
        /// <summary>
        /// Backing field for CMI_Client; it stays null until the property first reads it from
        /// devices_shared or a value is assigned.
        /// </summary>
        public UMXClient _CMI_Client = null;
        public event EventHandler<DeviceMessageEventArgs> SendMessage;
        /// <summary>
        /// The getter loads the shared client from devices_shared on first use. The setter stores
        /// the value in both the field and devices_shared, so a client created here by Connect
        /// becomes the one later first reads of devices_shared pick up.
        /// </summary>
        public UMXClient CMI_Client
        {
            get
            {
                if (_CMI_Client == null)
                {
                    _CMI_Client = devices_shared.CMI_Client;
                }
                return _CMI_Client;
            }
            set
            {
                _CMI_Client = value;
                devices_shared.CMI_Client = _CMI_Client;
            }
        }
        public CMI_Device() : base() { }
        public CMI_Device(DataRow dr) : base(dr) { }

        /// <summary>
        /// Only LAN mode is handled; any other connType falls to default and fails. Status goes
        /// Connecting, then Connected or ConnFailed. With ping_device set, the network port is
        /// checked first within max_latency, and no connection is tried when that check fails.
        /// </summary>
        public bool Connect(Boolean ForceSyncClock = true, Boolean ping_device = true, int max_latency = 500)
        {
            Boolean success = false;
            const string SharedSecretKey = "";

            EReportStatus(DeviceStatusReport.Connecting);

            try
            {
                switch (connType)
                {
                    case ts_connection_mode.lan:

                        if (ping_device && !CheckNetPort(max_latency)) break;

                        // Assigned through the property, so the new client also replaces the one
                        // in devices_shared.
                        CMI_Client = new UMXClient();
                        try
                        {
                            success = CMI_Client.Connect(addr, SharedSecretKey, false, true, true, false, -1, false, false, "", "");
                            if (!success)
                            {
                                // If plain Connect returns false, StealConnect is tried with the
                                // same arguments. An exception from either lands in the inner
                                // catch and gives false without logging, while exceptions outside
                                // it are logged.
                                success = CMI_Client.StealConnect(addr, SharedSecretKey, false, true, true, false, -1, false, false, "", "");
                            }
                            // The clock is set whenever ForceSyncClock is true, whatever success
                            // holds at this point, and SyncClock's own true or false result is not
                            // used.
                            if (ForceSyncClock) SyncClock();
                        }
                        catch
                        {
                            success = false;
                        }
                        break;
                    default:

                        success = false;
                        break;

                }
            }
            catch (Exception ex)
            {
                success = false;
                tsglobal.WriteLog($"[Ex]CMI->Connect: {ex.Message}", true);
            }

            if (!success)
            {
                Console.WriteLine($"CMI->Connect: [{addr}] connessione fallita");
                EReportStatus(DeviceStatusReport.ConnFailed);
            }
            else
                EReportStatus(DeviceStatusReport.Connected);
            return success;
        }
        /// <summary>
        /// Nothing is raised when the client is missing or already disconnected. Passing
        /// NothingToReport disconnects without any event. Every exception, including one from
        /// IsConnected, is swallowed.
        /// </summary>
        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            try
            {
                if (CMI_Client != null)
                    if (CMI_Client.IsConnected())
                    {
                        CMI_Client.Disconnect();
                        if (EventToRaise != DeviceStatusReport.NothingToReport)
                            EReportStatus(EventToRaise);
                    }
            }
            catch { }
        }
        /// <summary>
        /// The busy flag lives in devices_shared, not in this instance, so OccupyResource on one
        /// CMI_Device makes IsResourceFree return false for anything reading the same flag until
        /// FreeResource clears it.
        /// </summary>
        public Boolean IsResourceFree()
        {
            return !devices_shared.occupato_CMI;
        }
        public void OccupyResource()
        {
            Console.WriteLine($"{devName}[{devNum}]: occupato_CMI = TRUE");
            devices_shared.occupato_CMI = true;
        }
        public void FreeResource()
        {
            Console.WriteLine($"{devName}[{devNum}]: occupato_CMI = FALSE");
            devices_shared.occupato_CMI = false;
        }

        /// <summary>
        /// Uses local time from DateTime.Now.
        /// </summary>
        public Boolean SyncClock()
        {
            return SyncClock(DateTime.Now);
        }
        public Boolean SyncClock(DateTime date_and_time)
        {
            Console.WriteLine(devicename_for_log + ": sync clock with time " + date_and_time.ToString("F"));

            try
            {
                // The format gives month, day, hour and minute as two digits each, then the year
                // ("yyy" prints at least three digits, so a four-digit year is written whole),
                // then a dot and two-digit seconds. Any exception from the client returns false.
                CMI_Client.SetDeviceTime(date_and_time.ToString("MMddHHmmyyy.ss"));
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Counts only the logs that pass GetAttendanceLogs, not everything on the device, and
        /// stores the count in info.iRec, creating info for devType when it is missing.
        /// </summary>
        public Boolean GetRecordsCount()
        {
            if (info == null)
                info = new TS_Device_info(devType);

            try
            {
                info.iRec = GetAttendanceLogs().Count();
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Builds a fresh info object on each call. Vendor and model are fixed strings; serial,
        /// firmware and user count come from the device. On any exception the finally block sets
        /// info to null, so callers must check info after a false result.
        /// </summary>
        public bool GetInfo()
        {
            Boolean failed = false;

            try
            {
                info = new TS_Device_info(devType)
                {
                    strVendor = "iAccess",
                    strmodello = "iRIS-170",
                    strserial = CMI_Client.GetConfigString("launcher.device.deviceinfo.serialnumber"),
                    strFW = CMI_Client.GetVersion(),
                    StrUtenti = CMI_Client.GetUserList().Count().ToString()
                };
                
                // Fills info.iRec. Its own failure is not checked, so GetInfo can return true with
                // iRec left unset.
                GetRecordsCount();
                return true;
            }
            catch
            {
                failed = true;
                return false;
            }
            finally
            {
                if (failed)
                    info = null;
            }
        }
        
        /// <summary>
        /// Maps the first '/' segment of a log's Info text. Out, Leave and Return all become Exit,
        /// and In is the only Entrance. Recog, empty text and anything else, such as ApriPorta,
        /// become OpenDoor.
        /// </summary>
        public telvetix.ts_directions LogCMIConverter(string CmiInfo)
        {
            if (CmiInfo == "In") return telvetix.ts_directions.Entrance;
            if (CmiInfo == "Out") return telvetix.ts_directions.Exit;
            if (CmiInfo == "Leave") return telvetix.ts_directions.Exit;
            if (CmiInfo == "Return") return telvetix.ts_directions.Exit;
            if (CmiInfo == "Recog") return telvetix.ts_directions.OpenDoor;
            if (CmiInfo == "") return telvetix.ts_directions.OpenDoor;

            return telvetix.ts_directions.OpenDoor;
        }
        /// <summary>
        /// Downloads the filtered logs as TS_Record items. In background mode a PeriodicTask
        /// reports progress every 5 seconds. A finished, uncancelled background run wipes the
        /// device logs once the count reaches the smartsync threshold. A cancelled background run
        /// returns null instead of a partial list.
        /// </summary>
        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false)
        {
            Boolean ProcessFinished = false;
            int log_soglia = tsglobal.Iapp.shortcut_smartsync_clearafter;
            List<TS_Record> LogList = new List<TS_Record>();
            int lRecCount = 0;
            PeriodicTask pt_dl = null;
            BGW_controller bgwc = new BGW_controller(tsglobal.bgDownload_CMI);
            try
            {

                if (isBackground)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    // The second lambda reads ProcessFinished through the closure, so the
                    // assignments to it later in this method are visible to it.
                    pt_dl = new PeriodicTask(() =>
                    {
                        bgwc.ReportProgress(1, this);
                    },
                    () =>
                    {
                        return ProcessFinished || bgwc.CancellationPending;
                    }, 5 * 1000
                    );
                }

                List<Log> AttendanceLogs = GetAttendanceLogs();                
                lRecCount = AttendanceLogs.Count;
                if (info == null)
                    info = new TS_Device_info(devType);
                info.iRec = lRecCount;
                EReportStatus(DeviceStatusReport.GetRecordsStart, lRecCount);

                foreach (var log in AttendanceLogs)
                {
                    if (tsglobal.STOP_ALL || bgwc.CancellationPending)
                    {
                        EReportStatus(DeviceStatusReport.Canceling);
                        break;
                    }
                    // Info holds '/'-separated parts, and only the first one, the direction word,
                    // shapes the record. Example: "Out/..." gives Exit.
                    String CMIDirection = log.Info.Split('/')[0];
                    String CMIResult = log.Info.Split('/').Length > 2 ? log.Info.Split('/')[2] : "";
                    Console.WriteLine($"Scarico da {devicename_for_log} in corso...");
                    TS_Record TSLog = new TS_Record();
                    TSLog.idUser = log.SubjectUID.ToInt();
                    TSLog.logTime = log.Timestamp;
                    TSLog.logCode = 0;
                    TSLog.SetWorkcode(this);
                    TSLog.logMode = 0;
                    TSLog.SetDirection(LogCMIConverter(CMIDirection), this);
                    TSLog.deviceNum = devNum;

                    // Logs whose converted SubjectUID is not positive are left out of the list but
                    // are still counted in lRecCount.
                    if (TSLog.idUser > 0)
                    {
                        LogList.Add(TSLog.Clone());
                        EReportStatus(DeviceStatusReport.GetRecordsStep);
                    }

                    // A second cancellation check runs after each record, on top of the check at
                    // the top of the loop that also watches STOP_ALL.
                    if (bgwc.CancellationPending)
                        break;
                }

                
                if (isBackground)
                {
                    if (!bgwc.CancellationPending)
                    {
                        // The threshold is compared with lRecCount, the number of filtered logs,
                        // not the number of records returned. Example: with
                        // shortcut_smartsync_clearafter at 1000 and 1200 attendance logs,
                        // DelRecords runs and every log on the device is deleted, including logs
                        // GetAttendanceLogs skipped. At 999 nothing is deleted.
                        if (lRecCount >= log_soglia)
                        {
                            if (tsglobal.Iapp.shortcut_smartsync_logger) Console.WriteLine($"{devicename_for_log}: svuotamento memoria [soglia raggiunta:{lRecCount}/{log_soglia}]");
                            if (DelRecords() && tsglobal.Iapp.shortcut_smartsync_logger)
                                tsglobal.WriteLog($"{devicename_for_log}: records wiped by SmartSync [threshold reached: {lRecCount}/{log_soglia.ToString()}]", false);
                        }
                    }
                    pt_dl.Dispose();
                }
                if (!bgwc.CancellationPending)
                    EReportStatus(DeviceStatusReport.Completed);
            }
            catch (Exception ex)
            {
                // After an error the records gathered so far are still returned below, following
                // the Error report.
                ProcessFinished = true;
                Cursor.Current = Cursors.Default;
                Console.WriteLine("[EX]CMI->dlRecord: " + ex.Message);  
                EReportStatus(DeviceStatusReport.Error);
            }
            Cursor.Current = Cursors.Default;
            Console.WriteLine("CMI->dlRecord: finito");

            // Background callers get null on cancel, so a cancelled download can be told apart
            // from an empty one. Foreground callers always get the list, which may be partial.
            if (isBackground)
                if (bgwc.CancellationPending) LogList = null;

            ProcessFinished = true;
            return LogList;
        }
        /// <summary>
        /// DeleteAllLogs clears the whole log store. Failure shows only as false; no exception
        /// leaves this method.
        /// </summary>
        public Boolean DelRecords()
        {
            try
            {
                CMI_Client.DeleteAllLogs();
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Cancel is passed by ref so the caller can set it while the loop runs, and it is read
        /// before each user. info must be set before the call because info.iUsers is read first. If
        /// info is null, the exception is caught and null is returned with an Error report, the
        /// same as for any device failure.
        /// </summary>
        public List<CTS_User> GetUsers(ref Boolean Cancel)
        {
            try
            {
                EReportStatus(DeviceStatusReport.GetUsersStart, info.iUsers);
                List<CTS_User> Users = new List<CTS_User>();
                List<UserInfo> DevUserInfo = CMI_Client.GetAllUserInfo();
                // Names come from the simple list and everything else from the full user info. The
                // two are joined on UUID, and a user missing from the simple list gets an empty
                // name.
                List<UserSimple> SimpleUsers = CMI_Client.GetAllUserList();
                foreach (var DevUser in DevUserInfo)
                {
                    if (Cancel)
                    {
                        EReportStatus(DeviceStatusReport.Canceling);
                        break;
                    }
                    String CMICard = "";
                    if (!string.IsNullOrEmpty(DevUser.Card))
                    {
                        // The card text is read as hex bytes in reverse order and turned into a
                        // decimal string. Example: "12 34 AB" becomes "1234AB", the pairs 12, 34,
                        // AB are reversed to "AB3412", and that parses as 0xAB3412 = 11219986. An
                        // odd length first gets a leading 0, so "ABC" becomes "0ABC", reversed
                        // "BC0A", which is 48138. The extra "0" before parsing stops BigInteger
                        // from reading a high first digit as a negative number.
                        CMICard = DevUser.Card.Replace(" ", "");
                        if ((CMICard.Length%2)>0) CMICard = "0" + CMICard;
                        CMICard = string.Join("", CMICard.SplitInSegmentsOf(2).Reverse());
                        CMICard = BigInteger.Parse("0" + CMICard, NumberStyles.AllowHexSpecifier).ToString();
                    }
                    var SimpleUser = SimpleUsers.Find(x => x.UserUUID == DevUser.UUID);
                    string UserName = SimpleUser != null ? SimpleUser.UserName : "";
                    // Device schedule codes start at 0 and local tzGroup values at 1, so device
                    // code 0 reads back as group 1. SetUsers applies the reverse mapping.
                    int iTZ = DevUser.TimeScheduleCode + 1;
                    // Users whose UUID is not numeric are skipped entirely and do not raise a step
                    // event.
                    if (DevUser.UUID.IsNumeric())
                    {
                        EReportStatus(DeviceStatusReport.GetUsersStep);
                        Users.Add(new CTS_User()
                        {
                            idUser = DevUser.UUID.ToInt(),
                            Username = UserName,
                            Pwd = DevUser.Pin,
                            Card = CMICard,
                            tzGroup = iTZ,
                            isAdmin = DevUser.Admin.ToBool()
                        });
                    }
                }
                // After a cancel, the partial list is returned without a Completed event.
                if (!Cancel)
                    EReportStatus(DeviceStatusReport.Completed);
                return Users;
            }
            catch (Exception ex)
            {
                EReportStatus(DeviceStatusReport.Error, ex.Message);
                Console.WriteLine("EX popola_array_utenti_device(CMI): " + ex.Message);
                return null;
            }
        }
        /// <summary>
        /// The device's user lists are read once before the loop, outside the try, so a device
        /// failure there reaches the caller as an exception. Inside the loop each user is merged
        /// with what the device already holds, written with update or add calls, and then face data
        /// is synced. StopCommand is checked before each user.
        /// </summary>
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand)
        {
            EReportStatus(DeviceStatusReport.SetUsersStart, users.Count);
            dev_userCmd_result result = new dev_userCmd_result(Edevice_command.SetUsers, users);
            List<UserSimple> SimpleUsers = new List<UserSimple>();
            SimpleUsers = CMI_Client.GetAllUserList();
            List<UserInfo> DevUserInfo = CMI_Client.GetAllUserInfo();
            try
            {
                UserInfo _DeviceUser = null;
                Subject _DeviceSubject = null;
                foreach (var U in users)
                {
                    if (StopCommand) break;

                    _DeviceUser = null;
                    _DeviceSubject = null;

                    EReportStatus(DeviceStatusReport.SetUsersStep, U.idUser);

                    bool user_exists_on_device = false;
                    int TimeZone = U.tzGroup;
                    // Groups 2 to 11 map to device codes 1 to 10. Group 1, zero, negative values
                    // and values above 11 all map to 0. Example: tzGroup 5 becomes 4 and GetUsers
                    // reads it back as 5, while tzGroup 12 becomes 0 and reads back as 1.
                    if (U.tzGroup <= 1 || U.tzGroup > 11)
                    {
                        TimeZone = 0;
                    }
                    else
                    {
                        TimeZone = U.tzGroup - 1;
                    }

                    UserInfo CMIUser = new UserInfo();
                    Subject CMISubject = new Subject();

                    CMIUser.UUID = U.idUser.ToString();

                    CMISubject.SubjectUID = U.idUser.ToString();
                    CMISubject.LastName = U.Username;
                    // GetCard(0) only decides whether a card is set. The value finally stored is
                    // CardIRIS, and ByPassCard records whether a card is present.
                    if (U.GetCard(0).Length > 0)
                    {
                        CMIUser.Card = U.GetCard(0);
                        CMIUser.Card = U.CardIRIS;
                        CMIUser.ByPassCard = 1;
                    }
                    else
                    {
                        CMIUser.ByPassCard = 0;
                    }
                    // An empty password leaves Pin unassigned, so the existing device PIN can be
                    // kept further down.
                    if (U.Pwd.Length > 0)
                    {
                        CMIUser.Pin = U.Pwd;
                    }

                    CMIUser.GroupIndex = 0;
                    CMIUser.Admin = U.isAdmin.ToInt();
                    CMIUser.Indivisual = 0;
                    CMIUser.ThreeOutAccessAllowed = 0;
                    CMIUser.ThreeOutStatus = 0;
                    CMIUser.TimeScheduleCode = TimeZone;

                    // Each call opens its own MySQL connection. A user without stored iris rows
                    // gets empty arrays, never null, so the Length checks below need no null
                    // tests.
                    CMIIris DBLeftEye = CMIGetEyeTemplate(CMIUser.UUID.ToInt(), CMIEye.Left);
                    CMIIris DBRightEye = CMIGetEyeTemplate(CMIUser.UUID.ToInt(), CMIEye.Right);
                    CMISubject.EnrolTemplate = new EnrolTemplate(DBLeftEye.IrisTemplate, DBRightEye.IrisTemplate);

                    // Existing users are found in the list fetched before the loop, not queried
                    // again. For them, the device's record and subject supply values this upload
                    // leaves empty.
                    if (SimpleUsers.Any(f => f.UserUUID == CMIUser.UUID))
                    {
                        _DeviceUser = CMI_Client.GetUserInfoByUUID(CMIUser.UUID);
                        _DeviceSubject = CMI_Client.GetSubject(CMIUser.UUID);

                        if (CMISubject.LastName == "") CMISubject.LastName = _DeviceSubject.LastName;

                        // With personal info in use, the device's iris template for an eye is kept
                        // only when the database has none for that eye. In this mode an upload
                        // never erases an enrolled eye that is missing locally.
                        if (tsglobal.Iapp.shortcut_PersonalInfo_use)
                        {
                            if ((_DeviceSubject.EnrolTemplate.LeftEyeTemplate != null) && (DBLeftEye.IrisTemplate.Length < 1))
                            {
                                EReportStatus(DeviceStatusReport.SetUsersBio, U.idUser);
                                CMISubject.EnrolTemplate.LeftEyeTemplate = _DeviceSubject.EnrolTemplate.LeftEyeTemplate;
                            }
                            if ((_DeviceSubject.EnrolTemplate.RightEyeTemplate != null) && (DBRightEye.IrisTemplate.Length < 1))
                            {
                                EReportStatus(DeviceStatusReport.SetUsersBio, U.idUser);
                                CMISubject.EnrolTemplate.RightEyeTemplate = _DeviceSubject.EnrolTemplate.RightEyeTemplate;
                            }
                        }

                        // The Admin flag comes from the local user, while group, individual and
                        // three-out fields are carried over from the device, so uploading does not
                        // reset them.
                        _DeviceUser.Admin = CMIUser.Admin;
                        CMIUser.GroupIndex = _DeviceUser.GroupIndex;
                        CMIUser.Indivisual = _DeviceUser.Indivisual;
                        CMIUser.ThreeOutAccessAllowed = _DeviceUser.ThreeOutAccessAllowed;
                        CMIUser.ThreeOutStatus = _DeviceUser.ThreeOutStatus;

                        if (CMIUser.Pin == "")
                        {
                            CMIUser.Pin = _DeviceUser.Pin;
                        }
                        if (CMIUser.Card == "")
                        {
                            CMIUser.Card = _DeviceUser.Card;
                        }
                        if (tsglobal.Iapp.shortcut_PersonalInfo_use && CMISubject.EnrolTemplate == null)
                        {
                            CMISubject.EnrolTemplate = _DeviceSubject.EnrolTemplate;
                        }

                        user_exists_on_device = true;
                    }
                    // Access, the Wiegand values and MatchUntil are fixed for every uploaded
                    // subject, new or existing.
                    CMISubject.AccessAllowed = true;
                    CMISubject.WiegandSite = -1;
                    CMISubject.WiegandFacility = -1;
                    CMISubject.WiegandCode = -1;
                    CMISubject.MatchUntil = "1";
                    // Iris images are uploaded before the subject record. For an existing user
                    // both the user info and the subject are updated; otherwise both are added.
                    if (user_exists_on_device)
                    {
                        SaveUserEyes(CMISubject, DBLeftEye, DBRightEye);
                        CMI_Client.UpdateUserInfoByUUID(CMIUser);
                        CMI_Client.UpdateSubject(CMISubject);
                    }
                    else
                    {
                        SaveUserEyes(CMISubject, DBLeftEye, DBRightEye);
                        if (_DeviceUser != null)
                        {
                            CMI_Client.UpdateUserInfoByUUID(CMIUser);
                        }
                        else
                        {
                            CMI_Client.AddUserInfo(CMIUser);
                        }
                        if (_DeviceSubject != null)
                        {
                            CMI_Client.UpdateSubject(CMISubject);
                        }
                        else
                        {
                            CMI_Client.AddSubject(CMISubject);
                        }
                    }

                    // The face sync result is ignored. The user counts as a success once the
                    // records above are written.
                    SaveUserFace(CMIUser, U);
                    result.SetSuccess(U);
                    EReportStatus(DeviceStatusReport.SetUsersUpdate, U.idUser);
                }
                if (!StopCommand)
                    EReportStatus(DeviceStatusReport.Completed, result.CountSuccess);
                else
                    EReportStatus(DeviceStatusReport.Canceling, result.CountSuccess);

                Console.WriteLine("CMI->Upload: upload terminated");
            }
            catch (Exception ex)
            {
                // Any exception ends the whole upload. Users processed before it stay marked as
                // successes in result, which is still returned.
                Console.WriteLine("[Ex]CMI->Upload: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }
            return result;
        }
        /// <summary>
        /// The relay result is not inspected; only an exception makes this return false.
        /// </summary>
        public Boolean OpenDoor()
        {
            try
            {
                CMI_Client.Relay(false, 1);
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Faces are fetched once for the whole batch. For each user, deleting the subject is tried
        /// with errors ignored. Success depends only on deleting the user info, after which that
        /// user's faces are removed one by one, again ignoring errors. A failed user-info delete
        /// skips that user without stopping the batch. An exception from GetFaces before the loop
        /// reaches the caller.
        /// </summary>
        public dev_userCmd_result DelUsers(List<CTS_User> users, ref Boolean StopCommand)
        {
            EReportStatus(DeviceStatusReport.DelUsersStart, users.Count);
            dev_userCmd_result result = new dev_userCmd_result(Edevice_command.DelUsers, users);
            var CMIFaces = CMI_Client.GetFaces();
            foreach (var U in users)
            {
                if (StopCommand) break;

                EReportStatus(DeviceStatusReport.DelUsersStep, U.idUser);

                try { CMI_Client.DeleteSubject(U.idUser.ToString()); } catch { }
                try
                {
                    CMI_Client.DeleteUserInfoByUUID(U.idUser.ToString());

                    result.SetSuccess(U);
                    foreach (var Faces in CMIFaces.Where(f => f.UserID == U.idUser.ToString()))
                    {
                        try { CMI_Client.DeleteFace(Faces.UserID, Faces.SubId); } catch { }
                    }

                    EReportStatus(DeviceStatusReport.DelUsersUpdate, U.idUser);
                }
                catch { }
            }
            if (!StopCommand)
                EReportStatus(DeviceStatusReport.Completed, result.CountSuccess);
            else
                EReportStatus(DeviceStatusReport.Canceling, result.CountSuccess);
            return result;

        }

        /// <summary>
        /// Acts only when personal info use is on; otherwise it returns true without writing
        /// anything. Each database face is given the user's UUID, and its image, if any, is
        /// uploaded to the slot chosen from its SubId before the face is added. When the device
        /// already has a face with the same SubId, that face is deleted first, so the add replaces
        /// it. The first exception stops the remaining faces and returns false.
        /// </summary>
        private bool SaveUserFace(CMITech.Client.Entities.UserInfo userInfo, CTS_User u)
        {
            try
            {
                var DeviceUserFaces = CMI_Client.GetFaces(userInfo.UUID);

                if (tsglobal.Iapp.shortcut_PersonalInfo_use)
                {
                    // Filtered again by UserID, on top of the per-user GetFaces call.
                    var DevUserFaces = DeviceUserFaces.Where(Face => Face.UserID == userInfo.UUID);
                    foreach (CMIFace DBFace in CMIGetUserFaces(userInfo.UUID.ToInt()))
                    {
                        if (DevUserFaces.Any(f => f.SubId == DBFace.Face.SubId))
                        {
                            DBFace.Face.UserID = userInfo.UUID;
                            if (DBFace.FaceImage.Length != 0)
                            {
                                CMI_Client.SaveFileToDevice(CMIConvertClientEnumToImageEnum(DBFace.Face.SubId), DBFace.FaceImage, userInfo.UUID);
                            }
                            CMI_Client.DeleteFace(DBFace.Face.UserID, DBFace.Face.SubId);
                            CMI_Client.AddFace(DBFace.Face);
                            EReportStatus(DeviceStatusReport.SetUsersBio, u.idUser);
                        }
                        else
                        {
                            DBFace.Face.UserID = userInfo.UUID;
                            if (DBFace.FaceImage.Length != 0)
                            {
                                CMI_Client.SaveFileToDevice(CMIConvertClientEnumToImageEnum(DBFace.Face.SubId), DBFace.FaceImage, userInfo.UUID);
                            }
                            CMI_Client.AddFace(DBFace.Face);
                            EReportStatus(DeviceStatusReport.SetUsersBio, u.idUser);
                        }
                    }
                }
                
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]SaveUserFace: " + ex.Message);
                return false;
            }

        }
        /// <summary>
        /// Uploads a stored iris image for an eye only when the subject carries a non-empty
        /// template for that eye and the database has an image for it. When the template was copied
        /// from the device because the database had none, the database image is empty too, so
        /// nothing is sent for that eye.
        /// </summary>
        private bool SaveUserEyes(CMITech.Client.Entities.Subject Subject, CMIIris DbLeftEye, CMIIris DbRightEye)
        {
            try
            {
                if (tsglobal.Iapp.shortcut_PersonalInfo_use)
                {
                    if (Subject.EnrolTemplate != null)
                    {
                        if (Subject.EnrolTemplate.LeftEyeTemplate != null && Subject.EnrolTemplate.LeftEyeTemplate.Length != 0)
                        {
                            if (DbLeftEye.IrisImage.Count() > 0)
                                CMI_Client.SaveFileToDevice(UploadFile.Iris_Left, DbLeftEye.IrisImage, Subject.SubjectUID);    //SALVATAGGIO DELL'IMMAGINE IRIDE SINISTRA
                        }
                        if (Subject.EnrolTemplate.RightEyeTemplate != null && Subject.EnrolTemplate.RightEyeTemplate.Length != 0)
                        {
                            if (DbRightEye.IrisImage.Count() > 0)
                                CMI_Client.SaveFileToDevice(UploadFile.Iris_Right, DbRightEye.IrisImage, Subject.SubjectUID);    //SALVATAGGIO DELL'IMMAGINE IRIDE DESTRA
                        }
                    }
                }
                return true;
            }
            catch { return false; }
        }



        /*#####################################
        /# FUNZIONI PER LA GESTIONE BIOMETRIE #
        /#####################################*/
        //Metodo che ritorna una List<CMIFace> contente tutti i dati biometrici, del tipo CMIFace, per un utente interrogando il DB MySQL
        public List<CMIFace> CMIGetUserFaces(bioInfo bio)
        {
            // A null bio gives an empty list. sData1 holds face entries separated by ':', each in
            // the form "meta|featureHex|imageHex". The meta part is the nine ';' fields read by
            // DecodeCMIString, and the other two parts are hex text turned into bytes two
            // characters at a time. Example: "1;40;2;0.9;1;10;50;0.1;0.8|0AFF|" gives SubId 1,
            // feature bytes {10, 255} and an empty image. Empty entries, such as one after a
            // trailing ':', are skipped. An entry with fewer than three '|' parts throws.
            List<CMIFace> Faces = new List<CMIFace>();
            if (bio == null)
                return Faces;

            foreach(var faceData in bio.sData1.Split(':'))
            {
                if(faceData != "")
                {
                    var tmp = faceData.Split('|');
                    CMIFace face = new CMIFace();
                    CMITech.Client.Entities.Face FaceData = DecodeCMIString(tmp[0]);
                    List<string> faceFeatureValue = (List<string>)tmp[1].SplitInSegmentsOf(2);
                    List<string> faceImageValue = new List<string>();
                    if (!string.IsNullOrWhiteSpace(tmp[2]))
                    {
                        faceImageValue = (List<string>)tmp[2].SplitInSegmentsOf(2);
                        byte[] faceImage = new byte[faceImageValue.Count];
                        for (int i = 0; i < faceImageValue.Count; i++)
                        {
                            faceImage[i] = Convert.ToByte(faceImageValue[i], 16);
                        }
                        face.FaceImage = faceImage;
                    }
                    else
                    {
                        face.FaceImage = new byte[] { };
                    }
                    byte[] faceFeature = new byte[faceFeatureValue.Count];
                    for (int i = 0; i < faceFeatureValue.Count; i++)
                    {
                        faceFeature[i] = Convert.ToByte(faceFeatureValue[i], 16);
                    }
                    FaceData.EnrolFaceFeature = new EnrolFaceFeature(faceFeature);
                    face.Face = FaceData;
                    Faces.Add(face);
                }
            }
            return Faces;
        }
        public List<CMIFace> CMIGetUserFaces(MySqlConnection cn, int UUID)
        {
            List<CMIFace> Faces = new List<CMIFace>();
            // Only the first matching row is read, so faces stored in further rows are not
            // returned. With no rows the list is empty.
            string sql = $"Select * from ts_users_bio where iduser = {UUID} and biotype = {(int)bioType.CMI_Face}";
            var dt = mysql.FillDT(cn, sql);
            if(dt.Rows.Count > 0)
            {
                bioInfo bio = new bioInfo(dt.Rows[0]);
                Faces = CMIGetUserFaces(bio);
            }
            return Faces;
        }
        public List<CMIFace> CMIGetUserFaces(int UUID)
        {
            // Opens a new connection for each call and disposes it afterwards.
            using (var cn = mysql.NewCN())
            {
                return CMIGetUserFaces(cn, UUID);
            }
        }
        public CMIIris CMIGetEyeTemplate(bioInfo bio)
        {
            //Inizializzazione delle variabili di ritorno
            CMIIris EyeInformation = new CMIIris();
            // The returned arrays are never null. A null bio, a blank sData1 or a blank sData2
            // each leave the matching array empty. sData1 holds the template and sData2 the image,
            // both as hex text, so "0AFF" becomes {10, 255}.
            byte[] emptyArray = new byte[] { };
            if (bio == null)
            {
                EyeInformation.IrisImage = emptyArray;
                EyeInformation.IrisTemplate = emptyArray;
                return EyeInformation;
            }
        
            List<string> sequenceTemplate = new List<string>();
            List<string> sequenceImage = new List<string>();
            byte[] bioTemplateArray_sData1 = emptyArray;
            byte[] bioImageArray_sData2 = emptyArray;

            //Conversione stringa in sequenza di stringhe
            if (!string.IsNullOrWhiteSpace(bio.sData1))
            {
                sequenceTemplate = (List<string>)bio.sData1.SplitInSegmentsOf(2);
                Array.Resize(ref bioTemplateArray_sData1, sequenceTemplate.Count);
            }
            if (!string.IsNullOrWhiteSpace(bio.sData2))
            {
                sequenceImage = (List<string>)bio.sData2.SplitInSegmentsOf(2);
                Array.Resize(ref bioImageArray_sData2, sequenceImage.Count);
            }


            //Conversione sequenza di stringhe in array byte
            if (sequenceTemplate.Count != 0)
            {
                for (int i = 0; i < sequenceTemplate.Count; i++)
                {
                    bioTemplateArray_sData1[i] = Convert.ToByte(sequenceTemplate[i], 16);
                }
            }

            //Conversione sequenza di stringhe in array byte
            if (sequenceImage.Count != 0)
            {
                for (int i = 0; i < sequenceImage.Count; i++)
                {
                    bioImageArray_sData2[i] = Convert.ToByte(sequenceImage[i], 16);
                }
            }

            //Ritorno dei dati
            EyeInformation.IrisImage = bioImageArray_sData2;
            EyeInformation.IrisTemplate = bioTemplateArray_sData1;
            return EyeInformation;
        }
        //Metodo che ritorna una CMIIris contente i dati del template di un occhio di un utente(Left o Right);
        public CMIIris CMIGetEyeTemplate(MySqlConnection cn, int UUID, CMIEye EyeType)
        {
            // bioindex selects the eye by the numeric value of CMIEye. Without a matching row both
            // arrays are empty.
            string sql = $"Select * from ts_users_bio where iduser = {UUID} and biotype = {(int)bioType.CMI_Iris} and bioindex = {(int)EyeType}";
            CMIIris EyeInformation = new CMIIris();
            byte[] emptyArray = new byte[] { };
            var dt = mysql.FillDT(cn, sql);
            if(dt.Rows.Count > 0)
            {
                bioInfo bio = new bioInfo(dt.Rows[0]);
                EyeInformation = CMIGetEyeTemplate(bio);
            }
            else
            {
                EyeInformation.IrisImage = emptyArray;
                EyeInformation.IrisTemplate = emptyArray;
            }
            return EyeInformation;
        }
        public CMIIris CMIGetEyeTemplate(int UUID, CMIEye EyeType)
        {
            using (var cn = mysql.NewCN())
            {
                return CMIGetEyeTemplate(cn, UUID, EyeType);
            }
        }
        /// <summary>
        /// Maps a face SubId to the upload slot for its image. Any SubId other than the four
        /// ClientBase values gives UploadFile.None.
        /// </summary>
        UploadFile CMIConvertClientEnumToImageEnum(int ClientEnum)
        {
            if (ClientEnum == ClientBase.FarOff)
            {
                return UploadFile.ClientFarOff;
            }
            else if (ClientEnum == ClientBase.FarOn)
            {
                return UploadFile.ClientFarOn;
            }
            else if (ClientEnum == ClientBase.NearOff)
            {
                return UploadFile.ClientNearOff;
            }
            else if (ClientEnum == ClientBase.NearOn)
            {
                return UploadFile.ClientNearOn;
            }
            return UploadFile.None;
        }
        /// <summary>
        /// Reads nine ';'-separated fields in a fixed order: SubId, eye width, feature size,
        /// frontal score, LED state, left and right eye X, roll and score. A string with fewer
        /// fields throws.
        /// </summary>
        CMITech.Client.Entities.Face DecodeCMIString(string Str)
        {
            CMITech.Client.Entities.Face faceData = new CMITech.Client.Entities.Face();
            string[] AllData = Str.Split(';');
            faceData.SubId = AllData[0].ToInt();
            faceData.FaceEyeWidth = AllData[1].ToInt();
            faceData.FaceFeatureSize = AllData[2].ToInt();
            faceData.FaceFrontalScore = AllData[3].ToFloat();
            faceData.FaceLEDState = AllData[4].ToInt();
            faceData.FaceLeftEyeX = AllData[5].ToInt();
            faceData.FaceRightEyeX = AllData[6].ToInt();
            faceData.FaceRoll = AllData[7].ToFloat();
            faceData.FaceScore = AllData[8].ToFloat();
            return faceData;
        }

        /*#####################################*/



        private List<Log> GetAttendanceLogs()
        {
            // Keeps only logs that have a subject, have event type Recognition, have
            // AdditionalData of Success or Allowed, and whose first '/' segment of Info is one of
            // these words. Example: a Recognition log with Info "In/..." and AdditionalData
            // "Success" is kept, while any other AdditionalData drops it. GetRecords and
            // GetRecordsCount both use this filter, so their counts agree.
            string[] AttendanceLog = new string[] { "In", "Out", "Leave", "Return", "Recog", "ApriPorta", "" };
            List<Log> AllLogs = CMI_Client.GetLogs();
            List<Log> AttendanceLogs = new List<Log>();
            foreach (Log log in AllLogs)
            {
                if (log.SubjectUID == "") continue;
                if (log.EventType != "Recognition") continue;
                if (!new String[] { "Success", "Allowed" }.Contains(log.AdditionalData)) continue;
                if (!AttendanceLog.Contains(log.Info.Split('/')[0])) continue;

                
                AttendanceLogs.Add(log);
            }
            return AttendanceLogs;
        }


    

        // Iris and face templates go to the device with SetUsers, from ts_users_bio.
        public List<bioInfo> GetBiometricData()
        {
            throw new NotSupportedException();
        }

        public void SetBiometricData(bioInfo BioData)
        {
            throw new NotSupportedException();
        }

        public List<bioInfo> GetBiometricData(int idUser)
        {
            throw new NotSupportedException();
        }

        public void SetBiometricData(List<bioInfo> BioDataList)
        {
            throw new NotSupportedException();
        }
    }
}
