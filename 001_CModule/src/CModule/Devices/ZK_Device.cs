/*
 * Drives one terminal through a zkemkeeper CZKEM object, covering connection over LAN, USB or
 * serial, device info, downloading log records, reading, writing and deleting users with their
 * group time zones and biometric templates, clearing the log, and unlocking the door. Every call
 * goes through the ZK property, which by default hands out the object held in devices_shared, so
 * instances share it unless it is replaced. Connect has to run first: it sets isTFT, which picks
 * the SSR_ calls with string ids or the calls with integer ids, and the biometric flags that gate
 * template upload. Progress and outcomes are raised through EReportStatus, and the bulk operations
 * disable the device around their work and enable it again afterwards. A busy flag, also kept in
 * devices_shared, is read and set through the three resource methods.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Remoting.Metadata.W3cXsd2001;
using System.Windows.Forms;
using telvetix;
using ToolKit;
using zkemkeeper;
using static CModule.Devices.IA_Device;

namespace CModule.Devices
{
    public class ZK_Device : TS_Device, IA_Device, telvetix.IAreaTreeObject
    {

        /// <summary>
        /// Backing field for ZK. It is filled by the DataRow constructor, by the first read of ZK,
        /// or by the setter, which GetRecords uses to put in a fresh COM instance after an access
        /// violation.
        /// </summary>
        private zkemkeeper.CZKEM _ZK;
        /// <summary>
        /// The getter returns whatever was assigned. If nothing was assigned, it first takes
        /// devices_shared.ZK. A setter call changes only this instance's reference and leaves
        /// devices_shared.ZK as it was.
        /// </summary>
        public zkemkeeper.CZKEM ZK
        {
            get
            {
                if (_ZK == null)
                {
                    _ZK = devices_shared.ZK;
                }

                return _ZK;
            }
            set
            {
                _ZK = value;
            }
        }

        /// <summary>
        /// Starts as true and is overwritten by Connect with IsTFTMachine(1). Every SDK call pair
        /// in this class branches on it, and so does MaxNameLen.
        /// </summary>
        public bool isTFT = true;
        /// <summary>
        /// These are written only by Connect, from the BiometricType option, and stay false until a
        /// long enough value has been read. SetUsers uploads fingerprint or face templates only
        /// when the matching flag is set.
        /// </summary>
        private bool use_fp;
        private bool use_face;

        /// <summary>
        /// Set to true only in Connect and never set back to false here. Once it is true,
        /// isBiometric stops asking the base class.
        /// </summary>
        private bool biometric_support_checked = false;
        /// <summary>
        /// Before a successful BiometricType read, the base class answer is used. After it, the
        /// result is true when either fingerprint or face support was reported.
        /// </summary>
        public override bool isBiometric
        {
            get
            {
                if (!biometric_support_checked)
                {
                    return base.isBiometric;
                }
                else
                {
                    return use_fp || use_face;
                }
            }
        }

        /// <summary>
        /// Longest name that SetUsers sends. For example, a 30-character name on a TFT unit is cut
        /// to its first 23 characters and then trimmed. On other units it is cut to 19.
        /// </summary>
        private int MaxNameLen
        {
            get
            {
                return isTFT ? 23 : 19;
            }
        }

        public ZK_Device() : base()
        {
        }

        /// <summary>
        /// Binds the shared SDK object at construction instead of waiting for the first access to
        /// ZK.
        /// </summary>
        public ZK_Device(DataRow dr) : base(dr)
        {
            _ZK = devices_shared.ZK;
        }

        /// <summary>
        /// Closes any current session, reports Connecting, sets the comm password from devKey, then
        /// opens the link that connType calls for. On success it reads the TFT flag and biometric
        /// support, and syncs the clock if ForceSyncClock is set. A failed link, an unknown
        /// connType or an exception all end in Disconnect(ConnFailed), which raises ConnFailed, and
        /// the method returns false. Set ping_device to false to skip the port probe. max_latency
        /// is passed to CheckNetPort.
        /// </summary>
        public bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 4000)
        {
            bool ok = false;
            try
            {

                ZK.Disconnect();
                EReportStatus(DeviceStatusReport.Connecting);
                // The password is set on the SDK object before any of the Connect_* calls below.
                ZK.SetCommPassword(devKey.ToInt());
                switch (connType)
                {
                    case ts_connection_mode.lan:
                        bool isValidIP = false;

                        // An address is accepted in two ways. If CheckHostName classes it as Dns
                        // and it has at least two dots, it passes. Otherwise it must pass
                        // IsValidIP. A dotted IPv4 literal is classed as IPv4, not Dns, so it is
                        // judged by IsValidIP. A single-label host name has no dots, so it fails
                        // unless IsValidIP accepts it.
                        UriHostNameType hostNameType = System.Uri.CheckHostName(addr);

                        if (hostNameType == UriHostNameType.Dns && addr.CountCharacter('.') >= 2)
                        {
                            isValidIP = true;
                        }
                        else if (addr.IsValidIP())
                        {
                            isValidIP = true;
                        }
                        else
                        {
                            isValidIP = false;
                        }

                        // The port probe runs only for an accepted address. An exception from
                        // CheckNetPort counts as unreachable, so Connect_Net is skipped and the
                        // exception does not reach the outer catch.
                        try
                        {
                            if (isValidIP)
                            {
                                isValidIP = ping_device ? CheckNetPort(max_latency) : true;
                            }
                        }
                        catch
                        {
                            isValidIP = false;
                        }

                        if (isValidIP)
                        {
                            ok = ZK.Connect_Net(addr, this.Port);
                        }

                        break;
                    case ts_connection_mode.usb_cable:
                        // USB uses machine number 1. Both serial modes share the same Connect_Com
                        // call. A connType not listed here leaves ok false and goes down the
                        // failure path.
                        ok = ZK.Connect_USB(1);
                        break;
                    case ts_connection_mode.rs232:
                    case ts_connection_mode.rs485:
                        ok = ZK.Connect_Com(0, 0, 0);
                        break;
                }
                if (ok)
                {
                    isTFT = ZK.IsTFTMachine(1);
                    string value = "";
                    // The option string is checked by position: character 1 being "1" turns on
                    // fingerprint and character 2 being "1" turns on face. For example, "011"
                    // turns on both and "001" turns on only face. A value shorter than 3
                    // characters leaves both flags and biometric_support_checked untouched.
                    ZK.GetSysOption(1, "BiometricType", out value);
                    if (value.Length >= 3)
                    {
                        biometric_support_checked = true;
                        use_fp = value.Substring(1, 1) == "1";
                        use_face = value.Substring(2, 1) == "1";
                    }

                    // The result of SyncClock is not checked, so a failed clock sync does not make
                    // the connection fail.
                    if (ForceSyncClock)
                    {
                        this.SyncClock();      //sincronizza anche l' orario del device...
                    }
                }

            }
            catch (Exception Ex)
            {
                tsglobal.WriteLog("Ex[ZK->Connect]:" + Ex.Message, true);
                ok = false;
            }

            // Reached on a failed link and also after any exception in the try block.
            if (!ok)
            {
                Console.WriteLine("ZK->Connect: [" + addr + "] connessione fallita");
                Disconnect(DeviceStatusReport.ConnFailed);
            }
            else
            {
                EReportStatus(DeviceStatusReport.Connected);
            }

            return ok;
        }

        /// <summary>
        /// Passing DeviceStatusReport.none disconnects without raising an event. Any exception from
        /// the SDK or from the event handlers is swallowed.
        /// </summary>
        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            try
            {
                ZK.Disconnect();
                if (EventToRaise != DeviceStatusReport.none)
                {
                    EReportStatus(EventToRaise);
                }
            }
            catch { }
        }


        /// <summary>
        /// The flag lives in devices_shared, so one busy state covers every instance.
        /// OccupyResource and FreeResource only set it and log, so callers have to pair them.
        /// </summary>
        public bool IsResourceFree()
        {

            return !devices_shared.occupato_ZK;
        }

        public void OccupyResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_ZK = TRUE", devName, devNum));
            devices_shared.occupato_ZK = true;
        }

        public void FreeResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_ZK = FALSE", devName, devNum));
            devices_shared.occupato_ZK = false;
        }

        /// <summary>
        /// Creates info if needed and lets the SDK write status item 6 straight into info.iRec.
        /// This is the same query GetRecords uses for its record total. Returns the SDK call's
        /// result.
        /// </summary>
        public bool GetRecordsCount()
        {
            if (info == null) info = new TS_Device_info(this.devType);
            return ZK.GetDeviceStatus(1, 6, ref info.iRec);
        }

        /// <summary>
        /// Replaces info, fills vendor, product code, serial, firmware and record count, then
        /// counts users by walking the user list. It returns true only if the user walk finishes
        /// without an exception. On false, info is set to null, so callers that read info
        /// afterwards must check for null. Vendor and model are trimmed only on success.
        /// </summary>
        public bool GetInfo()
        {
            bool ok = false;

            try
            {
                info = new TS_Device_info(this.devType);

                // The results of these four calls are not checked. Only an exception makes GetInfo
                // fail.
                ZK.GetVendor(ref info.strVendor);
                ZK.GetProductCode(1, out info.strmodello);
                ZK.GetSerialNumber(1, out info.strserial);
                ZK.GetFirmwareVersion(1, ref info.strFW);

                GetRecordsCount();

                try
                {
                    //-- conta utenti
                    ZK.ReadAllUserID(1);
                    ZK.ReadAllTemplate(1);//*???***Not necessary but for the counting
                    // ReadAllUserID loads the list that this loop walks. Each successful user-info
                    // call adds one to iUsers, and the first false ends the loop. The TFT and
                    // non-TFT calls are counted the same way.
                    while (true)
                    {
                        bool next_info_available = false;
                        if (isTFT)
                        {
                            next_info_available = ZK.SSR_GetAllUserInfo(1, out string dwEnrollNumber, out string Name, out string Password, out int Privilege, out bool Enabled);
                        }
                        else
                        {
                            int idwEnrollNumber = 0;
                            int idwPrivilege = 0;
                            bool Enabled = false;
                            string Name = "";
                            string Password = "";
                            next_info_available = ZK.GetAllUserInfo(1, ref idwEnrollNumber, ref Name, ref Password, ref idwPrivilege, ref Enabled);
                        }
                        if (!next_info_available) break;
                        info.iUsers += 1;
                    }

                    ok = true;
                }
                catch
                {
                    ok = false;
                }



            }
            catch
            {
                ok = false;
            }
            finally
            {
                if (ok == true)
                {

                    info.strVendor = info.strVendor.Trim();
                    info.strmodello = info.strmodello.Trim();
                    info.StrUtenti = info.iUsers.ToString();
                }
                else
                {
                    info = null;
                }


            }


            return ok;
        }

        /// <summary>
        /// Downloads all log records into TS_Record objects. Records whose id is 0 or below, and
        /// records that fail conversion, are dropped. When isBackground is true, it reports
        /// progress through bgw, and it may clear the device log once the SmartSync threshold is
        /// reached. Foreground errors are shown in a message box. The return value is the list of
        /// records, which may be partial after an error. A cancelled background run returns null.
        /// </summary>
        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false)
        {

            List<TS_Record> temp_recs = new List<TS_Record>();

            // Record count at or above which a background download clears the device log. See the
            // check after the loop.
            int SmartSync_MaxThreshold = tsglobal.Iapp.shortcut_smartsync_clearafter;

            // Wraps tsglobal.bgDownload_ZK. Its CancellationPending is checked for each record,
            // before the SmartSync clear, before Completed is raised, and before the list is
            // returned.
            BGW_controller bgw = new BGW_controller(tsglobal.bgDownload_ZK);

            bool error = false;
            try
            {

                int date_Year = 0;
                int date_Month = 0;
                int date_Day = 0;
                int date_Hour = 0;
                int date_Min = 0;
                int date_sec = 0;

                int total_recs = 0;
                int iCount = 0;
                int rowid = 0;

                int count_invalid = 0;

                // Only a foreground run disables the device and shows the wait cursor. A
                // background run leaves the device enabled while it reads.
                if (!isBackground)
                {
                    Cursor.Current = Cursors.WaitCursor;
                    ZK.EnableDevice(1, false);
                }

                Console.WriteLine("Scarico da " + devicename_for_log + " in corso...");

                // This total sets info.iRec, is sent with GetRecordsStart, and is the denominator
                // for progress. When it is 0, nothing is read and an empty list is returned.
                ZK.GetDeviceStatus(1, 6, ref total_recs);

                if (info == null)
                {
                    info = new TS_Device_info(this.devType);
                }

                info.iRec = total_recs;

                EReportStatus(DeviceStatusReport.GetRecordsStart, total_recs);

                if (total_recs > 0)
                {
                    // Loads the log into the SDK, then the loop pulls one record per call until
                    // the call returns false.
                    if (ZK.ReadGeneralLogData(1))
                    {
                        // One dl is overwritten on every pass, and the list receives dl.Clone()
                        // rather than dl itself.
                        telvetix.TS_Record dl = new telvetix.TS_Record();
                        dl.deviceNum = devNum;
                        string reader = "0";

                        int mode_ZK = 0; //ZK mode unmapped. must use devices_shared.XXX_logMode to map mode, if required

                        int labor_code = 0;

                        int inout = 0;
                        while (true)
                        {

                            bool record_obtained = false;

                            // TFT units return the user id as a string in reader. Other units
                            // return EMachineNumber, which is converted to reader. Both calls fill
                            // the date parts, mode_ZK, inout and labor_code.
                            if (isTFT)
                            {
                                record_obtained = ZK.SSR_GetGeneralLogData(1, out reader, out mode_ZK, out inout, out date_Year, out date_Month, out date_Day, out date_Hour, out date_Min, out date_sec, ref labor_code);//get records from the memory 
                            }
                            else
                            {
                                int EMachineNumber = 0;
                                int WorkCode = 0;
                                record_obtained = ZK.GetGeneralExtLogData(1, ref EMachineNumber, ref mode_ZK, ref inout, ref date_Year, ref date_Month, ref date_Day, ref date_Hour, ref date_Min, ref date_sec, ref labor_code, ref WorkCode);

                                if (record_obtained)
                                {
                                    reader = EMachineNumber.ToString();
                                }
                            }

                            if (!record_obtained)
                            {
                                break;
                            }

                            // The finally block increments iCount for every record pulled,
                            // including invalid ones and the one read when cancellation breaks
                            // out. An exception in the block counts the record as invalid and the
                            // loop goes on.
                            try
                            {
                                dl.idUser = reader.ToInt();
                                dl.logCode = labor_code;

                                // This check runs after the id is parsed but before the record is
                                // kept, so the record read at the moment of cancellation is
                                // dropped.
                                if (tsglobal.STOP_ALL || bgw.CancellationPending)
                                {
                                    EReportStatus(DeviceStatusReport.Canceling);
                                    break;
                                }


                                if (isBackground)
                                {
                                    if (bgw.CancellationPending)
                                    {
                                        break;
                                    }

                                    // Progress is sent every fifth record, using integer division.
                                    // For example, with total_recs 200 and iCount 50 it reports
                                    // 25. total_recs is above 0 inside this loop, so the division
                                    // is always defined.
                                    if (iCount % 5 == 0)
                                    {
                                        bgw.ReportProgress(iCount * 100 / total_recs, this);
                                    }
                                }

                                EReportStatus(DeviceStatusReport.GetRecordsStep, 1);

                                // The DateTime constructor throws when a part is out of range, for
                                // example month 0. That sends the record to the catch as invalid.
                                dl.logTime = new DateTime(date_Year, date_Month, date_Day, date_Hour, date_Min, date_sec);

                                // Records with an id of 0 or below are read and counted in iCount
                                // but are neither kept nor counted as invalid.
                                if (dl.idUser > 0)
                                {
                                    dl.SetDirection((ts_directions)inout, this);

                                    // The mode is set only when ZK_logMode has mode_ZK as a key.
                                    // Otherwise logMode is not assigned on this pass, and the
                                    // reused dl keeps the value it last held.
                                    if (devices_shared.ZK_logMode.ContainsKey(mode_ZK))
                                    {
                                        dl.logMode = (int)devices_shared.ZK_logMode[mode_ZK];
                                    }

                                    dl.SetWorkcode(this);

                                    temp_recs.Add(dl.Clone());
                                    rowid++;
                                }
                            }
                            catch
                            {
                                //not a valid id... must skip
                                if (tsglobal.Iapp.Debug_Verbose)
                                {
                                    tsglobal.WriteLog("[!]dlRecord_ZK: " + reader + " is not a valid idUser for record. Record.logTime: " + dl.logTime.ToString("yyyy-MM-dd HH:mm:ss"), true);
                                }
                                count_invalid++;
                            }
                            finally
                            {
                                iCount++;
                            }
                        }
                    }
                }


                // The log is cleared only by a background run that was not cancelled, that reached
                // the threshold, and that iterated and kept every reported record. For example,
                // with threshold 1000 and total_recs 1200, the log is cleared only if iCount and
                // the kept count are both 1200. A single dropped record (1199 kept) prevents the
                // clear.
                if (isBackground && temp_recs != null && temp_recs.Count > 0 && !bgw.CancellationPending && total_recs >= SmartSync_MaxThreshold && total_recs > 0 && total_recs == iCount && temp_recs.Count == iCount)
                {

                    if (tsglobal.Iapp.shortcut_smartsync_logger)
                    {
                        Console.WriteLine($"{devicename_for_log}: svuotamento memoria [soglia raggiunta: {total_recs}/{SmartSync_MaxThreshold.ToString()}]");
                    }

                    if (ZK.ClearGLog(1))
                    {
                        //***BUG BUG BUG *** devo ripristinare alcune info sul device dopo la cancellazione, altrimenti le connessioni successive danno problemi ed impediscono la completa sincronizzazione clock, orario, etc... sono potute emergere tracce di errori di comunicazione anche nelle sessioni di UPLOAD successive ad un DOWNLOAD con cancellazione dei record.

                        ZK.RefreshData(1);

                        if (tsglobal.Iapp.shortcut_smartsync_logger)
                        {
                            tsglobal.WriteLog($"{devicename_for_log}: records wiped by SmartSync [threshold reached: {total_recs}/{SmartSync_MaxThreshold.ToString()}]", false);
                        }
                    }
                }

                // Completed is raised only when no cancellation is pending. A cancellation seen in
                // the loop has already raised Canceling.
                if (!bgw.CancellationPending)
                {
                    EReportStatus(DeviceStatusReport.Completed);
                }

            }
            catch (AccessViolationException ve)
            {
                error = true;

                Console.WriteLine("dlRecord_ZK [" + addr + "] " + devicename_for_log + " eccezione generata: " + ve.Message);
                if (isBackground == false)
                {
                    Cursor.Current = Cursors.Default;
                    System.Windows.Forms.MessageBox.Show(ve.Message, "Oops!", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                else
                {

                    tsglobal.WriteLog("dlRecord_ZK restarting component and connection ...", false);
                    tsglobal.LogSleep(500, "GetRecords", this.devName, Environment.StackTrace, "ZK(!)", true);
                    this.ZK = (zkemkeeper.CZKEM)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("00853A19-BD51-419B-9269-2DABE57EB61F")));

                }

                EReportStatus(DeviceStatusReport.Error, ve.Message);
            }
            catch (Exception ex)
            {
                error = true;

                Console.WriteLine("dlRecord_ZK [" + addr + "] " + devicename_for_log + " eccezione generata: " + ex.Message);

                if (isBackground == false)
                {
                    Cursor.Current = Cursors.Default;
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Oops!", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }

            // The device is enabled again only on the foreground path with no exception. The
            // cursor is reset in every case.
            if (!error && !isBackground)
            {
                ZK.EnableDevice(1, true);
            }

            Cursor.Current = Cursors.Default;

            Console.WriteLine("dlRecord_ZK: finito");

            // A cancelled background run returns null. A cancelled foreground run, or any run
            // after an exception, returns what was collected up to that point.
            if (isBackground == true)
            {
                if (bgw.CancellationPending)
                {
                    temp_recs = null;
                }
            }

            return temp_recs;
        }

        /// <summary>
        /// Uses the local time on the PC.
        /// </summary>
        public bool SyncClock()
        {
            return this.SyncClock(DateTime.Now);
        }

        /// <summary>
        /// Logs, then returns the result of SetDeviceTime(1).
        /// </summary>
        public bool SyncClock(DateTime date_and_time)
        {
            Console.WriteLine($"{devicename_for_log}: sync clock with current time");
            return ZK.SetDeviceTime(1);
        }

        /// <summary>
        /// Clears all punch records on the device and re-enables it afterwards.
        /// </summary>
        public bool DelRecords()
        {
            ZK.EnableDevice(1, false);

            // ok becomes true only when ClearGLog succeeds. An exception is logged and the method
            // returns false.
            bool ok = false;
            try
            {
                ZK.EnableDevice(1, false);

                ok = ZK.ClearGLog(1);
                if (ok)
                {
                    //***BUG BUG BUG *** devo ripristinare alcune info sul device dopo la cancellazione, altrimenti le connessioni successive danno problemi ed impediscono la completa sincronizzazione clock, orario, etc... sono potute emergere tracce di errori di comunicazione anche nelle sessioni di UPLOAD successive ad un DOWNLOAD con cancellazione dei record.

                    ZK.RefreshData(1);

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]ZK->DelRecords: " + ex.Message);
            }

            // Enabling is in its own try block so that it runs even after a failed clear, and so
            // that its own failure does not change the result.
            try
            {
                ZK.EnableDevice(1, true);
            }
            catch { }

            return ok;
        }

        /// <summary>
        /// Reads every user with name, password, card, time-zone group and admin flag. Ids that
        /// ToInt turns into 0 or below are skipped. Cancel is read once per user, and setting it
        /// stops the walk, raises Canceling and returns the users gathered so far. An exception
        /// anywhere outside the per-user try returns an empty list instead of a partial one. The
        /// device is enabled again after either outcome.
        /// </summary>
        public List<CTS_User> GetUsers(ref bool Cancel)
        {

            List<CTS_User> users = new List<CTS_User>();

            int records = 0;

            try
            {

                // info.iUsers is read here, so info has to be set first, for example by GetInfo.
                // If info is null, the exception lands in the catch and the method returns an
                // empty list with an Error event.
                EReportStatus(DeviceStatusReport.GetUsersStart, info.iUsers);

                ZK.EnableDevice(1, false);

                if (ZK.ReadAllUserID(1))
                {
                    int idwEnrollNumber = 0;
                    string Name = "";
                    string Password = "";
                    string Card = "";

                    bool Enabled = false;
                    int Privilege = 0;
                    // Group is declared once, before the loop, and passed by ref to GetUserGroup
                    // for each user.
                    int Group = 1;

                    int count_rd = 0;

                    while (true)
                    {
                        bool next_info_available = false;
                        string idwEnrollNumber_str = "";

                        if (isTFT)
                        {
                            next_info_available = ZK.SSR_GetAllUserInfo(1, out idwEnrollNumber_str, out Name, out Password, out Privilege, out Enabled);
                        }
                        else
                        {
                            next_info_available = ZK.GetAllUserInfo(1, ref idwEnrollNumber, ref Name, ref Password, ref Privilege, ref Enabled);
                            if (next_info_available)
                            {
                                idwEnrollNumber_str = idwEnrollNumber.ToString();
                            }
                        }

                        if (!next_info_available) break;

                        if (Cancel)
                        {
                            EReportStatus(DeviceStatusReport.Canceling);
                            break;
                        }

                        EReportStatus(DeviceStatusReport.GetUsersStep);

                        //--gestione card
                        Card = "";
                        // The card number is fetched right after each user-info call. A value of
                        // "0" is stored as an empty string.
                        ZK.GetStrCardNumber(out Card);
                        if (Card == "0") Card = "";
                        //---find group

                        ZK.GetUserGroup(1, idwEnrollNumber_str.ToInt(), ref Group);
                        try
                        {
                            // A failure while building or adding the user is logged only in
                            // verbose mode, and the walk goes on. count_rd counts every user
                            // fetched, and records counts only the users added.
                            if (idwEnrollNumber_str.ToInt() > 0)
                            {
                                users.Add(new CTS_User()
                                {
                                    idUser = idwEnrollNumber_str.ToInt(),
                                    Username = Name,
                                    Pwd = Password,
                                    Card = Card,
                                    tzGroup = Group,
                                    isAdmin = Privilege > 0
                                });
                                records++;
                            }

                        }
                        catch (Exception ex)
                        {
                            if (tsglobal.Iapp.Debug_Verbose)
                            {
                                tsglobal.WriteLog("[!]popola_array_utenti_device: UserId '" + idwEnrollNumber_str + "' read failure with message '" + ex.Message + ")'", true);
                            }
                        }
                        finally
                        {
                            count_rd++;
                        }

                    }

                }

                if (!Cancel)
                {
                    EReportStatus(DeviceStatusReport.Completed);
                }
            }
            catch (Exception Ex)
            {

                EReportStatus(DeviceStatusReport.Error, Ex.Message);
                Console.WriteLine("[Ex]ZK->GetUsers: " + Ex.Message);

                users = new List<CTS_User>();

            }


            ZK.EnableDevice(1, true);

            return users;
        }

        /// <summary>
        /// Uploads the users in order. For each one it sets the card, then the user info, then
        /// makes sure the user's time-zone group exists and assigns it. If enabled, it then uploads
        /// the templates. The first user whose card or info call fails is marked failed and the
        /// loop stops, so later users are not attempted. StopCommand is read before each user.
        /// After the loop, RefreshData runs and the device is enabled again. An exception raises
        /// Error with the success count so far.
        /// </summary>
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand)
        {
            EReportStatus(DeviceStatusReport.SetUsersStart, users.Count);
            dev_userCmd_result uploadResult = new dev_userCmd_result(Edevice_command.SetUsers, users);

            try
            {

                ZK.EnableDevice(1, false);

                foreach (CTS_User usr in users)
                {

                    if (StopCommand) break;

                    EReportStatus(DeviceStatusReport.SetUsersStep, usr.idUser);

                    // Names longer than MaxNameLen are cut and trimmed. Shorter names are sent as
                    // they are, without trimming.
                    string Name = usr.Username.Length > this.MaxNameLen ? usr.Username.Substring(0, this.MaxNameLen).Trim() : usr.Username;
                    // Admins are sent with privilege 3 and everyone else with 0. GetUsers treats
                    // any privilege above 0 as admin, so the flag survives a download after an
                    // upload.
                    int Privilege = usr.isAdmin ? 3 : 0;

                    // The card is staged first. If SetStrCardNumber fails, the user-info call is
                    // never made.
                    bool set_card_ok = ZK.SetStrCardNumber(usr.GetCard(10));
                    bool set_user_info_ok = false;

                    if (set_card_ok)
                    {
                        if (isTFT)
                        {
                            set_user_info_ok = ZK.SSR_SetUserInfo(1, usr.idUser.ToString(), Name, usr.Pwd, Privilege, true);
                        }
                        else
                        {
                            set_user_info_ok = ZK.SetUserInfo(1, usr.idUser, Name, usr.Pwd, Privilege, true);
                        }
                    }

                    if (!set_card_ok || !set_user_info_ok)
                    {
                        uploadResult.SetFailed(usr);
                        break;
                    }

                    // Only whether the group's time zones can be read matters here. The weekday
                    // values and the TZs string are not used afterwards.
                    int Weekday1 = 0;
                    int Weekday2 = 0;
                    int Weekday3 = 0;
                    int Weekday4 = 0;
                    int Weekday5 = 0;
                    bool thisTZ_exists = false;

                    if (isTFT)
                    {
                        thisTZ_exists = ZK.SSR_GetGroupTZ(1, usr.tzGroup, ref Weekday1, ref Weekday2, ref Weekday3, ref Weekday4, ref Weekday5);
                    }
                    else
                    {
                        string TZs = "";
                        thisTZ_exists = ZK.GetGroupTZStr(1, usr.tzGroup, ref TZs);
                    }

                    // A group that could not be read is created with every time-zone slot set to
                    // 0, on both models.
                    if (!thisTZ_exists)
                    {
                        if (isTFT)
                        {
                            ZK.SSR_SetGroupTZ(1, usr.tzGroup, 0, 0, 0, 0, 0);
                        }
                        else
                        {
                            int noTZ = 0;
                            ZK.SetGroupTZs(1, usr.tzGroup, ref noTZ);
                        }
                    }

                    // The user is marked successful once the group is assigned. The results of the
                    // group calls are not checked.
                    ZK.SetUserGroup(1, usr.idUser, usr.tzGroup);

                    uploadResult.SetSuccess(usr);

                    // Templates are uploaded only when the app setting is on and Connect detected
                    // the matching support. Because use_fp and use_face start false, nothing is
                    // sent without a successful BiometricType read. Template results do not change
                    // the user's success mark.
                    if (tsglobal.Iapp.shortcut_PersonalInfo_use)
                    {

                        if (use_fp)
                        {
                            EReportStatus(DeviceStatusReport.SetUsersBio, usr.idUser);
                            // Only the user's fingerprint entries are sent. The id used is each
                            // entry's own idUser, not usr.idUser.
                            foreach (bioInfo bioInf in (from b in usr.Bio where b.bioType == bioType.ZK_FP select b))
                            {
                                ZK.SetUserTmpExStr(1, bioInf.idUser.ToString(), bioInf.bioIndex, bioInf.nData2, bioInf.sData1);
                            }
                        }
                        if (use_face)
                        {
                            EReportStatus(DeviceStatusReport.SetUsersBio, usr.idUser);
                            // Face entries are sent with sData1 and nData1. The result is only
                            // logged, in verbose or debug mode.
                            foreach (bioInfo bioInf in (from b in usr.Bio where b.bioType == bioType.ZK_Face select b))
                            {
                                bool faceOK = ZK.SetUserFaceStr(1, bioInf.idUser.ToString(), bioInf.bioIndex, bioInf.sData1, bioInf.nData1);

                                if (tsglobal.Iapp.Debug_Verbose || tsglobal.DEBUG)
                                {
                                    tsglobal.WriteLog($"ZK_Device> Uploading bioinfo of user {usr.Username} N.{usr.idUser} | result: {faceOK}", false);
                                }
                            }
                        }
                    }

                    EReportStatus(DeviceStatusReport.SetUsersUpdate, usr.idUser);

                }

                // Committed once, after the whole batch, before the device is enabled again.
                ZK.RefreshData(1);

                ZK.EnableDevice(1, true);

                if (!StopCommand)
                {
                    EReportStatus(DeviceStatusReport.Completed, uploadResult.CountSuccess);
                }
                else
                {
                    this.EReportStatus(DeviceStatusReport.Canceling, uploadResult.CountSuccess);
                }

                Console.WriteLine("ZK->Upload: upload terminated");

            }
            catch (Exception Ex)
            {
                Console.WriteLine("[Ex]ZK->Upload: " + Ex.Message);
                this.EReportStatus(DeviceStatusReport.Error, Ex.Message, uploadResult.CountSuccess);
            }

            return uploadResult;
        }

        /// <summary>
        /// Returns the result of ACUnlock(0, 2) directly, without checking the connection or the
        /// busy flag.
        /// </summary>
        public bool OpenDoor()
        {
            return ZK.ACUnlock(0, 2);
        }

        /// <summary>
        /// Deletes each listed user. Unlike SetUsers, a failed delete is recorded and the loop goes
        /// on to the next user. StopCommand is read before each user. RefreshData and enabling the
        /// device follow the loop. The result object holds which users were deleted and which
        /// failed, and an exception raises Error with the success count so far.
        /// </summary>
        public dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand)
        {
            EReportStatus(DeviceStatusReport.DelUsersStart, users.Count);
            dev_userCmd_result deleteResult = new dev_userCmd_result(Edevice_command.DelUsers, users);


            List<int> idUsers = new List<int>();

            try
            {

                ZK.EnableDevice(1, false);

                foreach (CTS_User usr in users)
                {

                    if (StopCommand) break;

                    EReportStatus(DeviceStatusReport.DelUsersStep, usr.idUser);

                    // A user is reported as deleted only when the SDK delete call succeeds.
                    bool delete_ok = true;
                    // TFT units take the id as a string. Other units take the integer id with
                    // machine number 1. Both calls pass 12 as the last argument.
                    if (isTFT)
                    {
                        delete_ok = ZK.SSR_DeleteEnrollDataExt(1, usr.idUser.ToString(), 12);
                    }
                    else
                    {
                        delete_ok = ZK.DeleteEnrollData(1, usr.idUser, 1, 12);
                    }

                    if (!delete_ok)
                    {
                        deleteResult.SetFailed(usr);
                        if (tsglobal.Iapp.Debug)
                        {
                            Console.WriteLine($"ZK->DelUsers: cancellazione fallita per idUser={usr.idUser}");
                        }
                    }
                    else
                    {
                        deleteResult.SetSuccess(usr);
                        EReportStatus(DeviceStatusReport.DelUsersUpdate, usr.idUser);
                    }

                }

                ZK.RefreshData(1);
                ZK.EnableDevice(1, true);

                if (!StopCommand)
                {
                    EReportStatus(DeviceStatusReport.Completed, deleteResult.CountSuccess);
                }
                else
                {
                    this.EReportStatus(DeviceStatusReport.Canceling, deleteResult.CountSuccess);
                }

                Console.WriteLine("ZK->Delete: upload completed");
            }
            catch (Exception Ex)
            {
                Console.WriteLine("[Ex]ZK->Delete: " + Ex.Message);
                this.EReportStatus(DeviceStatusReport.Error, Ex.Message, deleteResult.CountSuccess);
            }

            return deleteResult;
        }

        /// <summary>
        /// Disables the device, loads users and templates, then walks every user. Each id that
        /// parses as an integer is sent to the per-user overload, and other ids are skipped. The
        /// method has no try block, so an SDK exception or an unsupported type thrown by the
        /// overload reaches the caller, and the list built so far is lost.
        /// </summary>
        public List<bioInfo> GetBiometricData()
        {
            ZK.EnableDevice(1, false);
            ZK.ReadAllUserID(1);
            ZK.ReadAllTemplate(1);//*???***Not necessary but for the counting
            string dwEnrollNumber_str = "";

            string Name = "";
            string Password = "";

            int nEnrollNumberFromDev = 0;
            int Privilege = 0;
            bool Enabled = false;

            int idUser = 0;

            List<bioInfo> bioInfList = new List<bioInfo>();

            while (true)
            {
                bool next_info_available = false;
                if (isTFT)
                {
                    next_info_available = ZK.SSR_GetAllUserInfo(1, out dwEnrollNumber_str, out Name, out Password, out Privilege, out Enabled);
                }
                else
                {
                    next_info_available = ZK.GetAllUserInfo(1, ref nEnrollNumberFromDev, ref Name, ref Password, ref Privilege, ref Enabled);
                    if (next_info_available)
                    {
                        dwEnrollNumber_str = nEnrollNumberFromDev.ToString();
                    }
                }
                if (!next_info_available) break;

                // On TFT units the id is a string, so a non-numeric id fails TryParse and
                // contributes no templates.
                if (int.TryParse(dwEnrollNumber_str, out idUser))
                {
                    bioInfList.AddRange(GetBiometricData(idUser));
                }
            }

            return bioInfList;
        }

        /// <summary>
        /// For each type in SupportedBioTypes, it asks the device for the user's templates and
        /// returns those it got. Fingerprints are tried at indexes 0 to 9, and only the indexes
        /// whose call succeeds are kept. A face is tried once at index 50. A type other than
        /// fingerprint or face throws and abandons the whole list.
        /// </summary>
        public List<bioInfo> GetBiometricData(int idUser)
        {
            bioInfo bioInf;
            List<bioInfo> bioInfData = new List<bioInfo>();

            foreach (bioType supportedBioType in SupportedBioTypes)
            {
                switch (supportedBioType)
                {
                    case bioType.ZK_FP:
                        for (int bioIndex = 0; bioIndex < 10; bioIndex++)
                        {
                            // A new bioInfo is created for each index, so each entry in the list
                            // is its own object.
                            bioInf = new bioInfo();
                            bioInf.idUser = idUser;
                            bioInf.bioType = bioType.ZK_FP;
                            bioInf.bioIndex = bioIndex;
                            // Fills nData2, sData1 and nData1 for the entry. SetUserTmpExStr sends
                            // nData2 and sData1 back, so a downloaded entry can be passed to
                            // SetBiometricData as it is.
                            if (ZK.GetUserTmpExStr(1, bioInf.idUser.ToString(), bioInf.bioIndex, out bioInf.nData2, out bioInf.sData1, out bioInf.nData1))
                            {
                                bioInfData.Add(bioInf);
                            }
                        }
                        break;
                    case bioType.ZK_Face:

                        bioInf = new bioInfo();
                        bioInf.idUser = idUser;
                        bioInf.bioType = bioType.ZK_Face;
                        bioInf.bioIndex = 50;
                        if (ZK.GetUserFaceStr(1, bioInf.idUser.ToString(), bioInf.bioIndex, ref bioInf.sData1, ref bioInf.nData1))
                        {
                            // The face is kept only when the call succeeds and nData1 is above 0.
                            // A success with nData1 of 0 is only logged.
                            if (bioInf.nData1 > 0)
                            {
                                bioInfData.Add(bioInf);
                            }
                            else
                            {
                                tsglobal.WriteLog($"ZK_DEVICE> Error Downloading Face of User N.{idUser}", false);
                            }
                        }
                        break;
                    default:
                        throw new Exception("ZK_DEVICE> unsupported biometric type within device!");
                }
            }

            return bioInfData;
        }

        /// <summary>
        /// Sends one entry to the device based on its bioType, using the same fields that
        /// GetBiometricData fills. The SDK results are not checked. Unlike SetUsers, the device is
        /// not disabled around the call.
        /// </summary>
        public void SetBiometricData(bioInfo BioData)
        {
            if (BioData.bioType == bioType.ZK_FP)
            {
                ZK.SetUserTmpExStr(1, BioData.idUser.ToString(), BioData.bioIndex, BioData.nData2, BioData.sData1);
            }
            else if (BioData.bioType == bioType.ZK_Face)
            {
                ZK.SetUserFaceStr(1, BioData.idUser.ToString(), BioData.bioIndex, BioData.sData1, BioData.nData1);
            }
            else
            {
                throw new Exception("ZK_DEVICE>BioType is not supported " + BioData.bioType.ToString());
            }
        }

        /// <summary>
        /// Entries are written in list order. An unsupported type throws at that entry, after the
        /// entries before it have already been written.
        /// </summary>
        public void SetBiometricData(List<bioInfo> BioDataList)
        {
            foreach (bioInfo BioData in BioDataList)
            {
                this.SetBiometricData(BioData);
            }
        }
    }
}
